''' <summary>
''' Collects report options (archive, annual or monthly period with an optional comparison period,
''' category grouping, charts, colours and sort order) and produces a report of Entrate and Spese on
''' screen, on the printer or as an Excel file. Load builds every control in code, and
''' ConfiguraOggetti then sizes and places them. A toolbar click runs FunzioniToolbar. It checks the
''' data folders, saves the options, and sums loaded records into dtEntrate and dtSpese via
''' CalcolaEntrate and CalcolaSpese. It then merges those into one print table through
''' AddRowToPrint, assigns sort keys and passes a sorted view on. AddRowToPrint reads the period
''' fields, so FunzioniToolbar sets them first.
''' </summary>
Public Class Parametri
    Inherits Configurazioni.MyForm

#Region "Proprietà"
    ''' <summary>
    ''' Backing field for ConfigurazioniSoftware. It must be assigned before the form loads, because
    ''' Load and every later method call into it directly, with no check for Nothing.
    ''' </summary>
    Private _ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware
    Public Property ConfigurazioniSoftware() As Configurazioni.ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As Configurazioni.ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property
#End Region

#Region "Variabili Locali"
    ''' <summary>
    ''' String helper used only to pad the month number when FunzioniToolbar builds the Spese file
    ''' name.
    ''' </summary>
    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    ''' <summary>
    ''' Directory and file existence checks that FunzioniToolbar runs before it saves options or
    ''' loads any data.
    ''' </summary>
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Private ReadOnly panelArchivio As New Configurazioni.MyPanel
    Private ReadOnly lblArchivioCorrente As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbArchivioCorrente As New Configurazioni.MyComboBox(1)
    Private ReadOnly panelTipo As New Configurazioni.MyPanel
    ''' <summary>
    ''' WithEvents lets optTipoAnnuale_CheckedChanged and optTipoMensile_CheckedChanged attach
    ''' through Handles clauses. The other controls whose events matter are plain ReadOnly fields
    ''' and are wired with AddHandler in Load.
    ''' </summary>
    Private WithEvents optTipoAnnuale As New Configurazioni.MyRadioButton
    Private WithEvents optTipoMensile As New Configurazioni.MyRadioButton
    Private ReadOnly panelAnnuale As New Configurazioni.MyPanel
    Private ReadOnly panelMensile As New Configurazioni.MyPanel
    Private ReadOnly panelMensile_lblAnno As New Configurazioni.MyLabel(1)
    Private ReadOnly panelMensile_lblMese As New Configurazioni.MyLabel(1)
    Private ReadOnly panelMensile_cmbMese As New Configurazioni.MyComboBox(1)
    Private ReadOnly panelMensile_cmbAnno As New Configurazioni.MyComboBox(1)
    ''' <summary>
    ''' Enables the two comparison combos of the monthly panel. FunzioniToolbar reads those combos
    ''' only while this box is checked.
    ''' </summary>
    Private WithEvents panelMensile_chkConfronta As New Configurazioni.MyCheckBox
    Private ReadOnly panelMensile_lblConfronta As New Configurazioni.MyLabel(1)
    Private ReadOnly panelMensile_lblAnno_Confronta As New Configurazioni.MyLabel(1)
    Private ReadOnly panelMensile_lblMese_Confronta As New Configurazioni.MyLabel(1)
    Private ReadOnly panelMensile_cmbMese_Confronta As New Configurazioni.MyComboBox(1)
    Private ReadOnly panelMensile_cmbAnno_Confronta As New Configurazioni.MyComboBox(1)
    Private ReadOnly panelAnnuale_lblAnno As New Configurazioni.MyLabel(1)
    Private ReadOnly panelAnnuale_cmbAnno As New Configurazioni.MyComboBox(1)
    ''' <summary>
    ''' Enables panelAnnuale_cmbAnno_Confronta. FunzioniToolbar reads the comparison year only while
    ''' this box is checked.
    ''' </summary>
    Private WithEvents panelAnnuale_chkConfronta As New Configurazioni.MyCheckBox
    Private ReadOnly panelAnnuale_lblConfronta As New Configurazioni.MyLabel(1)
    Private ReadOnly panelAnnuale_lblAnno_Confronta As New Configurazioni.MyLabel(1)
    Private ReadOnly panelAnnuale_cmbAnno_Confronta As New Configurazioni.MyComboBox(1)
    ''' <summary>
    ''' In annual mode, checking this makes FunzioniToolbar add a further set of print rows for each
    ''' month, 1 to 12, after the yearly rows.
    ''' </summary>
    Private ReadOnly panelAnnuale_chkSingoliMesi As New Configurazioni.MyCheckBox
    Private ReadOnly panelAnnuale_lblSingoliMesi As New Configurazioni.MyLabel(1)
    Private ReadOnly panelStampaCategorie As New Configurazioni.MyPanel
    Private ReadOnly lblStampaCategorie As New Configurazioni.MyLabel(1)
    Private ReadOnly chkStampaCategorie As New Configurazioni.MyCheckBox
    Private ReadOnly lblStampaCategorieAndVoceSingola As New Configurazioni.MyLabel(1)
    ''' <summary>
    ''' Visible only while chkStampaCategorie is checked and the annual type is selected. When
    ''' checked it switches charts off, and FunzioniToolbar then emits a total row per category
    ''' above its detail rows.
    ''' </summary>
    Private ReadOnly chkStampaCategorieAndVoceSingola As New Configurazioni.MyCheckBox
    Private ReadOnly panelStampaGrafici As New Configurazioni.MyPanel
    Private ReadOnly lblStampaGrafici As New Configurazioni.MyLabel(1)
    Private ReadOnly chkStampaGrafici As New Configurazioni.MyCheckBox
    Private ReadOnly panelParametri As New Configurazioni.MyPanel
    Private ReadOnly lblColoreEntrateSaldo As New Configurazioni.MyLabel(1)
    ''' <summary>
    ''' A label used as a colour preview. btnColore_Click edits its BackgroundStyle colours, and
    ''' FunzioniToolbar reads them back into CurrentOptions.
    ''' </summary>
    Private ReadOnly txtColoreEntrateSaldo As New Configurazioni.MyLabel(1)
    Private ReadOnly btnColoreSfondoEntrateSaldo As New Configurazioni.MyButton(1)
    Private ReadOnly btnColoreTestoEntrateSaldo As New Configurazioni.MyButton(1)
    Private ReadOnly lblEntrateOrdinamento As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbEntrateOrdinamento As New Configurazioni.MyComboBox(1)
    Private ReadOnly lblEntrateIncassate As New Configurazioni.MyLabel(1)
    Private ReadOnly chkEntrateIncassate As New Configurazioni.MyCheckBox
    Private ReadOnly lblColoreSpeseSaldo As New Configurazioni.MyLabel(1)
    Private ReadOnly txtColoreSpeseSaldo As New Configurazioni.MyLabel(1)
    Private ReadOnly btnColoreSfondoSpeseSaldo As New Configurazioni.MyButton(1)
    Private ReadOnly btnColoreTestoSpeseSaldo As New Configurazioni.MyButton(1)
    Private ReadOnly lblSpeseOrdinamento As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbSpeseOrdinamento As New Configurazioni.MyComboBox(1)
    Private ReadOnly lblSpesePagate As New Configurazioni.MyLabel(1)
    Private ReadOnly chkSpesePagate As New Configurazioni.MyCheckBox
    Private ReadOnly tlbStandard As New Configurazioni.MyBubbleBar
    Private ReadOnly tlbBtnVideo As New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnStampa As New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnExcel As New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnHelp As New Configurazioni.MyBubbleBarButton
    Private ReadOnly tlbBtnHome As New Configurazioni.MyBubbleBarButton
    ''' <summary>
    ''' Supplies the archive list for cmbArchivioCorrente. Its ConfigurazioniSoftware is assigned in
    ''' Load before its Load call.
    ''' </summary>
    Private ReadOnly GestioneArchivi As New Configurazioni.Archivi

    ''' <summary>
    ''' Sums of loaded records keyed by Anno, Mese, Categoria and Descrizione. They are recreated at
    ''' every toolbar run and filled by CalcolaEntrate and CalcolaSpese.
    ''' </summary>
    Private dtEntrate As DataTable
    Private dtSpese As DataTable
    ''' <summary>
    ''' Period being printed. MeseConsiderato 0 means the whole year, and 0 in the _Confronta fields
    ''' means no comparison. AddRowToPrint turns those zeros into period strings such as "0-00" that
    ''' no loaded row can match.
    ''' </summary>
    Private AnnoConsiderato As Integer = 0
    Private AnnoConsiderato_Confronta As Integer = 0
    Private MeseConsiderato As Integer = 0
    Private MeseConsiderato_Confronta As Integer = 0

    ''' <summary>
    ''' Exporter created anew for each Excel run. FunzioniToolbar attaches its ElaborazioneTerminata
    ''' event with AddHandler on every new instance.
    ''' </summary>
    Private WithEvents EsportaSpese As clsExcel
#End Region

#Region "Funzioni Form"
    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "FORM EVENTS"
    ''' <summary>
    ''' Builds the whole form in code. It wires events and fills the toolbar, then creates each
    ''' panel and its controls with row and column positions, data sources and saved option values.
    ''' ConfiguraOggetti is called last because it measures the controls created here.
    ''' </summary>
    Private Sub Parametri_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Settaggio nuova finestra
        Visible = False

        'Definizione Oggetti Tastiera
        ConfigurazioniSoftware.DefinizioneObjStd(Me, String.Empty)


        'Titolo Form
        Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(89) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(1) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"

        'Inizializza oggetto Gestione Archivi
        GestioneArchivi.ConfigurazioniSoftware = ConfigurazioniSoftware

        'Assegnazione Eventi
        AddHandler chkStampaCategorie.CheckedChanged, AddressOf chkStampaCategorie_CheckedChanged
        ' These check boxes are ReadOnly fields without WithEvents, so Handles cannot be used and
        ' their handlers are attached here. The two handlers cascade: clearing the combined option
        ' in chkStampaCategorie_CheckedChanged raises
        ' chkStampaCategorieAndVoceSingola_CheckedChanged.
        AddHandler chkStampaCategorieAndVoceSingola.CheckedChanged, AddressOf chkStampaCategorieAndVoceSingola_CheckedChanged

        'Selezione colori
        AddHandler btnColoreSfondoEntrateSaldo.Click, AddressOf btnColore_Click
        ' All four colour buttons share btnColore_Click, which tells them apart by comparing
        ' sender with each field.
        AddHandler btnColoreTestoEntrateSaldo.Click, AddressOf btnColore_Click
        AddHandler btnColoreSfondoSpeseSaldo.Click, AddressOf btnColore_Click
        AddHandler btnColoreTestoSpeseSaldo.Click, AddressOf btnColore_Click


        'GRAFICA TOOLBAR
        '----------------------------------------------------------------------
        tlbBtnHelp.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(3) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
        ' Each toolbar button gets its own small handler that forwards a code string to
        ' FunzioniToolbar.
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

        tlbBtnVideo.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(26)
        tlbBtnVideo.Image = ConfigurazioniSoftware.ToolbarImageList("VIDEO")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnVideo)
        AddHandler tlbBtnVideo.Click, AddressOf tlbBtnVideo_Click

        tlbBtnStampa.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(27)
        tlbBtnStampa.Image = ConfigurazioniSoftware.ToolbarImageList("STAMPA")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnStampa)
        AddHandler tlbBtnStampa.Click, AddressOf tlbBtnStampa_Click

        tlbBtnExcel.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(97)
        tlbBtnExcel.Image = ConfigurazioniSoftware.ToolbarImageList("EXCEL")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnExcel)
        AddHandler tlbBtnExcel.Click, AddressOf tlbBtnExcel_Click

        tlbBtnHome.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(9)
        tlbBtnHome.Image = ConfigurazioniSoftware.ToolbarImageList("HOME")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHome)
        ' The Home button reuses btnAnnulla_Click, so it only closes the form.
        AddHandler tlbBtnHome.Click, AddressOf btnAnnulla_Click

        Controls.Add(tlbStandard)

        'CREAZIONE FORM
        '------------------------------------------------------------------------------------------
        panelArchivio.PosizioneRiga = 1
        Controls.Add(panelArchivio)

        With lblArchivioCorrente
            .IndiceDescrizione = 753
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        panelArchivio.Controls.Add(lblArchivioCorrente)

        With cmbArchivioCorrente
            ' Placed on the label's row, one column to its right. The same pattern positions most
            ' label and field pairs below, so moving a label moves the field next to it.
            .PosizioneRiga = lblArchivioCorrente.PosizioneRiga
            .PosizioneColonna = lblArchivioCorrente.PosizioneColonna + 1
            .DropDownStyle = ComboBoxStyle.DropDownList
            ' Widths are given at a base size and multiplied by the screen width factor, e.g. 200
            ' with a factor of 2 gives 400. Every offset in ConfiguraOggetti is scaled the same
            ' way.
            .Width = 200 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        End With
        panelArchivio.Controls.Add(cmbArchivioCorrente)

        With cmbArchivioCorrente
            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            ' DataSource is bound after ValueMember and DisplayMember so the items show
            ' Descrizione and carry ID from the start. SelectedValue then preselects the archive
            ' that is current in the configuration, and FunzioniToolbar reads it back as an
            ' Integer.
            .DataSource = GestioneArchivi.Load(True, False)
            .SelectedValue = ConfigurazioniSoftware.CurrentArchiveID
        End With

        '---------------------------------------------------------------------
        panelTipo.PosizioneRiga = panelArchivio.PosizioneRiga
        Controls.Add(panelTipo)

        With optTipoAnnuale
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 90
            ' Checking this radio button here already raises optTipoAnnuale_CheckedChanged through
            ' its WithEvents wiring. At this point chkStampaCategorie is still unchecked, so that
            ' handler only sets panel visibility.
            .Checked = True
        End With
        panelTipo.Controls.Add(optTipoAnnuale)


        With panelAnnuale
            ' Shares panelTipo's row with panelMensile. ConfiguraOggetti gives both the same Left,
            ' and the type handlers keep only one of them visible.
            .PosizioneRiga = panelTipo.PosizioneRiga
            .Visible = True
        End With
        Controls.Add(panelAnnuale)

        With panelAnnuale_lblAnno
            .IndiceDescrizione = 52
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        panelAnnuale.Controls.Add(panelAnnuale_lblAnno)

        ' One list of years feeds all four year combos, so main and comparison choices always come
        ' from the same set.
        Dim AnniDefiniti As Generic.List(Of Integer) = ConfigurazioniSoftware.GetAnniDefiniti()
        With panelAnnuale_cmbAnno
            .PosizioneRiga = panelAnnuale_lblAnno.PosizioneRiga
            .PosizioneColonna = panelAnnuale_lblAnno.PosizioneColonna + 1
            .Definisci_MaxLenght(4)
            .Width = 40 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
            For Each iAnno As Integer In AnniDefiniti
                .Items.Add(iAnno.ToString)
            Next
            ' Preselects the last entry of the list. With an empty list the index is -1 and
            ' nothing is selected, so the empty text would then fail the Integer conversion in
            ' FunzioniToolbar.
            .SelectedIndex = .Items.Count - 1
        End With
        panelAnnuale.Controls.Add(panelAnnuale_cmbAnno)

        With panelAnnuale_chkConfronta
            ' The comparison check box sits one row below the year, and the comparison year combo
            ' sits one row further down.
            .PosizioneRiga = panelAnnuale_cmbAnno.PosizioneRiga + 1
            .PosizioneColonna = 1
        End With
        panelAnnuale.Controls.Add(panelAnnuale_chkConfronta)

        With panelAnnuale_lblConfronta
            .IndiceDescrizione = 92
            .PosizioneRiga = panelAnnuale_chkConfronta.PosizioneRiga
        End With
        panelAnnuale.Controls.Add(panelAnnuale_lblConfronta)

        With panelAnnuale_lblAnno_Confronta
            .IndiceDescrizione = panelAnnuale_lblAnno.IndiceDescrizione
            .PosizioneRiga = panelAnnuale_lblConfronta.PosizioneRiga + 1
            .PosizioneColonna = panelAnnuale_lblAnno.PosizioneColonna
        End With
        panelAnnuale.Controls.Add(panelAnnuale_lblAnno_Confronta)

        With panelAnnuale_cmbAnno_Confronta
            .PosizioneRiga = panelAnnuale_lblAnno_Confronta.PosizioneRiga
            .PosizioneColonna = panelAnnuale_cmbAnno.PosizioneColonna
            .Definisci_MaxLenght(4)
            .Width = panelAnnuale_cmbAnno.Width
            For Each iAnno As Integer In AnniDefiniti
                .Items.Add(iAnno.ToString)
            Next
            .SelectedIndex = .Items.Count - 1
            ' Starts disabled. panelAnnuale_chkConfronta_CheckedChanged enables it, and it is read
            ' only while that box is checked.
            .Enabled = False
        End With
        panelAnnuale.Controls.Add(panelAnnuale_cmbAnno_Confronta)

        With panelAnnuale_chkSingoliMesi
            .PosizioneRiga = panelAnnuale_chkConfronta.PosizioneRiga
            ' Shares the comparison row, one column past the year combo. ConfiguraOggetti then
            ' pulls its label 10 scaled units left.
            .PosizioneColonna = panelAnnuale_cmbAnno.PosizioneColonna + 1
        End With
        panelAnnuale.Controls.Add(panelAnnuale_chkSingoliMesi)

        With panelAnnuale_lblSingoliMesi
            .IndiceDescrizione = 879
            .PosizioneRiga = panelAnnuale_chkConfronta.PosizioneRiga
            .PosizioneColonna = panelAnnuale_chkSingoliMesi.PosizioneColonna + 1
        End With
        panelAnnuale.Controls.Add(panelAnnuale_lblSingoliMesi)

        '---------------------------------------------------------------------
        With optTipoMensile
            .PosizioneRiga = optTipoAnnuale.PosizioneRiga + 1
            .PosizioneColonna = optTipoAnnuale.PosizioneColonna
            .IndiceDescrizione = 91
        End With
        panelTipo.Controls.Add(optTipoMensile)

        With panelMensile
            .PosizioneRiga = panelTipo.PosizioneRiga
            ' Starts hidden because annual is the default type.
            .Visible = False
        End With
        Controls.Add(panelMensile)

        With panelMensile_lblMese
            .IndiceDescrizione = 51
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        panelMensile.Controls.Add(panelMensile_lblMese)

        With panelMensile_cmbMese
            .PosizioneRiga = panelMensile_lblMese.PosizioneRiga
            .PosizioneColonna = 2
            .DropDownStyle = ComboBoxStyle.DropDownList
        End With
        panelMensile.Controls.Add(panelMensile_cmbMese)

        With panelMensile_cmbMese
            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            .DataSource = ConfigurazioniSoftware.GlobalMesi
            ' Selection is by ID, matched against the current month number, 1 to 12.
            ' FunzioniToolbar reads the same ID back as MeseConsiderato and uses it in file names
            ' and loads.
            .SelectedValue = System.DateTime.Now.Date.Month
        End With


        With panelMensile_lblAnno
            .IndiceDescrizione = 52
            ' No column is set for this label or for the year combo beside it. ConfiguraOggetti
            ' places both by Left, after the month combo.
            .PosizioneRiga = panelMensile_lblMese.PosizioneRiga
        End With
        panelMensile.Controls.Add(panelMensile_lblAnno)

        With panelMensile_cmbAnno
            .PosizioneRiga = panelMensile_lblAnno.PosizioneRiga
            .Definisci_MaxLenght(4)
            .Width = panelAnnuale_cmbAnno.Width
            For Each iAnno As Integer In AnniDefiniti
                .Items.Add(iAnno.ToString)
            Next
            .SelectedIndex = .Items.Count - 1
        End With
        panelMensile.Controls.Add(panelMensile_cmbAnno)

        With panelMensile_chkConfronta
            .PosizioneRiga = panelMensile_cmbAnno.PosizioneRiga + 1
            .PosizioneColonna = 1
        End With
        panelMensile.Controls.Add(panelMensile_chkConfronta)

        With panelMensile_lblConfronta
            .IndiceDescrizione = 92
            .PosizioneRiga = panelMensile_chkConfronta.PosizioneRiga
        End With
        panelMensile.Controls.Add(panelMensile_lblConfronta)

        With panelMensile_lblMese_Confronta
            .IndiceDescrizione = panelMensile_lblMese.IndiceDescrizione
            .PosizioneRiga = panelMensile_chkConfronta.PosizioneRiga + 1
            .PosizioneColonna = panelMensile_lblMese.PosizioneColonna
        End With
        panelMensile.Controls.Add(panelMensile_lblMese_Confronta)

        With panelMensile_cmbMese_Confronta
            .PosizioneRiga = panelMensile_lblMese_Confronta.PosizioneRiga
            .PosizioneColonna = panelMensile_cmbMese.PosizioneColonna
            .DropDownStyle = ComboBoxStyle.DropDownList
            ' Disabled until panelMensile_chkConfronta is checked, like the comparison year combo
            ' below.
            .Enabled = False
        End With
        panelMensile.Controls.Add(panelMensile_cmbMese_Confronta)

        With panelMensile_cmbMese_Confronta
            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            .DataSource = ConfigurazioniSoftware.GlobalMesi2
            .SelectedValue = System.DateTime.Now.Date.Month
        End With

        With panelMensile_lblAnno_Confronta
            .IndiceDescrizione = panelMensile_lblAnno.IndiceDescrizione
            .PosizioneRiga = panelMensile_lblMese_Confronta.PosizioneRiga
        End With
        panelMensile.Controls.Add(panelMensile_lblAnno_Confronta)

        With panelMensile_cmbAnno_Confronta
            .PosizioneRiga = panelMensile_lblAnno_Confronta.PosizioneRiga
            .Definisci_MaxLenght(4)
            .Width = panelAnnuale_cmbAnno.Width
            For Each iAnno As Integer In AnniDefiniti
                .Items.Add(iAnno.ToString)
            Next
            .SelectedIndex = .Items.Count - 1
            .Enabled = False
        End With
        panelMensile.Controls.Add(panelMensile_cmbAnno_Confronta)
        '---------------------------------------------------------------------
        panelStampaGrafici.PosizioneRiga = panelMensile.PosizioneRiga + 1
        Controls.Add(panelStampaGrafici)

        With lblStampaGrafici
            .PosizioneRiga = 1
            .IndiceDescrizione = 875
            .PosizioneColonna = 1
        End With
        panelStampaGrafici.Controls.Add(lblStampaGrafici)

        With chkStampaGrafici
            .PosizioneRiga = lblStampaGrafici.PosizioneRiga
            .PosizioneColonna = 2
            ' Charts are on by default. chkStampaCategorieAndVoceSingola_CheckedChanged clears
            ' this and hides the panel when combined category and detail output is chosen.
            .Checked = True
        End With
        panelStampaGrafici.Controls.Add(chkStampaGrafici)
        '---------------------------------------------------------------------
        panelStampaCategorie.PosizioneRiga = panelStampaGrafici.PosizioneRiga
        Controls.Add(panelStampaCategorie)

        With lblStampaCategorie
            .PosizioneRiga = 1
            .IndiceDescrizione = 836
            .PosizioneColonna = 1
        End With
        panelStampaCategorie.Controls.Add(lblStampaCategorie)

        With chkStampaCategorie
            .PosizioneRiga = lblStampaCategorie.PosizioneRiga
            .PosizioneColonna = 2
        End With
        panelStampaCategorie.Controls.Add(chkStampaCategorie)

        With lblStampaCategorieAndVoceSingola
            .PosizioneRiga = lblStampaCategorie.PosizioneRiga
            .IndiceDescrizione = 878
            .PosizioneColonna = chkStampaCategorie.PosizioneColonna + 1
            ' Hidden until chkStampaCategorie is checked in annual mode, as decided by
            ' chkStampaCategorie_CheckedChanged and optTipoAnnuale_CheckedChanged.
            .Visible = False
        End With
        panelStampaCategorie.Controls.Add(lblStampaCategorieAndVoceSingola)

        With chkStampaCategorieAndVoceSingola
            .PosizioneRiga = lblStampaCategorieAndVoceSingola.PosizioneRiga
            .PosizioneColonna = lblStampaCategorieAndVoceSingola.PosizioneColonna + 1
            .Visible = False
        End With
        panelStampaCategorie.Controls.Add(chkStampaCategorieAndVoceSingola)
        '---------------------------------------------------------------------

        panelParametri.PosizioneRiga = panelStampaCategorie.PosizioneRiga + 1
        Controls.Add(panelParametri)

        With lblColoreEntrateSaldo
            .IndiceDescrizione = 852
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        panelParametri.Controls.Add(lblColoreEntrateSaldo)

        With txtColoreEntrateSaldo
            .PosizioneRiga = lblColoreEntrateSaldo.PosizioneRiga
            .PosizioneColonna = lblColoreEntrateSaldo.PosizioneColonna + 1
            .AutoSize = False
            ' Shows a sample amount in the configured number format, so the chosen colours are
            ' previewed on a figure like the printed totals.
            .Text = 9999.999.ToString(ConfigurazioniSoftware.GetFormatoNumeri)
            .Width = 100 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
            ' Saved colours are the text of Color.ToArgb, and CType to Integer plus FromArgb
            ' restores them. For example, opaque white is stored as "-1" and comes back as white.
            .BackgroundStyle.TextColor = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreTesto, Integer))
            .BackgroundStyle.BackColor = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreSfondo, Integer))
        End With
        panelParametri.Controls.Add(txtColoreEntrateSaldo)


        With btnColoreSfondoEntrateSaldo
            ' Placeholder text. ConfiguraOggetti replaces it with the localised caption.
            .Text = "AAA"
            .PosizioneRiga = lblColoreEntrateSaldo.PosizioneRiga
            .PosizioneColonna = txtColoreEntrateSaldo.PosizioneColonna + 1
        End With
        panelParametri.Controls.Add(btnColoreSfondoEntrateSaldo)

        With btnColoreTestoEntrateSaldo
            .Text = "AAA"
            .PosizioneRiga = lblColoreEntrateSaldo.PosizioneRiga
            .PosizioneColonna = btnColoreSfondoEntrateSaldo.PosizioneColonna + 1
        End With
        panelParametri.Controls.Add(btnColoreTestoEntrateSaldo)

        With lblEntrateOrdinamento
            .IndiceDescrizione = 855
            .PosizioneRiga = txtColoreEntrateSaldo.PosizioneRiga + 1
            .PosizioneColonna = 1
        End With
        panelParametri.Controls.Add(lblEntrateOrdinamento)

        With cmbEntrateOrdinamento
            .PosizioneRiga = lblEntrateOrdinamento.PosizioneRiga
            ' Given only a row. ConfiguraOggetti sets its Left and Width so it spans from the
            ' preview label to the right edge of the background-colour button.
            .DropDownStyle = ComboBoxStyle.DropDownList
        End With
        panelParametri.Controls.Add(cmbEntrateOrdinamento)

        With lblEntrateIncassate
            .PosizioneRiga = lblEntrateOrdinamento.PosizioneRiga
            ' No column is set. ConfiguraOggetti aligns this label under
            ' btnColoreTestoEntrateSaldo and puts the check box after it.
            .IndiceDescrizione = 888
        End With
        panelParametri.Controls.Add(lblEntrateIncassate)

        With chkEntrateIncassate
            .PosizioneRiga = lblEntrateIncassate.PosizioneRiga
            ' Loaded from StampaSoloEntrateIncassate. FunzioniToolbar passes the negation of this
            ' box to the Entrate load and saves it back.
            .Checked = ConfigurazioniSoftware.CurrentOptions.StampaSoloEntrateIncassate
        End With
        panelParametri.Controls.Add(chkEntrateIncassate)

        ' Two sort choices with ID 0 and ID 1. FunzioniToolbar treats 0 as ordering by amount and
        ' 1 as ordering by description text, so these IDs must stay in step with its Select Case
        ' branches.
        Dim ProvenienzeOrdinamento As New Generic.List(Of Configurazioni.GenericListClass)
        Dim NewProvenienzeOrdinamento As New Configurazioni.GenericListClass
        NewProvenienzeOrdinamento.ID = 0
        NewProvenienzeOrdinamento.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(856)
        ProvenienzeOrdinamento.Add(NewProvenienzeOrdinamento)

        NewProvenienzeOrdinamento = New Configurazioni.GenericListClass
        NewProvenienzeOrdinamento.ID = 1
        NewProvenienzeOrdinamento.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(857)
        ProvenienzeOrdinamento.Add(NewProvenienzeOrdinamento)

        With cmbEntrateOrdinamento
            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            .DataSource = ProvenienzeOrdinamento
            ' Preselects the saved choice. FunzioniToolbar writes SelectedValue back into
            ' EntrateOrdinamento before it builds sort keys.
            .SelectedValue = ConfigurazioniSoftware.CurrentOptions.EntrateOrdinamento
        End With

        With lblColoreSpeseSaldo
            .IndiceDescrizione = 858
            .PosizioneRiga = cmbEntrateOrdinamento.PosizioneRiga + 1
            .PosizioneColonna = lblColoreEntrateSaldo.PosizioneColonna
        End With
        panelParametri.Controls.Add(lblColoreSpeseSaldo)

        With txtColoreSpeseSaldo
            .PosizioneRiga = lblColoreSpeseSaldo.PosizioneRiga
            .PosizioneColonna = lblColoreSpeseSaldo.PosizioneColonna + 1
            .AutoSize = False
            .Text = 9999.999.ToString(ConfigurazioniSoftware.GetFormatoNumeri)
            .Width = txtColoreEntrateSaldo.Width
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
            .BackgroundStyle.TextColor = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreTesto, Integer))
            .BackgroundStyle.BackColor = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreSfondo, Integer))
        End With
        panelParametri.Controls.Add(txtColoreSpeseSaldo)

        With btnColoreSfondoSpeseSaldo
            .Text = "AAA"
            .PosizioneRiga = lblColoreSpeseSaldo.PosizioneRiga
            .PosizioneColonna = txtColoreSpeseSaldo.PosizioneColonna + 1
        End With
        panelParametri.Controls.Add(btnColoreSfondoSpeseSaldo)

        With btnColoreTestoSpeseSaldo
            .Text = "AAA"
            .PosizioneRiga = lblColoreSpeseSaldo.PosizioneRiga
            .PosizioneColonna = btnColoreSfondoSpeseSaldo.PosizioneColonna + 1
        End With
        panelParametri.Controls.Add(btnColoreTestoSpeseSaldo)

        With lblSpeseOrdinamento
            .IndiceDescrizione = 859
            .PosizioneRiga = txtColoreSpeseSaldo.PosizioneRiga + 1
            .PosizioneColonna = 1
        End With
        panelParametri.Controls.Add(lblSpeseOrdinamento)

        With cmbSpeseOrdinamento
            .PosizioneRiga = lblSpeseOrdinamento.PosizioneRiga
            .DropDownStyle = ComboBoxStyle.DropDownList
        End With
        panelParametri.Controls.Add(cmbSpeseOrdinamento)

        With lblSpesePagate
            .PosizioneRiga = lblSpeseOrdinamento.PosizioneRiga
            .IndiceDescrizione = 889
        End With
        panelParametri.Controls.Add(lblSpesePagate)

        With chkSpesePagate
            .PosizioneRiga = lblSpesePagate.PosizioneRiga
            .Checked = ConfigurazioniSoftware.CurrentOptions.StampaSoloSpesePagate
        End With
        panelParametri.Controls.Add(chkSpesePagate)

        ' The same two choices are built as a separate list for the Spese combo. Two combos bound
        ' to one list would share a binding position, so one selection would move the other.
        Dim ProvenienzeOrdinamentoSpese As New Generic.List(Of Configurazioni.GenericListClass)
        Dim NewProvenienzeOrdinamentoSpese As New Configurazioni.GenericListClass
        NewProvenienzeOrdinamentoSpese.ID = 0
        NewProvenienzeOrdinamentoSpese.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(856)
        ProvenienzeOrdinamentoSpese.Add(NewProvenienzeOrdinamentoSpese)

        NewProvenienzeOrdinamentoSpese = New Configurazioni.GenericListClass
        NewProvenienzeOrdinamentoSpese.ID = 1
        NewProvenienzeOrdinamentoSpese.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(857)
        ProvenienzeOrdinamentoSpese.Add(NewProvenienzeOrdinamentoSpese)

        With cmbSpeseOrdinamento
            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            .DataSource = ProvenienzeOrdinamentoSpese
            .SelectedValue = ConfigurazioniSoftware.CurrentOptions.SpeseOrdinamento
        End With


        ' Must run last, because it reads positions and sizes of the controls created above.
        ConfiguraOggetti()

    End Sub

    Private Sub Parametri_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' Enter is turned into Tab, so pressing Enter moves focus to the next control.
        If e.KeyChar = ControlChars.Cr Then
            System.Windows.Forms.SendKeys.Send(ControlChars.Tab)
        End If
    End Sub

    Private Sub Parametri_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' The help key opens the same topic as the toolbar Help button, chosen by the user's
        ' language setting.
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                ConfigurazioniSoftware.Help_Avvia("Stampe")
            Else
                ConfigurazioniSoftware.Help_Avvia("Reports")
            End If
        End If
    End Sub

    Private Sub Parametri_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dispose()
    End Sub

    Private Sub Parametri_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
    End Sub

#End Region

#Region "Procedure"
    ''' <summary>
    ''' Applies the standard configuration, then places and sizes controls relative to one another.
    ''' Each line relies on Left and Width values set by earlier lines. The form size is taken from
    ''' the widest panel and the bottom of panelParametri, and the form is centred last.
    ''' </summary>
    Private Sub ConfiguraOggetti()


        'CHIAMATA PROCEDURA STANDARD
        '-------------------------------------------------------------------------------
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' Localised captions replace the "AAA" placeholders set in Load, before any width below is
        ' measured from these buttons.
        btnColoreSfondoEntrateSaldo.Text = ConfigurazioniSoftware.DescrizioniInLingua(853)
        btnColoreTestoEntrateSaldo.Text = ConfigurazioniSoftware.DescrizioniInLingua(854)

        btnColoreSfondoSpeseSaldo.Text = ConfigurazioniSoftware.DescrizioniInLingua(853)
        btnColoreTestoSpeseSaldo.Text = ConfigurazioniSoftware.DescrizioniInLingua(854)

        cmbEntrateOrdinamento.Left = txtColoreEntrateSaldo.Left
        ' Width runs from the combo's left edge to the right edge of the background-colour button.
        ' For example, Left 100 and a button at 250 with width 80 give a width of 230.
        cmbEntrateOrdinamento.Width = (btnColoreSfondoEntrateSaldo.Left + btnColoreSfondoEntrateSaldo.Width) - cmbEntrateOrdinamento.Left
        cmbSpeseOrdinamento.Left = cmbEntrateOrdinamento.Left
        cmbSpeseOrdinamento.Width = cmbEntrateOrdinamento.Width

        lblEntrateIncassate.Left = btnColoreTestoEntrateSaldo.Left
        ' The check box is placed 10 scaled units past the right edge of its label, which is
        ' aligned under the text-colour button.
        chkEntrateIncassate.Left = lblEntrateIncassate.Left + lblEntrateIncassate.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        lblSpesePagate.Left = btnColoreTestoSpeseSaldo.Left
        chkSpesePagate.Left = lblSpesePagate.Left + lblSpesePagate.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        ' The panel can only grow. It becomes at least as wide as the check box's right edge plus
        ' a right margin equal to the label's left offset.
        panelParametri.Width = Math.Max(panelParametri.Width, chkEntrateIncassate.Left + chkEntrateIncassate.Width + lblEntrateOrdinamento.Left)
        panelParametri.Width = Math.Max(panelParametri.Width, chkSpesePagate.Left + chkSpesePagate.Width + lblSpeseOrdinamento.Left)

        panelArchivio.Left = 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        ' panelTipo sits 10 scaled units to the right of the archive panel, and the period panels
        ' are placed to the right of panelTipo further down.
        panelTipo.Left = panelArchivio.Left + panelArchivio.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        panelParametri.Left = panelArchivio.Left
        panelStampaCategorie.Left = panelArchivio.Left
        ' The charts panel follows the categories panel on the same row, 10 scaled units to its
        ' right.
        panelStampaGrafici.Left = panelStampaCategorie.Left + panelStampaCategorie.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        panelAnnuale_lblConfronta.Left = panelAnnuale_chkConfronta.Left + panelAnnuale_chkConfronta.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        panelAnnuale.Left = panelTipo.Left + panelTipo.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        panelAnnuale_lblSingoliMesi.Left = panelAnnuale_lblSingoliMesi.Left - (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        Dim pos As Integer = panelAnnuale_lblSingoliMesi.Left + panelAnnuale_lblSingoliMesi.Width
        ' The annual panel ends 5 scaled units past the single-months label, which was moved just
        ' above.
        panelAnnuale.Width = pos + (5 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        panelMensile_lblAnno.Left = panelMensile_cmbMese.Left + panelMensile_cmbMese.Width + (20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        panelMensile_cmbAnno.Left = panelMensile_lblAnno.Left + panelMensile_lblAnno.Width + (20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        panelMensile_lblAnno_Confronta.Left = panelMensile_lblAnno.Left
        panelMensile_cmbAnno_Confronta.Left = panelMensile_cmbAnno.Left

        panelMensile_lblConfronta.Left = panelMensile_chkConfronta.Left + panelMensile_chkConfronta.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        ' Both period panels start at the same Left, so switching the type swaps them in place.
        panelMensile.Left = panelAnnuale.Left

        pos = panelMensile_cmbAnno.Left + panelMensile_cmbAnno.Width
        ' The monthly panel is as wide as the further of the year combo and the comparison
        ' caption, plus 10 scaled units.
        pos = Math.Max(pos, panelMensile_lblConfronta.Left + panelMensile_lblConfronta.Width)

        panelMensile.Width = pos + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        pos = panelMensile.Left + panelMensile.Width
        pos = Math.Max(pos, panelParametri.Left + panelParametri.Width)
        ' The form's width covers the rightmost of the monthly, parameter and annual panels plus a
        ' 20 unit margin. The monthly panel counts even while it is hidden.
        pos = Math.Max(pos, panelAnnuale.Left + panelAnnuale.Width)

        Width = pos + (20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        ' Height reaches the bottom of panelParametri plus a scaled margin of 45.
        Height = panelParametri.Top + panelParametri.Height + (45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
        tlbStandard.ToolTip.Left = Width - tlbStandard.ToolTip.Width
        tlbStandard.ToolTip.Height = tlbStandard.Height

        'CENTRA IL FORM
        '-------------------------------------------------------------------------------
        Me.CenterToScreen()
    End Sub

    Private Sub btnAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Close()
    End Sub
    Private Sub chkStampaCategorie_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The combined option is offered only when categories are on and the annual type is
        ' selected. Whenever it ends up hidden it is also unchecked, which through
        ' chkStampaCategorieAndVoceSingola_CheckedChanged shows the charts panel again.
        lblStampaCategorieAndVoceSingola.Visible = chkStampaCategorie.Checked
        chkStampaCategorieAndVoceSingola.Visible = chkStampaCategorie.Checked

        If optTipoMensile.Checked Then
            lblStampaCategorieAndVoceSingola.Visible = False
            chkStampaCategorieAndVoceSingola.Visible = False
        End If

        If Not chkStampaCategorieAndVoceSingola.Visible Then
            chkStampaCategorieAndVoceSingola.Checked = False
        End If

    End Sub

    Private Sub chkStampaCategorieAndVoceSingola_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Combined output and charts exclude each other. Checking the combined option hides and
        ' clears charts, while unchecking it shows the charts panel again but leaves the box
        ' unchecked.
        panelStampaGrafici.Visible = Not chkStampaCategorieAndVoceSingola.Checked
        If chkStampaCategorieAndVoceSingola.Checked Then chkStampaGrafici.Checked = False
    End Sub
    Private Sub optTipoAnnuale_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optTipoAnnuale.CheckedChanged
        ' Runs on every change of this button's Checked state and does not test it.
        ' optTipoMensile_CheckedChanged applies the opposite layout.
        panelMensile.Visible = False
        panelAnnuale.Visible = True

        ' Shows the combined option again when categories are already checked. It stays unchecked
        ' because the monthly handler cleared it.
        If chkStampaCategorie.Checked Then
            lblStampaCategorieAndVoceSingola.Visible = True
            chkStampaCategorieAndVoceSingola.Visible = True
        End If

    End Sub

    Private Sub panelAnnuale_chkConfronta_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelAnnuale_chkConfronta.CheckedChanged
        If panelAnnuale_chkConfronta.Checked Then
            panelAnnuale_cmbAnno_Confronta.Enabled = True
        Else
            panelAnnuale_cmbAnno_Confronta.Enabled = False
        End If
    End Sub

    Private Sub optTipoMensile_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optTipoMensile.CheckedChanged
        panelAnnuale.Visible = False
        panelMensile.Visible = True


        ' Monthly reports do not offer combined category and detail output, so the option is
        ' hidden and cleared. Clearing it also re-enables the charts panel.
        lblStampaCategorieAndVoceSingola.Visible = False
        chkStampaCategorieAndVoceSingola.Visible = False
        chkStampaCategorieAndVoceSingola.Checked = False

    End Sub

    Private Sub panelMensile_chkConfronta_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelMensile_chkConfronta.CheckedChanged

        If panelMensile_chkConfronta.Checked Then
            panelMensile_cmbMese_Confronta.Enabled = True
            panelMensile_cmbAnno_Confronta.Enabled = True
        Else
            panelMensile_cmbMese_Confronta.Enabled = False
            panelMensile_cmbAnno_Confronta.Enabled = False
        End If

    End Sub

    Private Sub btnColore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The dialog opens on the colour currently shown for the clicked button's target and
        ' writes back only on OK, so Cancel leaves the preview unchanged. The colour reaches the
        ' saved options only when FunzioniToolbar runs.
        Dim colorDlg As New ColorDialog()

        With colorDlg
            If sender Is btnColoreSfondoEntrateSaldo Then
                .Color = txtColoreEntrateSaldo.BackgroundStyle.BackColor
            ElseIf sender Is btnColoreTestoEntrateSaldo Then
                .Color = txtColoreEntrateSaldo.BackgroundStyle.TextColor
            ElseIf sender Is btnColoreSfondoSpeseSaldo Then
                .Color = txtColoreSpeseSaldo.BackgroundStyle.BackColor
            ElseIf sender Is btnColoreTestoSpeseSaldo Then
                .Color = txtColoreSpeseSaldo.BackgroundStyle.TextColor
            End If

            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                If sender Is btnColoreSfondoEntrateSaldo Then
                    txtColoreEntrateSaldo.BackgroundStyle.BackColor = .Color
                ElseIf sender Is btnColoreTestoEntrateSaldo Then
                    txtColoreEntrateSaldo.BackgroundStyle.TextColor = .Color
                ElseIf sender Is btnColoreSfondoSpeseSaldo Then
                    txtColoreSpeseSaldo.BackgroundStyle.BackColor = .Color
                ElseIf sender Is btnColoreTestoSpeseSaldo Then
                    txtColoreSpeseSaldo.BackgroundStyle.TextColor = .Color
                End If
            End If
        End With

        ' The dialog is disposed once its colour has been copied.
        colorDlg.Dispose()

    End Sub

#End Region

#Region "TOOLBAR EVENTS"
    Private Sub tlbBtnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("HELP")
    End Sub

    Private Sub tlbBtnVideo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("VIDEO")
    End Sub

    Private Sub tlbBtnStampa_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("STAMPA")
    End Sub

    Private Sub tlbBtnExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("EXCEL")
    End Sub

#End Region

#Region "TOOLBAR FUNCTIONS"
    ''' <summary>
    ''' Runs a toolbar command. VIDEO, STAMPA and EXCEL share one pipeline: set the period fields,
    ''' check the data exist, switch to the chosen archive and save options. They then sum the
    ''' loaded records, merge them into dtStampa, assign sort keys, hand a sorted view to the
    ''' exporter or report, and finally restore the archive. HELP opens the language-dependent help
    ''' topic.
    ''' </summary>
    Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)
        Select Case CodiceFunzione
            Case "VIDEO", "STAMPA", "EXCEL"
                ' The period fields are set from the visible panel. In annual mode both month
                ' fields are 0, and a comparison value of 0 means no comparison.
                If optTipoAnnuale.Checked Then
                    ' The combo text is converted implicitly to Integer.
                    AnnoConsiderato = panelAnnuale_cmbAnno.Text
                    MeseConsiderato = 0
                    MeseConsiderato_Confronta = 0
                    If panelAnnuale_chkConfronta.Checked Then
                        AnnoConsiderato_Confronta = panelAnnuale_cmbAnno_Confronta.Text
                    Else
                        AnnoConsiderato_Confronta = 0
                    End If
                Else
                    AnnoConsiderato = panelMensile_cmbAnno.Text
                    MeseConsiderato = DirectCast(panelMensile_cmbMese.SelectedValue, Integer)
                    If panelMensile_chkConfronta.Checked Then
                        AnnoConsiderato_Confronta = panelMensile_cmbAnno_Confronta.Text
                        MeseConsiderato_Confronta = DirectCast(panelMensile_cmbMese_Confronta.SelectedValue, Integer)
                    Else
                        AnnoConsiderato_Confronta = 0
                        MeseConsiderato_Confronta = 0
                    End If
                End If

                ' The year folder is PercorsoFilesDB followed directly by the year number. Without
                ' it the run stops with a message before anything is saved or loaded.
                If Not FunzioniFiles.Directory.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & AnnoConsiderato) Then
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(128), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
                ' The comparison folder is checked only when a comparison year is set.
                If AnnoConsiderato_Confronta > 0 AndAlso Not FunzioniFiles.Directory.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & AnnoConsiderato_Confronta) Then
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(131), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If

                ' In monthly mode the run stops only when both month files are missing. The Spese
                ' file name uses the month passed through Stringa_Destra with a leading "0", while
                ' the Entrate name uses the plain number, e.g. month 3 gives "GestioneEntrate
                ' 3.xml".
                If MeseConsiderato > 0 AndAlso Not FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & AnnoConsiderato & "\" & "GestioneSpese " & FunzioniStringhe.Stringa_Destra("0" & (MeseConsiderato), 2) & ".xml") AndAlso Not FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & AnnoConsiderato & "\" & "GestioneEntrate " & MeseConsiderato & ".xml") Then
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(129), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
                If MeseConsiderato_Confronta > 0 AndAlso Not FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & AnnoConsiderato_Confronta & "\" & "GestioneSpese " & FunzioniStringhe.Stringa_Destra("0" & (MeseConsiderato_Confronta), 2) & ".xml") AndAlso Not FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & AnnoConsiderato_Confronta & "\" & "GestioneEntrate " & MeseConsiderato_Confronta & ".xml") Then
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(132), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If

                ' Wait cursor stays on until the output step returns, and is reset at the end of
                ' this branch.
                Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

                Dim LastArchiveID As Integer = ConfigurazioniSoftware.CurrentArchiveID
                ' The archive chosen in the combo becomes current for the loads and the output.
                ' LastArchiveID restores the previous value afterwards, so the choice here does
                ' not persist.
                ConfigurazioniSoftware.CurrentArchiveID = DirectCast(cmbArchivioCorrente.SelectedValue, Integer)

                With ConfigurazioniSoftware.CurrentOptions
                    ' Options are copied from the form and saved before loading. The sort cases
                    ' below read EntrateOrdinamento and SpeseOrdinamento back from CurrentOptions,
                    ' so these assignments decide the order.
                    .EntrateColoreTesto = txtColoreEntrateSaldo.BackgroundStyle.TextColor.ToArgb.ToString.Trim
                    .EntrateColoreSfondo = txtColoreEntrateSaldo.BackgroundStyle.BackColor.ToArgb.ToString.Trim
                    .EntrateOrdinamento = DirectCast(cmbEntrateOrdinamento.SelectedValue, Integer)
                    .StampaSoloEntrateIncassate = chkEntrateIncassate.Checked

                    .SpeseColoreTesto = txtColoreSpeseSaldo.BackgroundStyle.TextColor.ToArgb.ToString.Trim
                    .SpeseColoreSfondo = txtColoreSpeseSaldo.BackgroundStyle.BackColor.ToArgb.ToString.Trim
                    .SpeseOrdinamento = DirectCast(cmbSpeseOrdinamento.SelectedValue, Integer)
                    .StampaSoloSpesePagate = chkSpesePagate.Checked
                    .Save()
                End With

                Dim GestioneEntrate As New Configurazioni.Entrate
                Dim GestioneSpese As New Configurazioni.Spese

                ' Fresh tables each run, so totals from a previous run never carry over.
                dtEntrate = New DataTable
                dtSpese = New DataTable

                'creazione colonne per nuova tabella uscita stampa
                With dtEntrate.Columns
                    .Add("Anno", GetType(Int32))
                    .Add("Mese", GetType(Int32))
                    .Add("Categoria", GetType(String))
                    .Add("Descrizione", GetType(String))
                    .Add("Importo", GetType(Double))
                End With

                'creazione colonne per nuova tabella uscita stampa
                With dtSpese.Columns
                    .Add("Anno", GetType(Int32))
                    .Add("Mese", GetType(Int32))
                    .Add("Categoria", GetType(String))
                    .Add("Descrizione", GetType(String))
                    .Add("Importo", GetType(Double))
                End With

                ' Both loaders use the shared configuration, including the archive ID just
                ' switched.
                GestioneEntrate.ConfigurazioniSoftware = ConfigurazioniSoftware
                GestioneSpese.ConfigurazioniSoftware = ConfigurazioniSoftware

                If optTipoAnnuale.Checked Then
                    ' The check boxes are passed negated. In annual mode 1 and 12 surround the
                    ' year, while in monthly mode the single month is passed twice. Main and
                    ' comparison data go into the same tables and are told apart by their Anno and
                    ' Mese columns.
                    CalcolaEntrate(GestioneEntrate.Load(1, AnnoConsiderato, 12, AnnoConsiderato, Not chkEntrateIncassate.Checked, False))
                    CalcolaSpese(GestioneSpese.Load(1, AnnoConsiderato, 12, AnnoConsiderato, True, False, Not chkSpesePagate.Checked), False)
                    If panelAnnuale_chkConfronta.Checked Then
                        CalcolaEntrate(GestioneEntrate.Load(1, AnnoConsiderato_Confronta, 12, AnnoConsiderato_Confronta, Not chkEntrateIncassate.Checked, False))
                        CalcolaSpese(GestioneSpese.Load(1, AnnoConsiderato_Confronta, 12, AnnoConsiderato_Confronta, True, False, Not chkSpesePagate.Checked), True)
                    End If
                Else
                    CalcolaEntrate(GestioneEntrate.Load(MeseConsiderato, AnnoConsiderato, MeseConsiderato, AnnoConsiderato, Not chkEntrateIncassate.Checked, False))
                    CalcolaSpese(GestioneSpese.Load(MeseConsiderato, AnnoConsiderato, MeseConsiderato, AnnoConsiderato, True, False, Not chkSpesePagate.Checked), False)
                    If panelMensile_chkConfronta.Checked Then
                        CalcolaEntrate(GestioneEntrate.Load(MeseConsiderato_Confronta, AnnoConsiderato_Confronta, MeseConsiderato_Confronta, AnnoConsiderato_Confronta, Not chkEntrateIncassate.Checked, False))
                        CalcolaSpese(GestioneSpese.Load(MeseConsiderato_Confronta, AnnoConsiderato_Confronta, MeseConsiderato_Confronta, AnnoConsiderato_Confronta, True, False, Not chkSpesePagate.Checked), True)
                    End If
                End If

                ' Print table with one row per period, category and description. Consuntivo holds
                ' the main period and Consuntivo_Confronta the comparison period. Descrizione
                ' holds the category and Descrizione2 the item description.
                Dim dtStampa As New DataTable
                'creazione colonne per nuova tabella uscita stampa
                With dtStampa.Columns
                    .Add("IDTipo", GetType(String))
                    .Add("Tipo", GetType(String))
                    .Add("Periodo", GetType(String))
                    .Add("Periodo_Confronta", GetType(String))
                    .Add("Ordine", GetType(String))
                    .Add("Mese", GetType(String))
                    .Add("Descrizione", GetType(String))
                    .Add("Descrizione2", GetType(String))
                    .Add("Consuntivo", GetType(Double))
                    .Add("Consuntivo_Confronta", GetType(Double))
                End With
                ' Spese are merged first and Entrate after. AddRowToPrint stores Spese as negative
                ' amounts.
                For Each myRow As DataRow In dtSpese.Rows
                    AddRowToPrint(myRow, dtStampa, "S")
                Next
                For Each myRow As DataRow In dtEntrate.Rows
                    AddRowToPrint(myRow, dtStampa, "E")
                Next

                ' For single months, MeseConsiderato and its comparison are set to each month in
                ' turn. AddRowToPrint then builds periods such as "Y-03" instead of "Y-00", so
                ' monthly rows sit beside the yearly totals added above.
                If MeseConsiderato = 0 AndAlso panelAnnuale_chkSingoliMesi.Checked Then
                    For i As Integer = 1 To 12
                        MeseConsiderato = i
                        MeseConsiderato_Confronta = i

                        Dim dtvSpeseMese As New DataView(dtSpese, "Mese = " & i, String.Empty, DataViewRowState.CurrentRows)
                        For Each dvRiga As DataRowView In dtvSpeseMese
                            AddRowToPrint(dvRiga.Row, dtStampa, "S")
                        Next
                        Dim dtvEntrateMese As New DataView(dtEntrate, "Mese = " & i, String.Empty, DataViewRowState.CurrentRows)
                        For Each dvRiga As DataRowView In dtvEntrateMese
                            AddRowToPrint(dvRiga.Row, dtStampa, "E")
                        Next
                    Next
                    ' Reset to 0 so the sort step and the output still see an annual report.
                    MeseConsiderato = 0
                    MeseConsiderato_Confronta = 0
                End If

                ' The upper bound is evaluated once, so total rows appended inside the loop are
                ' not visited again. Each original row gets an Ordine key and, in combined mode,
                ' is also added into a total row for its period and category.
                For i As Integer = 0 To dtStampa.Rows.Count - 1
                    Dim drStampa As DataRow = dtStampa.Rows(i)
                    With drStampa
                        Dim newDr As DataRow
                        If chkStampaCategorieAndVoceSingola.Checked Then
                            ' A total row carries the marker "##@@##@@" in Descrizione2 and is
                            ' matched by Periodo and category. Quotes are doubled for the filter
                            ' syntax.
                            Dim sRowFilter As String = "Periodo = '" & .Item("Periodo").ToString & "'"
                            sRowFilter &= " AND Descrizione = '" & .Item("Descrizione").ToString.Replace("'", "''") & "'"
                            sRowFilter &= " AND Descrizione2 = '##@@##@@'"
                            Dim dv As New DataView(dtStampa, sRowFilter, String.Empty, DataViewRowState.CurrentRows)
                            If dv.Count > 0 Then
                                newDr = dv(0).Row
                            Else
                                newDr = dtStampa.Rows.Add()
                                newDr.Item("Descrizione") = .Item("Descrizione").ToString
                                newDr.Item("Descrizione2") = "##@@##@@"
                                newDr.Item("Tipo") = .Item("Tipo")
                                newDr.Item("IDTipo") = .Item("IDTipo")
                                newDr.Item("Consuntivo") = 0
                                newDr.Item("Consuntivo_Confronta") = 0
                                newDr.Item("Periodo") = .Item("Periodo").ToString
                                newDr.Item("Periodo_Confronta") = .Item("Periodo_Confronta").ToString
                                newDr.Item("Mese") = .Item("Mese").ToString
                            End If
                            ' Both amount columns are accumulated into the total. For example,
                            ' detail rows of -30 and -20 in one category give a total Consuntivo
                            ' of -50.
                            newDr.Item("Consuntivo") = DirectCast(newDr.Item("Consuntivo"), Double) + DirectCast(.Item("Consuntivo"), Double)
                            newDr.Item("Consuntivo_Confronta") = DirectCast(newDr.Item("Consuntivo_Confronta"), Double) + DirectCast(.Item("Consuntivo_Confronta"), Double)
                            If .Item("IDTipo").ToString = "S" Then
                                Select Case ConfigurazioniSoftware.CurrentOptions.SpeseOrdinamento
                                    Case 0 ' ORDINAMENTO CRESCENTE PER IMPORTO
                                        ' Spese amounts are negative, so adding them to the large
                                        ' base gives bigger expenses smaller keys: -200 gives
                                        ' 999999999999799 and -50 gives 999999999999949, so the
                                        ' larger expense sorts first. Zero padding to 20
                                        ' characters lines the keys up, and the total row's
                                        ' leading space sorts before its details' "Z".
                                        newDr.Item("Ordine") = " " & ((999999999999999.0 + CDbl(newDr.Item("Consuntivo"))).ToString(ConfigurazioniSoftware.GetFormatoNumeri)).PadLeft(20, "0"c)
                                        drStampa.Item("Ordine") = "Z" & ((999999999999999.0 + CDbl(.Item("Consuntivo"))).ToString(ConfigurazioniSoftware.GetFormatoNumeri)).PadLeft(20, "0"c)
                                    Case 1 ' ORDINAMENTO ALFABETICO
                                        ' Alphabetical order uses the description text after "Z".
                                        ' The total row keeps whatever Ordine it already had.
                                        drStampa.Item("Ordine") = "Z" & .Item("Descrizione2").ToString
                                End Select
                            Else
                                Select Case ConfigurazioniSoftware.CurrentOptions.EntrateOrdinamento
                                    Case 0 ' ORDINAMENTO CRESCENTE PER IMPORTO
                                        ' Entrate amounts are positive, so they are subtracted
                                        ' from the base. An amount of 200 gives 999999999999799
                                        ' and 50 gives 999999999999949, so larger income also
                                        ' sorts first.
                                        newDr.Item("Ordine") = " " & ((999999999999999.0 - CDbl(newDr.Item("Consuntivo"))).ToString(ConfigurazioniSoftware.GetFormatoNumeri)).PadLeft(20, "0"c)
                                        drStampa.Item("Ordine") = "Z" & ((999999999999999.0 - CDbl(.Item("Consuntivo"))).ToString(ConfigurazioniSoftware.GetFormatoNumeri)).PadLeft(20, "0"c)
                                    Case 1 ' ORDINAMENTO ALFABETICO
                                        drStampa.Item("Ordine") = "Z" & .Item("Descrizione2").ToString
                                End Select
                            End If
                        Else
                            ' Without combined output each row only gets its own "Z" key, built
                            ' the same way as for detail rows above.
                            If .Item("IDTipo").ToString = "S" Then
                                Select Case ConfigurazioniSoftware.CurrentOptions.SpeseOrdinamento
                                    Case 0 ' ORDINAMENTO CRESCENTE PER IMPORTO
                                        .Item("Ordine") = "Z" & ((999999999999999.0 + CDbl(.Item("Consuntivo"))).ToString(ConfigurazioniSoftware.GetFormatoNumeri)).PadLeft(20, "0"c)
                                    Case 1 ' ORDINAMENTO ALFABETICO
                                        .Item("Ordine") = "Z" & .Item("Descrizione2").ToString
                                End Select
                            Else
                                Select Case ConfigurazioniSoftware.CurrentOptions.EntrateOrdinamento
                                    Case 0 ' ORDINAMENTO CRESCENTE PER IMPORTO
                                        .Item("Ordine") = "Z" & ((999999999999999.0 - CDbl(.Item("Consuntivo"))).ToString(ConfigurazioniSoftware.GetFormatoNumeri)).PadLeft(20, "0"c)
                                    Case 1 ' ORDINAMENTO ALFABETICO
                                        .Item("Ordine") = "Z" & .Item("Descrizione2").ToString
                                End Select
                            End If
                        End If

                    End With
                Next


                ' Category rows get one shared key per type, lower-cased category and month text.
                ' These are rows with an empty Descrizione2 in category-only mode, plus the marker
                ' total rows. The key value is built from the amount and the zero-padded category,
                ' or from the category alone. The first row seen for a key fixes its value.
                If chkStampaCategorie.Checked = True Then
                    Dim valori As New Dictionary(Of String, String)
                    Dim dv As New DataView(dtStampa, "Descrizione2 = '' OR Descrizione2 = '##@@##@@'", String.Empty, DataViewRowState.CurrentRows)
                    For Each dRow As DataRowView In dv
                        ' Lower-casing makes categories that differ only in case share one key, so
                        ' their rows receive the same Ordine.
                        Dim Key As String = dRow.Item("IDTipo").ToString & " - " & dRow.Item("Descrizione").ToString.ToLower & " - " & dRow.Item("Mese").ToString
                        If Not valori.ContainsKey(Key) Then
                            If dRow.Item("IDTipo").ToString = "E" Then
                                Select Case ConfigurazioniSoftware.CurrentOptions.EntrateOrdinamento
                                    Case 0
                                        valori.Add(Key, (999999999999999.0 - DirectCast(dRow.Item("Consuntivo"), Double)).ToString(ConfigurazioniSoftware.GetFormatoNumeri).PadLeft(20, "0"c) & dRow.Item("Descrizione").ToString.PadRight(50, "0"c))
                                    Case 1
                                        valori.Add(Key, dRow.Item("Descrizione").ToString.PadRight(50, "0"c))
                                End Select
                            Else
                                Select Case ConfigurazioniSoftware.CurrentOptions.SpeseOrdinamento
                                    Case 0
                                        valori.Add(Key, (999999999999999.0 + DirectCast(dRow.Item("Consuntivo"), Double)).ToString(ConfigurazioniSoftware.GetFormatoNumeri).PadLeft(20, "0"c) & dRow.Item("Descrizione").ToString.PadRight(50, "0"c))
                                    Case 1
                                        valori.Add(Key, dRow.Item("Descrizione").ToString.PadRight(50, "0"c))
                                End Select
                            End If
                        End If
                        ' Overwrites any "Z" key set above, so category and total rows sort by
                        ' this value.
                        dRow.Item("Ordine") = valori.Item(Key)
                    Next
                    If chkStampaCategorieAndVoceSingola.Checked Then
                        Dim dvDettagli As New DataView(dtStampa, "Descrizione2 <> '##@@##@@'", String.Empty, DataViewRowState.CurrentRows)
                        For Each dRow As DataRowView In dvDettagli
                            Dim Key As String = dRow.Item("IDTipo").ToString & " - " & dRow.Item("Descrizione").ToString.ToLower & " - " & dRow.Item("Mese").ToString
                            If valori.ContainsKey(Key) Then
                                ' Detail rows get their total's key as a prefix. Total "K" and
                                ' detail "KZ..." compare equal up to K, so the shorter total sorts
                                ' just above its details.
                                dRow.Item("Ordine") = valori.Item(Key) & dRow.Item("Ordine").ToString
                            Else
                                dRow.Item("Ordine") = dRow.Item("Ordine").ToString
                            End If
                        Next
                    End If
                End If

                ' Rows are grouped by Periodo, then IDTipo ("E" before "S"), then Ordine. With
                ' single months, "Y-00" sorts before "Y-01" through "Y-12".
                Dim sOrderBy As String = "Periodo, IDTipo, Ordine"

                Dim dvDettaglio As New DataView(dtStampa, String.Empty, sOrderBy, DataViewRowState.CurrentRows)
                If CodiceFunzione = "EXCEL" Then
                    ' A new exporter is created each run and receives the same sorted view as the
                    ' report.
                    EsportaSpese = New clsExcel
                    AddHandler EsportaSpese.ElaborazioneTerminata, AddressOf frmElaborazioneTerminata
                    With EsportaSpese
                        .ConfigurazioniSoftware = ConfigurazioniSoftware
                        .MeseConsiderato = MeseConsiderato
                        .MeseConsiderato_Confronta = MeseConsiderato_Confronta
                        .AnnoConsiderato = AnnoConsiderato.ToString
                        .AnnoConsiderato_Confronta = AnnoConsiderato_Confronta
                        .StampaGrafici = chkStampaGrafici.Checked
                        .StampaCategorieeDettagli = chkStampaCategorieAndVoceSingola.Checked
                        .dvDetail = dvDettaglio
                        .GeneraFile()
                    End With

                Else
                    ' The report is shown modally and disposed as soon as it closes, before the
                    ' archive ID is restored.
                    Dim myReporter As New Reports.ReportConfig_New
                    With myReporter
                        .ConfigurazioniSoftware = ConfigurazioniSoftware
                        .ReportName = "SPESE GRAFICO"
                        .MeseConsiderato = MeseConsiderato
                        .MeseConfronta = MeseConsiderato_Confronta
                        .AnnoConsiderato = AnnoConsiderato
                        .AnnoConfronta = AnnoConsiderato_Confronta
                        .dvDetails = dvDettaglio
                        ' VIDEO shows the report on screen; STAMPA, the only other code reaching
                        ' this branch, sends it to the printer.
                        If CodiceFunzione = "VIDEO" Then
                            .TipoDiStampa = Reports.ReportConfig_New.valTipoDiStampa.Video
                        Else
                            .TipoDiStampa = Reports.ReportConfig_New.valTipoDiStampa.Printer
                        End If
                        .ShowDialog()
                        .Dispose()
                    End With
                    myReporter = Nothing
                End If

                ' Restores the archive that was current before the run.
                ConfigurazioniSoftware.CurrentArchiveID = LastArchiveID
                Me.Cursor = System.Windows.Forms.Cursors.Default

            Case "HELP"
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Stampe")
                Else
                    ConfigurazioniSoftware.Help_Avvia("Reports")
                End If

        End Select

    End Sub


    ''' <summary>
    ''' Sums each record's Consuntivo into the dtSpese row for its year, month, category and
    ''' description, creating that row at 0 first. With categories on, the category (or the
    ''' localised text for an empty one) is used, and the description only in combined mode. With
    ''' categories off, only the description is used.
    ''' </summary>
    Private Sub CalcolaSpese(ByVal ArchivioSpese As Generic.List(Of Configurazioni.SpesaClass), ByVal Confronto As Boolean)
        Dim myCategoria As String = String.Empty
        Dim myDescrizione As String = String.Empty
        For Each mySpesa As Configurazioni.SpesaClass In ArchivioSpese
            If chkStampaCategorie.Checked Then
                If mySpesa.Categoria.Length = 0 Then
                    myCategoria = ConfigurazioniSoftware.DescrizioniInLingua(837)
                Else
                    myCategoria = mySpesa.Categoria
                End If
            End If
            If Not chkStampaCategorie.Checked OrElse chkStampaCategorieAndVoceSingola.Checked Then
                myDescrizione = mySpesa.Descrizione
            End If
            ' The view stays live, so the row added below appears in it once its values match the
            ' filter, and dv.Item(0) then refers to that new row.
            Dim dv As New DataView(dtSpese, String.Empty, String.Empty, DataViewRowState.CurrentRows)
            Dim RowFilter As String = "Anno = " & mySpesa.Data.Year & " AND Mese = " & mySpesa.Data.Month & " AND "
            ' Quotes in the names are doubled so they survive the filter syntax.
            dv.RowFilter = RowFilter & "Categoria = '" & myCategoria.Replace("'", "''") & "' AND Descrizione = '" & myDescrizione.Replace("'", "''") & "'"
            If dv.Count = 0 Then
                Dim NewRow As DataRow = dtSpese.Rows.Add()
                NewRow.Item("Anno") = mySpesa.Data.Year
                NewRow.Item("Mese") = mySpesa.Data.Month
                NewRow.Item("Categoria") = myCategoria
                NewRow.Item("Descrizione") = myDescrizione
                NewRow.Item("Importo") = 0
            End If
            ' Amounts add up per key. For example, two records of 12.5 and 7.5 with the same key
            ' give an Importo of 20.
            dv.Item(0).Item("Importo") = DirectCast(dv.Item(0).Item("Importo"), Double) + mySpesa.Consuntivo
        Next
    End Sub

    ''' <summary>
    ''' Same summing as CalcolaSpese, into dtEntrate, keyed by year, month, category and
    ''' description.
    ''' </summary>
    Private Sub CalcolaEntrate(ByVal ArchivioEntrate As Generic.List(Of Configurazioni.EntrataClass))
        Dim myCategoria As String = String.Empty
        Dim myDescrizione As String = String.Empty

        For Each myEntrata As Configurazioni.EntrataClass In ArchivioEntrate


            If chkStampaCategorie.Checked Then
                If myEntrata.Categoria.Length = 0 Then
                    myCategoria = ConfigurazioniSoftware.DescrizioniInLingua(837)
                Else
                    myCategoria = myEntrata.Categoria
                End If
            End If
            If Not chkStampaCategorie.Checked OrElse chkStampaCategorieAndVoceSingola.Checked Then
                myDescrizione = myEntrata.Descrizione
            End If
            ' Live view: the new row below becomes dv.Item(0) once its values match the filter.
            Dim dv As New DataView(dtEntrate, String.Empty, String.Empty, DataViewRowState.CurrentRows)

            Dim RowFilter As String = "Anno = " & myEntrata.Data.Year & " AND Mese = " & myEntrata.Data.Month & " AND "
            dv.RowFilter = RowFilter & "Categoria = '" & myCategoria.Replace("'", "''") & "' AND Descrizione = '" & myDescrizione.Replace("'", "''") & "'"
            If dv.Count = 0 Then
                Dim NewRow As DataRow = dtEntrate.Rows.Add()
                NewRow.Item("Anno") = myEntrata.Data.Year
                NewRow.Item("Mese") = myEntrata.Data.Month
                NewRow.Item("Categoria") = myCategoria
                NewRow.Item("Descrizione") = myDescrizione
                NewRow.Item("Importo") = 0
            End If
            dv.Item(0).Item("Importo") = DirectCast(dv.Item(0).Item("Importo"), Double) + myEntrata.Consuntivo
        Next
    End Sub

    ''' <summary>
    ''' Merges one summed row into dtStampa. Spese are negated, and zero amounts are skipped. It
    ''' finds an existing print row for the same period (main or comparison), category and
    ''' description, and otherwise adds one. Labels are filled only on new rows. It depends on
    ''' AnnoConsiderato, MeseConsiderato and their comparison fields being set for the current pass.
    ''' </summary>
    Private Sub AddRowToPrint(ByRef RowToTest As DataRow, ByVal dtStampa As DataTable, ByRef RowType As String)
        Dim NewRow As DataRow

        With RowToTest
            ' Rows summing to exactly 0 produce no print row.
            If DirectCast(.Item("Importo"), Double) <> 0 Then
                Dim Totalizza As Boolean = True
                Dim Periodo As String = .Item("Anno").ToString & "-"
                ' Annual passes use month "00", e.g. "Y-00". Monthly and single-month passes use
                ' the row's two-digit month, e.g. "Y-03".
                If MeseConsiderato = 0 Then
                    Periodo &= "00"
                Else
                    Periodo &= .Item("Mese").ToString.PadLeft(2, "0"c)
                End If
                Dim Categoria As String = .Item("Categoria").ToString
                Dim Descrizione As String = .Item("Descrizione").ToString
                Dim ColumnConsuntivo As String = "Consuntivo"
                Dim ColumnConsuntivoConfronta As String = "Consuntivo_Confronta"

                ' A row from the comparison period writes into Consuntivo_Confronta instead. In
                ' annual mode with comparison year B, a row of year B gives "B-00", which matches
                ' and swaps the columns.
                If Periodo = AnnoConsiderato_Confronta.ToString & "-" & MeseConsiderato_Confronta.ToString.PadLeft(2, "0"c) Then
                    ColumnConsuntivo = "Consuntivo_Confronta"
                    ColumnConsuntivoConfronta = "Consuntivo"
                End If

                '---------------------------------------------------------------------------------------
                Dim myRowFilter As String = "(Periodo_Confronta = '" & Periodo & "' OR Periodo = '" & Periodo & "')"
                If Categoria <> "##@@##@@" Then
                    myRowFilter &= " AND Descrizione = '" & Categoria.Replace("'", "''") & "'"
                    If Descrizione <> "##@@##@@" Then
                        myRowFilter &= " AND Descrizione2 = '" & Descrizione.Replace("'", "''") & "'"
                    End If
                Else
                    If Descrizione <> "##@@##@@" Then
                        myRowFilter &= " AND Descrizione2 = '" & Descrizione.Replace("'", "''") & "'"
                    End If
                End If

                Dim dv As New DataView(dtStampa, myRowFilter, String.Empty, DataViewRowState.CurrentRows)
                If dv.Count > 0 Then
                    NewRow = dv(0).Row
                    Totalizza = False
                    If RowType = "S" Then
                        ' An existing row keeps its labels and only accumulates. Spese subtract,
                        ' so their totals stay negative.
                        NewRow(ColumnConsuntivo) = DirectCast(NewRow(ColumnConsuntivo), Double) - DirectCast(.Item("Importo"), Double)
                    Else
                        NewRow(ColumnConsuntivo) = DirectCast(NewRow(ColumnConsuntivo), Double) + DirectCast(.Item("Importo"), Double)
                    End If
                Else
                    NewRow = dtStampa.Rows.Add()
                    If RowType = "S" Then
                        NewRow(ColumnConsuntivo) = -DirectCast(.Item("Importo"), Double)
                    Else
                        NewRow(ColumnConsuntivo) = DirectCast(.Item("Importo"), Double)
                    End If
                    ' The other period's column starts at 0, so sums and the sort keys never meet
                    ' an empty value.
                    NewRow(ColumnConsuntivoConfronta) = 0
                End If
                If Totalizza Then
                    With NewRow
                        .Item("IDTipo") = RowType
                        If RowType = "S" Then
                            .Item("Tipo") = ConfigurazioniSoftware.DescrizioniInLingua(722)
                        Else
                            .Item("Tipo") = ConfigurazioniSoftware.DescrizioniInLingua(723)
                        End If
                        ' Periodo always gets the main period, even when the row came from
                        ' comparison data, so comparison-only amounts group and sort with the main
                        ' period.
                        NewRow.Item("Periodo") = AnnoConsiderato.ToString & "-" & MeseConsiderato.ToString.PadLeft(2, "0"c)
                        NewRow.Item("Periodo_Confronta") = AnnoConsiderato_Confronta.ToString & "-" & MeseConsiderato_Confronta.ToString.PadLeft(2, "0"c)
                        If MeseConsiderato > 0 Then
                            ' Monthly passes show the month name. Annual passes show a fixed
                            ' localised description.
                            .Item("Mese") = ConfigurazioniSoftware.FindMonthName(MeseConsiderato)
                        Else
                            .Item("Mese") = ConfigurazioniSoftware.DescrizioniInLingua(726)
                        End If
                        ' When Categoria is the marker, only Descrizione2 is set. Otherwise
                        ' Descrizione gets the category and Descrizione2 the description, unless
                        ' the description is the marker.
                        If Categoria <> "##@@##@@" Then
                            .Item("Descrizione") = Categoria
                            If Descrizione <> "##@@##@@" Then
                                .Item("Descrizione2") = Descrizione
                            End If
                        Else
                            .Item("Descrizione2") = Descrizione
                        End If
                    End With
                End If
            End If
        End With
    End Sub

    Private Sub frmElaborazioneTerminata()

    End Sub

#End Region

End Class
