Imports System.Drawing
Imports Configurazioni

Public Class FinestraTests

    ''' <summary>
    ''' Configuration that records the help topics asked for.
    ''' </summary>
    Private Class ConfigurazioneConGuida
        Inherits ConfigurazioniSoftware
        ''' <summary>
        ''' Topics are kept in the order Help_Avvia received them, and the base call still runs
        ''' after each is recorded.
        ''' </summary>
        Public ReadOnly Argomenti As New List(Of String)

        Public Overrides Sub Help_Avvia(ByVal Argomento As String)
            Argomenti.Add(Argomento)
            MyBase.Help_Avvia(Argomento)
        End Sub
    End Class

    <Fact>
    Public Sub Avvio_MostraArchiviAnniMeseEOpzioniSalvate()
        NuoviDati()
        ' Only these year folders exist, so the year combo lists exactly 2023 and 2025 and selects
        ' the latest.
        IO.Directory.CreateDirectory(IO.Path.Combine(CartellaDati, "2023"))
        IO.Directory.CreateDirectory(IO.Path.Combine(CartellaDati, "2025"))
        ' The options file is written before the window opens, so the asserts below prove it is
        ' read at start; the colour is stored as an ARGB integer in text.
        Dim Salvate As Opzioni = Opzioni.Load(IO.Path.Combine(CartellaDati, "Opzioni.xml"))
        Salvate.SpeseColoreSfondo = Color.Red.ToArgb.ToString
        Salvate.EntrateOrdinamento = 1
        Salvate.StampaSoloSpesePagate = True
        Salvate.Save()

        Dim Finestra As Parametri = ApriFinestra()
        Assert.Equal("Stampe (Versione 1.0)", Finestra.Text)
        Assert.Equal("Archivio", Campo(Of MyLabel)(Finestra, "lblArchivioCorrente").Text)
        Assert.Equal(2, Campo(Of ComboBox)(Finestra, "cmbArchivioCorrente").Items.Count)
        Assert.Equal(1, Campo(Of ComboBox)(Finestra, "cmbArchivioCorrente").SelectedValue)
        Assert.Equal({"2023", "2025"}, Campo(Of ComboBox)(Finestra, "panelAnnuale_cmbAnno").Items.Cast(Of String))
        Assert.Equal("2025", Campo(Of ComboBox)(Finestra, "panelAnnuale_cmbAnno").Text)
        ' The month combo starts on the current month, so this holds on whatever day the test
        ' runs.
        Assert.Equal(Date.Now.Month, Campo(Of ComboBox)(Finestra, "panelMensile_cmbMese").SelectedValue)
        Assert.Equal(Color.Red.ToArgb, Campo(Of MyLabel)(Finestra, "txtColoreSpeseSaldo").BackgroundStyle.BackColor.ToArgb)
        ' Only the background colour was saved, so the text colour stays at its black default.
        Assert.Equal(Color.Black.ToArgb, Campo(Of MyLabel)(Finestra, "txtColoreSpeseSaldo").BackgroundStyle.TextColor.ToArgb)
        Assert.Equal(1, Campo(Of ComboBox)(Finestra, "cmbEntrateOrdinamento").SelectedValue)
        Assert.True(Campo(Of CheckBox)(Finestra, "chkSpesePagate").Checked)
        Assert.Equal(5, Campo(Of MyBubbleBar)(Finestra, "tlbStandard").MenuBarTab.Buttons.Count)

        ' Every panel stands under the toolbar and clear of the others, but for the annual and
        ' monthly panels, which share one place; every control stands clear of the others in its panel.
        Dim Pannelli As List(Of MyPanel) = Finestra.Controls.OfType(Of MyPanel).ToList()
        ' The annual and monthly panels occupy the same place and are shown one at a time, so that
        ' pair is exempt from the overlap check.
        Dim Condivisi() As MyPanel = {Campo(Of MyPanel)(Finestra, "panelAnnuale"), Campo(Of MyPanel)(Finestra, "panelMensile")}
        For Each Pannello As MyPanel In Pannelli
            Assert.True(Pannello.Top >= Campo(Of MyBubbleBar)(Finestra, "tlbStandard").Bottom)
            For Each Altro As MyPanel In Pannelli.Where(Function(p) p IsNot Pannello AndAlso Not (Condivisi.Contains(p) AndAlso Condivisi.Contains(Pannello)))
                ' The message names each panel by the text of its first control.
                Assert.False(Pannello.Bounds.IntersectsWith(Altro.Bounds), Pannello.Controls(0).Text & " / " & Altro.Controls(0).Text)
            Next
            For Each Oggetto As Control In Pannello.Controls
                For Each Altro As Control In Pannello.Controls
                    ' Each pair is checked twice, once from each side, and a control is never
                    ' compared with itself.
                    Assert.False(Oggetto IsNot Altro AndAlso Oggetto.Bounds.IntersectsWith(Altro.Bounds), Oggetto.Text & " / " & Altro.Text)
                Next
            Next
        Next
        Finestra.Close()
    End Sub

    <Fact>
    Public Sub Finestra_RegoleDeiGestori()
        NuoviDati()
        Dim Finestra As Parametri = ApriFinestra()
        ' KeyPreview lets the form receive keys such as F1 before the focused control does.
        Assert.True(Finestra.KeyPreview)

        Campo(Of RadioButton)(Finestra, "optTipoMensile").Checked = True
        Assert.True(Campo(Of Panel)(Finestra, "panelMensile").Visible)
        Assert.False(Campo(Of Panel)(Finestra, "panelAnnuale").Visible)
        Campo(Of CheckBox)(Finestra, "panelMensile_chkConfronta").Checked = True
        Assert.True(Campo(Of ComboBox)(Finestra, "panelMensile_cmbMese_Confronta").Enabled AndAlso Campo(Of ComboBox)(Finestra, "panelMensile_cmbAnno_Confronta").Enabled)
        Campo(Of CheckBox)(Finestra, "chkStampaCategorie").Checked = True
        ' In monthly mode the single-item option stays hidden even with categories on.
        Assert.False(Campo(Of CheckBox)(Finestra, "chkStampaCategorieAndVoceSingola").Visible)

        Campo(Of RadioButton)(Finestra, "optTipoAnnuale").Checked = True
        Assert.True(Campo(Of Panel)(Finestra, "panelAnnuale").Visible)
        Assert.False(Campo(Of Panel)(Finestra, "panelMensile").Visible)
        ' The compare year stays disabled until its checkbox is ticked.
        Assert.False(Campo(Of ComboBox)(Finestra, "panelAnnuale_cmbAnno_Confronta").Enabled)
        Campo(Of CheckBox)(Finestra, "panelAnnuale_chkConfronta").Checked = True
        Assert.True(Campo(Of ComboBox)(Finestra, "panelAnnuale_cmbAnno_Confronta").Enabled)
        Dim VoceSingola As CheckBox = Campo(Of CheckBox)(Finestra, "chkStampaCategorieAndVoceSingola")
        Assert.True(VoceSingola.Visible)

        VoceSingola.Checked = True
        ' Ticking single items hides the chart panel and clears its check; unticking shows the
        ' panel again but leaves charts unticked.
        Assert.False(Campo(Of Panel)(Finestra, "panelStampaGrafici").Visible)
        Assert.False(Campo(Of CheckBox)(Finestra, "chkStampaGrafici").Checked)
        VoceSingola.Checked = False
        Assert.True(Campo(Of Panel)(Finestra, "panelStampaGrafici").Visible)
        Assert.False(Campo(Of CheckBox)(Finestra, "chkStampaGrafici").Checked)

        VoceSingola.Checked = True
        Campo(Of CheckBox)(Finestra, "chkStampaCategorie").Checked = False
        ' Turning categories off both hides and unticks the single-item option.
        Assert.False(VoceSingola.Visible OrElse VoceSingola.Checked)
        Campo(Of CheckBox)(Finestra, "chkStampaCategorie").Checked = True
        VoceSingola.Checked = True
        Campo(Of RadioButton)(Finestra, "optTipoMensile").Checked = True
        ' Switching to monthly also unticks single items and brings back the chart panel.
        Assert.False(VoceSingola.Checked)
        Assert.True(Campo(Of Panel)(Finestra, "panelStampaGrafici").Visible)

        Premi(Finestra, "tlbBtnHome")
        ' Home closes the window, which disposes it.
        Assert.True(Finestra.IsDisposed)
    End Sub

    <Theory>
    <InlineData("ITALIANO", "Stampe")>
    <InlineData("ENGLISH", "Reports")>
    Public Sub Guida_F1EPulsanteAprono(ByVal Lingua As String, ByVal Argomento As String)
        NuoviDati()
        Dim Configurazione As New ConfigurazioneConGuida
        Configurazione.CurrentOptions.LinguaUtente = Lingua
        Dim Finestra As Parametri = ApriFinestra(Configurazione)
        ' OnKeyDown is protected, so it is called through reflection with F1 directly on the form.
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Finestra, {New KeyEventArgs(Keys.F1)})
        Premi(Finestra, "tlbBtnHelp")
        ' F1 and the help button ask for the same topic, chosen by the user language: ITALIANO
        ' gives Stampe and ENGLISH gives Reports.
        Assert.Equal({Argomento, Argomento}, Configurazione.Argomenti)
        Finestra.Close()
    End Sub

    <Fact>
    Public Sub Opzioni_SalvateDalReportSonoRiletteAllAvvio()
        NuoviDati()
        ScriviMese("Spesa", 2025, 4, "Casa;Affitto;500")
        Dim Finestra As Parametri = ApriFinestra()
        Campo(Of MyLabel)(Finestra, "txtColoreEntrateSaldo").BackgroundStyle.TextColor = Color.Blue
        Campo(Of ComboBox)(Finestra, "cmbSpeseOrdinamento").SelectedValue = 1
        Campo(Of CheckBox)(Finestra, "chkEntrateIncassate").Checked = True
        ' The options are changed and the report is run before closing, and the second window must
        ' then show the changed values.
        Report(Finestra)
        Finestra.Close()

        Finestra = ApriFinestra()
        Assert.Equal(Color.Blue.ToArgb, Campo(Of MyLabel)(Finestra, "txtColoreEntrateSaldo").BackgroundStyle.TextColor.ToArgb)
        Assert.Equal(1, Campo(Of ComboBox)(Finestra, "cmbSpeseOrdinamento").SelectedValue)
        ' Values left untouched come back as their defaults: ordering 0 and the paid-only check
        ' off.
        Assert.Equal(0, Campo(Of ComboBox)(Finestra, "cmbEntrateOrdinamento").SelectedValue)
        Assert.True(Campo(Of CheckBox)(Finestra, "chkEntrateIncassate").Checked)
        Assert.False(Campo(Of CheckBox)(Finestra, "chkSpesePagate").Checked)
        Finestra.Close()
    End Sub

End Class
