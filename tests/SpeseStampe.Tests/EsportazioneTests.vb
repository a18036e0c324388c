Imports System.IO
Imports OfficeOpenXml
Imports OfficeOpenXml.Drawing.Chart

Public Class EsportazioneTests

    ''' <summary>
    ''' Presses EXCEL and reads back the first sheet of the workbook it saved.
    ''' </summary>
    Private Shared Function Esporta(ByVal Finestra As Parametri) As ExcelWorksheet
        ' Starting one second back means a file saved in the same second as the press still passes
        ' the last-write-time check below.
        Dim Inizio As Date = Date.Now.AddSeconds(-1)
        Premi(Finestra, "tlbBtnExcel")
        ' The export saves to the temp folder under a name starting "Stampe ", and the newest such
        ' file written since Inizio is taken; if nothing was saved, Last throws and the test
        ' fails.
        Dim Salvato As String = Directory.GetFiles(Path.GetTempPath(), "Stampe *.xlsx").Where(Function(f) File.GetLastWriteTime(f) >= Inizio).OrderBy(Function(f) File.GetLastWriteTime(f)).Last()
        ' EPPlus 4 numbers worksheets from 1, so this is the first sheet of the saved workbook.
        Return New ExcelPackage(New FileInfo(Salvato)).Workbook.Worksheets(1)
    End Function

    ''' <summary>
    ''' The sheet's values a row a line, cells parted by "|".
    ''' </summary>
    Private Shared Function Righe(ByVal Foglio As ExcelWorksheet) As String()
        ' Every row and column from A1 to the last used cell is read, and the trailing "|" of
        ' empty cells is trimmed, so a blank row gives "" and a row ends at its last filled cell;
        ' invariant culture writes decimals with a point.
        Return Enumerable.Range(1, Foglio.Dimension.End.Row).Select(Function(r) String.Join("|", Enumerable.Range(1, Foglio.Dimension.End.Column).Select(Function(c) Convert.ToString(Foglio.Cells(r, c).Value, Globalization.CultureInfo.InvariantCulture))).TrimEnd("|"c)).ToArray()
    End Function

    <Fact>
    Public Sub Excel_AnnoConfrontatoConVariazioneEGrafico()
        NuoviDati()
        ' Luce appears only in 2025 and Gas only in 2024, so each has a zero in the other year.
        ScriviMese("Spesa", 2025, 4, "Casa;Affitto;500", "Casa;Luce;80.5")
        ScriviMese("Entrata", 2025, 4, "Lavoro;Stipendio;1800")
        ScriviMese("Spesa", 2024, 4, "Casa;Affitto;450", "Casa;Gas;30")
        ScriviMese("Entrata", 2024, 4, "Lavoro;Stipendio;1700")
        Dim Finestra As Parametri = ApriFinestra()
        Campo(Of ComboBox)(Finestra, "panelAnnuale_cmbAnno").Text = "2025"
        Campo(Of CheckBox)(Finestra, "panelAnnuale_chkConfronta").Checked = True
        Campo(Of ComboBox)(Finestra, "panelAnnuale_cmbAnno_Confronta").Text = "2024"
        Dim Foglio As ExcelWorksheet = Esporta(Finestra)
        Finestra.Close()

        ' Var. % is (2025 - 2024) / 2024: Stipendio 100 / 1700 = 0.0588 and Affitto (-500 + 450) /
        ' -450 = 0.111; Luce against a zero gives 1, and Gas with nothing in 2025 gives -1. The
        ' totals are -580.5 = -500 - 80.5 and -480 = -450 - 30, and Risultato is 1219.5 = 1800 -
        ' 580.5 and 1220 = 1700 - 480; total rows carry no variation.
        Assert.Equal({"Situazione dell'anno 2025 - confrontata con l'anno 2024 (Famiglia)", "", "Intero anno",
                      "Dettagli|Entrate 2025|Spese 2025|Entrate 2024|Spese 2024|Var. %",
                      "Stipendio|1800||1700||0.0588235294117647",
                      "Affitto||-500||-450|0.111111111111111",
                      "Luce||-80.5||0|1",
                      "Gas||0||-30|-1",
                      "Totale periodo|1800|-580.5|1700|-480", "",
                      "Risultato|1219.5||1220"}, Righe(Foglio))
        Assert.True(Foglio.Cells("A1").Style.Font.Bold)
        ' Row 6 is Affitto, so C6 holds its 2025 expense and F6 its variation.
        Assert.Equal("#,##0.00", Foglio.Cells("C6").Style.Numberformat.Format)
        Assert.Equal("0.00%", Foglio.Cells("F6").Style.Numberformat.Format)
        Dim Grafico As ExcelChart = DirectCast(Foglio.Drawings(0), ExcelChart)
        ' The chart plots only the 2025 income and expense columns B and C over the four detail
        ' rows 5 to 8, with A as categories and headers B4 and C4 naming the series; the
        ' comparison columns and Var. % are left out.
        Assert.Equal({"'1'!B5:B8 '1'!A5:A8 '1'!B4", "'1'!C5:C8 '1'!A5:A8 '1'!C4"}, Grafico.Series.Cast(Of ExcelChartSerie).Select(Function(s) s.Series & " " & s.XSeries & " " & s.HeaderAddress.Address))
    End Sub

    <Fact>
    Public Sub Excel_CategorieEVociSingole_SubtotaliFuoriDaiTotali()
        NuoviDati()
        ' Expenses fall in April and income in May, and the whole-year block sums both months.
        ScriviMese("Spesa", 2025, 4, "Casa;Affitto;500", "Casa;Luce;80.5", "Auto;Benzina;60")
        ScriviMese("Entrata", 2025, 5, "Lavoro;Stipendio;1800", "Lavoro;Premio;200")
        Dim Finestra As Parametri = ApriFinestra()
        Campo(Of CheckBox)(Finestra, "chkStampaCategorie").Checked = True
        Campo(Of CheckBox)(Finestra, "chkStampaCategorieAndVoceSingola").Checked = True
        Dim Foglio As ExcelWorksheet = Esporta(Finestra)
        Finestra.Close()

        ' Each category row holds its subtotal one column before its items (income C with items in
        ' D, expenses E with items in F). Totale periodo sums only the item columns: 2000 = 1800 +
        ' 200 and -640.5 = -500 - 80.5 - 60. Risultato is 1359.5 = 2000 - 640.5.
        Assert.Equal({"Situazione dell'anno 2025 (Famiglia)", "", "Intero anno",
                      "Categorie|Dettagli||Entrate 2025||Spese 2025",
                      "Lavoro||2000", "|Stipendio||1800", "|Premio||200",
                      "Casa||||-580.5", "|Affitto||||-500", "|Luce||||-80.5",
                      "Auto||||-60", "|Benzina||||-60",
                      "Totale periodo|||2000||-640.5", "",
                      "Risultato|||1359.5"}, Righe(Foglio))
        ' With categories and single items printed, the export adds no chart.
        Assert.Equal(0, Foglio.Drawings.Count)
    End Sub

    <Fact>
    Public Sub Excel_CategorieEVociSingole_ConfrontoNelleSueColonne()
        NuoviDati()
        ScriviMese("Spesa", 2025, 4, "Casa;Affitto;500")
        ScriviMese("Entrata", 2025, 4, "Lavoro;Stipendio;1800")
        ScriviMese("Spesa", 2024, 4, "Casa;Affitto;450")
        ScriviMese("Entrata", 2024, 4, "Lavoro;Stipendio;1700")
        Dim Finestra As Parametri = ApriFinestra()
        Campo(Of CheckBox)(Finestra, "chkStampaCategorie").Checked = True
        Campo(Of CheckBox)(Finestra, "chkStampaCategorieAndVoceSingola").Checked = True
        Campo(Of CheckBox)(Finestra, "panelAnnuale_chkConfronta").Checked = True
        ' cmbAnno is left as the window sets it, and the headers below show 2025.
        Campo(Of ComboBox)(Finestra, "panelAnnuale_cmbAnno_Confronta").Text = "2024"
        Dim Foglio As ExcelWorksheet = Esporta(Finestra)
        Finestra.Close()

        ' Skip(3) drops the title, the blank row and the block name. Each year takes four columns
        ' (income category and item, then expense category and item: C to F for 2025, G to J for
        ' 2024), and Var. % sits in K for category and item rows alike. Risultato is 1300 = 1800 -
        ' 500 and 1250 = 1700 - 450.
        Assert.Equal({"Categorie|Dettagli||Entrate 2025||Spese 2025||Entrate 2024||Spese 2024|Var. %",
                      "Lavoro||1800||||1700||||0.0588235294117647", "|Stipendio||1800||||1700|||0.0588235294117647",
                      "Casa||||-500||||-450||0.111111111111111", "|Affitto||||-500||||-450|0.111111111111111",
                      "Totale periodo|||1800||-500||1700||-450", "",
                      "Risultato|||1300||||1250"}, Righe(Foglio).Skip(3))
    End Sub

    <Fact>
    Public Sub Excel_SingoliMesi_UnGraficoPerBlocco()
        NuoviDati()
        ScriviMese("Spesa", 2025, 4, "Casa;Affitto;500")
        ScriviMese("Entrata", 2025, 5, "Lavoro;Stipendio;1800")
        Dim Finestra As Parametri = ApriFinestra()
        Campo(Of CheckBox)(Finestra, "panelAnnuale_chkSingoliMesi").Checked = True
        Dim Foglio As ExcelWorksheet = Esporta(Finestra)
        Finestra.Close()

        ' The whole-year block comes first, then April and May in calendar order.
        Assert.Equal({"Intero anno", "Aprile", "Maggio"}, Righe(Foglio).Where(Function(r) r = "Intero anno" OrElse r = "Aprile" OrElse r = "Maggio"))
        ' There is one chart per block, and each first series lies in column B. The whole year
        ' spans two detail rows (5 to 6), while each month's block has a single row, at 12 and at
        ' 18.
        Assert.Equal({"'1'!B5:B6", "'1'!B12", "'1'!B18"}, Foglio.Drawings.Cast(Of ExcelChart).Select(Function(g) g.Series(0).Series))
    End Sub

End Class
