Imports System.IO

''' <summary>
''' Tests the report window by writing month data, opening the window, setting its controls by name
''' and comparing what it produces with expected values. The produced output is checked in three
''' ways: the rows returned by Report, the text of the printed PDF, or the warning text. Each test
''' writes its data before calling ApriFinestra and closes the window at the end. Expected rows are
''' "|"-separated: a type letter, category, item, amount, comparison amount and a year-month tag. In
''' that tag, month 00 marks a whole-year total.
''' </summary>
Public Class ReportTests

    ''' <summary>
    ''' Income and expenses of April and May 2025 and of April 2024.
    ''' </summary>
    Private Shared Sub DueAnni()
        ' Each ScriviMese line after this gives a kind, a year, a month and "category;item;amount"
        ' entries. In the 2025 totals, Stipendio is 1800+1800=3600 and Affitto is 500+500=1000.
        ' Luce and Benzina appear only in April 2025, and 2024 has only Stipendio and Affitto.
        NuoviDati()
        ScriviMese("Spesa", 2025, 4, "Casa;Affitto;500", "Casa;Luce;80.5", "Auto;Benzina;60")
        ScriviMese("Entrata", 2025, 4, "Lavoro;Stipendio;1800")
        ScriviMese("Spesa", 2025, 5, "Casa;Affitto;500")
        ScriviMese("Entrata", 2025, 5, "Lavoro;Stipendio;1800", "Lavoro;Premio;200")
        ScriviMese("Spesa", 2024, 4, "Casa;Affitto;450")
        ScriviMese("Entrata", 2024, 4, "Lavoro;Stipendio;1700")
    End Sub

    ''' <summary>
    ''' Mese and MeseConfronto default to April, the only month present in both 2025 and 2024.
    ''' Monthly mode selects its radio button, while annual mode only fills the annual panel.
    ''' </summary>
    Private Shared Sub Scegli(ByVal Finestra As Parametri, ByVal Mensile As Boolean, ByVal Anno As String, ByVal AnnoConfronto As String, Optional ByVal Mese As Integer = 4, Optional ByVal MeseConfronto As Integer = 4)
        If Mensile Then
            Campo(Of RadioButton)(Finestra, "optTipoMensile").Checked = True
            Campo(Of ComboBox)(Finestra, "panelMensile_cmbAnno").Text = Anno
            Campo(Of ComboBox)(Finestra, "panelMensile_cmbMese").SelectedValue = Mese
            ' An empty comparison year leaves the comparison box unchecked, so callers pass "" to
            ' turn comparison off.
            Campo(Of CheckBox)(Finestra, "panelMensile_chkConfronta").Checked = AnnoConfronto.Length > 0
            Campo(Of ComboBox)(Finestra, "panelMensile_cmbAnno_Confronta").Text = AnnoConfronto
            Campo(Of ComboBox)(Finestra, "panelMensile_cmbMese_Confronta").SelectedValue = MeseConfronto
        Else
            Campo(Of ComboBox)(Finestra, "panelAnnuale_cmbAnno").Text = Anno
            Campo(Of CheckBox)(Finestra, "panelAnnuale_chkConfronta").Checked = AnnoConfronto.Length > 0
            Campo(Of ComboBox)(Finestra, "panelAnnuale_cmbAnno_Confronta").Text = AnnoConfronto
        End If
    End Sub

    <Fact>
    Public Sub Video_AnnoConfrontatoConIlPrecedente()
        DueAnni()
        Dim Finestra As Parametri = ApriFinestra()
        Scegli(Finestra, False, "2025", "2024")
        ' Annual 2025 against 2024, with Stipendio 3600 against 1700 and Affitto -1000 against
        ' -450. Items missing from 2024, such as Premio and Luce, compare with 0. Expenses are
        ' negative.
        Assert.Equal({"E||Stipendio|3600|1700|2025-00", "E||Premio|200|0|2025-00",
                      "S||Affitto|-1000|-450|2025-00", "S||Luce|-80.5|0|2025-00", "S||Benzina|-60|0|2025-00"}, Report(Finestra))
        Finestra.Close()
    End Sub

    <Theory>
    <InlineData(True, False, False, False, "E||Stipendio|1800|1700|2025-04 S||Affitto|-500|-450|2025-04 S||Luce|-80.5|0|2025-04 S||Benzina|-60|0|2025-04")>
    <InlineData(False, True, False, False, "E|Lavoro||3800|0|2025-00 S|Casa||-1080.5|0|2025-00 S|Auto||-60|0|2025-00")>
    <InlineData(False, True, True, False, "E|Lavoro|##@@##@@|3800|0|2025-00 E|Lavoro|Stipendio|3600|0|2025-00 E|Lavoro|Premio|200|0|2025-00 S|Casa|##@@##@@|-1080.5|0|2025-00 S|Casa|Affitto|-1000|0|2025-00 S|Casa|Luce|-80.5|0|2025-00 S|Auto|##@@##@@|-60|0|2025-00 S|Auto|Benzina|-60|0|2025-00")>
    <InlineData(False, False, False, True, "E||Stipendio|3600|0|2025-00 E||Premio|200|0|2025-00 S||Affitto|-1000|0|2025-00 S||Luce|-80.5|0|2025-00 S||Benzina|-60|0|2025-00 E||Stipendio|1800|0|2025-04 S||Affitto|-500|0|2025-04 S||Luce|-80.5|0|2025-04 S||Benzina|-60|0|2025-04 E||Stipendio|1800|0|2025-05 E||Premio|200|0|2025-05 S||Affitto|-500|0|2025-05")>
    Public Sub Video_MeseCategorieVociSingoleEMesi(ByVal Mensile As Boolean, ByVal Categorie As Boolean, ByVal VociSingole As Boolean, ByVal SingoliMesi As Boolean, ByVal Righe As String)
        DueAnni()
        Dim Finestra As Parametri = ApriFinestra()
        ' Only the monthly case compares with 2024, so only its rows have non-zero comparison
        ' values such as 1700 and -450.
        Scegli(Finestra, Mensile, "2025", If(Mensile, "2024", ""))
        Campo(Of CheckBox)(Finestra, "chkStampaCategorie").Checked = Categorie
        Campo(Of CheckBox)(Finestra, "chkStampaCategorieAndVoceSingola").Checked = VociSingole
        Campo(Of CheckBox)(Finestra, "panelAnnuale_chkSingoliMesi").Checked = SingoliMesi
        ' In the category case, Casa is -500-80.5-500 = -1080.5 and Lavoro is 3600+200 = 3800.
        ' With single items, a row holding the marker string in the item field carries each
        ' category total ahead of its items. With single months, the yearly rows come first,
        ' followed by the 2025-04 and 2025-05 rows.
        Assert.Equal(Righe.Split(" "c), Report(Finestra))
        Finestra.Close()
    End Sub

    <Fact>
    Public Sub Stampa_ProduceIlPdfSullaStampantePredefinita()
        DueAnni()
        Dim CartellaPdf As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Directory.CreateDirectory(CartellaPdf)
        Dim Prima As Integer = Directory.GetFiles(CartellaPdf, "*.pdf").Length
        Dim Finestra As Parametri = ApriFinestra()
        Scegli(Finestra, True, "2025", "2024")
        Premi(Finestra, "tlbBtnStampa")
        Finestra.Close()

        Dim Attesa As Stopwatch = Stopwatch.StartNew()
        ' The loop polls every half second until a new PDF appears or 60 seconds pass. If no file
        ' appears in time, the newest existing PDF is read.
        Do While Directory.GetFiles(CartellaPdf, "*.pdf").Length = Prima AndAlso Attesa.Elapsed.TotalSeconds < 60
            Threading.Thread.Sleep(500)
        Loop
        ' The extra second gives the new file time to be completely written before it is read.
        Threading.Thread.Sleep(1000)
        Dim Pdf As String = Directory.GetFiles(CartellaPdf, "*.pdf").OrderBy(Function(f) File.GetLastWriteTime(f)).Last()
        ' Passing "-" as the output makes pdftotext write the text to standard output, which is
        ' read below.
        Dim Testo As Process = Process.Start(New ProcessStartInfo("pdftotext", """" & Pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Pagina As String = Testo.StandardOutput.ReadToEnd()
        Assert.Contains("Situazione del mese di Aprile - 2025 - confrontata con il mese di Aprile - 2024 (Famiglia)", Pagina)
        ' -450.00 is the April 2024 rent, present only because of the comparison.
        Assert.Contains("-450.00", Pagina)
    End Sub

    <Theory>
    <InlineData(False, "2019", "", 4, 4, 128)>
    <InlineData(False, "2025", "2019", 4, 4, 131)>
    <InlineData(True, "2025", "", 6, 4, 129)>
    <InlineData(True, "2025", "2024", 4, 6, 132)>
    Public Sub DatiMancanti_SoloLAvviso(ByVal Mensile As Boolean, ByVal Anno As String, ByVal AnnoConfronto As String, ByVal Mese As Integer, ByVal MeseConfronto As Integer, ByVal Testo As Integer)
        DueAnni()
        Dim Finestra As Parametri = ApriFinestra()
        Scegli(Finestra, Mensile, Anno, AnnoConfronto, Mese, MeseConfronto)
        ' Testo indexes the localized descriptions. Each case names a year or month with no data,
        ' either as the main period or as the comparison.
        Assert.Equal(Finestra.ConfigurazioniSoftware.DescrizioniInLingua(Testo), Avviso(Finestra, "tlbBtnVideo"))
        Finestra.Close()
    End Sub

    <Theory>
    <InlineData(0, "Stipendio Vendita auto Vendita libri Affitto Acqua Luce")>
    <InlineData(1, "Stipendio Vendita auto Vendita libri Acqua Affitto Luce")>
    Public Sub Ordinamento_PerImportoOAlfabetico(ByVal Ordinamento As Integer, ByVal Voci As String)
        NuoviDati()
        ' Amounts are chosen so that order by amount (Affitto 500, Acqua 120, Luce 80) differs
        ' from alphabetical order for expenses. For income the two orders coincide.
        ScriviMese("Spesa", 2025, 4, "Casa;Affitto;500", "Casa;Luce;80", "Casa;Acqua;120")
        ScriviMese("Entrata", 2025, 4, "Extra;Vendita libri;300", "Lavoro;Stipendio;1800", "Extra;Vendita auto;900")
        Dim Finestra As Parametri = ApriFinestra()
        Campo(Of ComboBox)(Finestra, "cmbSpeseOrdinamento").SelectedValue = Ordinamento
        Campo(Of ComboBox)(Finestra, "cmbEntrateOrdinamento").SelectedValue = Ordinamento
        Assert.Equal(Voci, String.Join(" ", Report(Finestra).Select(Function(r) r.Split("|"c)(2))))
        Finestra.Close()
    End Sub

    <Theory>
    <InlineData(False, 1, "Stipendio,Rimborso,Affitto,Multa")>
    <InlineData(True, 1, "Stipendio,Affitto")>
    <InlineData(False, 2, "Ufficio")>
    Public Sub Filtri_PagateIncassateEArchivio(ByVal SoloPagate As Boolean, ByVal Archivio As Integer, ByVal Voci As String)
        NuoviDati()
        ' A fourth field of false marks an entry as unpaid or not collected. A fifth field puts
        ' Ufficio in archive 2, so archive 1 shows the other four items.
        ScriviMese("Spesa", 2025, 4, "Casa;Affitto;500", "Auto;Multa;100;false", "Casa;Ufficio;300;true;2")
        ScriviMese("Entrata", 2025, 4, "Lavoro;Stipendio;1800", "Lavoro;Rimborso;50;false")
        Dim Finestra As Parametri = ApriFinestra()
        Campo(Of CheckBox)(Finestra, "chkSpesePagate").Checked = SoloPagate
        Campo(Of CheckBox)(Finestra, "chkEntrateIncassate").Checked = SoloPagate
        Campo(Of ComboBox)(Finestra, "cmbArchivioCorrente").SelectedValue = Archivio
        Assert.Equal(Voci, String.Join(",", Report(Finestra).Select(Function(r) r.Split("|"c)(2))))
        ' Choosing archive 2 for the report leaves CurrentArchiveID at 1.
        Assert.Equal(1, Finestra.ConfigurazioniSoftware.CurrentArchiveID)
        Finestra.Close()
    End Sub

End Class
