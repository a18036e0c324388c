Imports System.Configuration
Imports System.IO

''' <summary>
''' The program's configuration: settings, options, language texts, constants and the standard
''' set-up of forms.
''' </summary>
Public Class ConfigurazioniSoftware

    Public ReadOnly Constants As New Costanti
    Public ReadOnly PercorsoFilesDB As String
    Public ReadOnly CurrentOptions As Opzioni
    Public ReadOnly GlobalMesi As List(Of GenericListClass)
    Public ReadOnly GlobalMesi2 As List(Of GenericListClass)
    Public Property CurrentArchiveID As Integer

    Private ReadOnly FileHelp As String
    Private ReadOnly Descrizioni As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Reads the settings, the saved options and the texts of the user's language; the current
    ''' archive is the first one.
    ''' </summary>
    Public Sub New()
        Dim CartellaProgramma As String = AppDomain.CurrentDomain.BaseDirectory
        Dim Cartella As String = If(ConfigurationManager.AppSettings("PercorsoFilesDB"), "Dati\").Replace("\"c, Path.DirectorySeparatorChar)
        PercorsoFilesDB = Path.Combine(CartellaProgramma, Cartella)
        FileHelp = Path.Combine(CartellaProgramma, If(ConfigurationManager.AppSettings("FileHelp"), "SpeseStampe.chm"))
        CurrentOptions = Opzioni.Load(PercorsoFilesDB & "Opzioni.xml")

        For Each Riga As String In File.ReadAllLines(Path.Combine(CartellaProgramma, CurrentOptions.LinguaUtente & ".txt"))
            Dim Separatore As Integer = Riga.IndexOf("="c)
            If Separatore > 0 Then Descrizioni(Integer.Parse(Riga.Substring(0, Separatore))) = Riga.Substring(Separatore + 1)
        Next

        GlobalMesi = ElencoMesi()
        GlobalMesi2 = ElencoMesi()
        CurrentArchiveID = New Archivi With {.ConfigurazioniSoftware = Me}.Load(True, False)(0).ID
    End Sub

    Public Function DescrizioniInLingua(ByVal Indice As Integer) As String
        Dim Testo As String = String.Empty
        Descrizioni.TryGetValue(Indice, Testo)
        Return Testo
    End Function

    Public Function GetFormatoNumeri() As String
        Return "#,##0.00"
    End Function

    ''' <summary>
    ''' The years that have a folder in the data folder, ascending.
    ''' </summary>
    Public Function GetAnniDefiniti() As List(Of Integer)
        Dim Anni As New List(Of Integer)
        Dim Anno As Integer
        For Each Cartella As String In Directory.GetDirectories(PercorsoFilesDB)
            If Integer.TryParse(Path.GetFileName(Cartella), Anno) Then Anni.Add(Anno)
        Next
        Anni.Sort()
        Return Anni
    End Function

    Public Function FindMonthName(ByVal Mese As Integer) As String
        Return GlobalMesi.Find(Function(m) m.ID = Mese).Descrizione
    End Function

    ''' <summary>
    ''' The twelve months, named in the user's language; ID is the month number.
    ''' </summary>
    Private Function ElencoMesi() As List(Of GenericListClass)
        Dim Cultura As New Globalization.CultureInfo(If(CurrentOptions.LinguaUtente = "ITALIANO", "it-IT", "en-GB"))
        Dim Mesi As New List(Of GenericListClass)
        For Mese As Integer = 1 To 12
            Dim Nome As String = Cultura.DateTimeFormat.GetMonthName(Mese)
            Mesi.Add(New GenericListClass With {.ID = Mese, .Descrizione = Char.ToUpper(Nome(0)) & Nome.Substring(1)})
        Next
        Return Mesi
    End Function

    ''' <summary>
    ''' A blank placeholder for the toolbar image named by Chiave (HELP, VIDEO, STAMPA, EXCEL, HOME).
    ''' </summary>
    Public Function ToolbarImageList(ByVal Chiave As String) As Image
        Return New Bitmap(32, 32)
    End Function

    Public Overridable Sub Help_Avvia(ByVal Argomento As String)
        Help.ShowHelp(Form.ActiveForm, FileHelp, HelpNavigator.Topic, Argomento)
    End Sub

    ''' <summary>
    ''' The form sees the keys before its controls do.
    ''' </summary>
    Public Sub DefinizioneObjStd(ByVal Oggetto As Object, ByVal Parametro As String)
        DirectCast(Oggetto, Form).KeyPreview = True
    End Sub

    ''' <summary>
    ''' Sets the texts of the controls in each panel of the form, lays them out in rows and
    ''' columns, sizes each panel to its content and stacks the panels by row under the toolbar.
    ''' </summary>
    Public Sub ConfigurazioneStandardOggetti(ByVal Contenitore As Control, ByVal Parametro As Object)
        Dim Spazio As Integer = CInt(10 * Constants.Screen.Width_FattoreMoltiplicativo)
        Dim AltezzaRiga As New SortedDictionary(Of Integer, Integer)
        Dim Inizio As Integer = 0
        For Each Oggetto As Control In Contenitore.Controls
            If TypeOf Oggetto Is MyBubbleBar Then Inizio = Oggetto.Height
            If TypeOf Oggetto Is MyPanel Then
                DisponiPannello(Oggetto, Spazio)
                Dim Riga As Integer = DirectCast(Oggetto, MyPanel).PosizioneRiga
                AltezzaRiga(Riga) = Math.Max(If(AltezzaRiga.ContainsKey(Riga), AltezzaRiga(Riga), 0), Oggetto.Height)
            End If
        Next

        Dim TopRiga As New Dictionary(Of Integer, Integer)
        Dim Posizione As Integer = Inizio + Spazio
        For Each Riga As KeyValuePair(Of Integer, Integer) In AltezzaRiga
            TopRiga(Riga.Key) = Posizione
            Posizione += Riga.Value + Spazio
        Next
        For Each Pannello As MyPanel In Contenitore.Controls.OfType(Of MyPanel)()
            Pannello.Top = TopRiga(Pannello.PosizioneRiga)
        Next
    End Sub

    ''' <summary>
    ''' Columns go left to right, each starting after everything already placed in the rows it
    ''' holds. A control of column 0 keeps its Left, but its width counts as following the control
    ''' added before it in the same row, so no later column runs into it.
    ''' </summary>
    Private Sub DisponiPannello(ByVal Pannello As Control, ByVal Spazio As Integer)
        Dim Oggetti As List(Of Control) = Pannello.Controls.Cast(Of Control).Where(Function(c) TypeOf c Is IPosizione).ToList()
        Dim AltezzaRiga As New SortedDictionary(Of Integer, Integer)
        Dim Accodati As New Dictionary(Of Control, Integer)
        Dim Precedente As New Dictionary(Of Integer, Control)
        For Each Oggetto As Control In Oggetti
            Dim Posizione As IPosizione = DirectCast(Oggetto, IPosizione)
            If Posizione.IndiceDescrizione > 0 Then Oggetto.Text = DescrizioniInLingua(Posizione.IndiceDescrizione)
            AltezzaRiga(Posizione.PosizioneRiga) = Math.Max(If(AltezzaRiga.ContainsKey(Posizione.PosizioneRiga), AltezzaRiga(Posizione.PosizioneRiga), 0), Oggetto.Height)
            If Posizione.PosizioneColonna = 0 AndAlso Precedente.ContainsKey(Posizione.PosizioneRiga) Then
                Dim Guida As Control = Precedente(Posizione.PosizioneRiga)
                Accodati(Guida) = If(Accodati.ContainsKey(Guida), Accodati(Guida), 0) + Spazio + Oggetto.Width
            Else
                Precedente(Posizione.PosizioneRiga) = Oggetto
            End If
        Next

        Dim TopRiga As New Dictionary(Of Integer, Integer)
        Dim FineRiga As New Dictionary(Of Integer, Integer)
        Dim Altezza As Integer = Spazio
        For Each Riga As KeyValuePair(Of Integer, Integer) In AltezzaRiga
            TopRiga(Riga.Key) = Altezza
            FineRiga(Riga.Key) = 0
            Altezza += Riga.Value + Spazio \ 2
        Next
        For Each Oggetto As Control In Oggetti
            Dim Riga As Integer = DirectCast(Oggetto, IPosizione).PosizioneRiga
            Oggetto.Top = TopRiga(Riga) + (AltezzaRiga(Riga) - Oggetto.Height) \ 2
        Next

        Dim Colonne As IEnumerable(Of Integer) = Oggetti.Select(Function(c) DirectCast(c, IPosizione).PosizioneColonna).Where(Function(n) n > 0).Distinct().OrderBy(Function(n) n)
        Dim Sinistra As Integer = Spazio
        For Each Colonna As Integer In Colonne
            Dim NellaColonna As List(Of Control) = Oggetti.Where(Function(c) DirectCast(c, IPosizione).PosizioneColonna = Colonna).ToList()
            For Each Oggetto As Control In NellaColonna
                Dim Fine As Integer = FineRiga(DirectCast(Oggetto, IPosizione).PosizioneRiga)
                If Fine > 0 Then Sinistra = Math.Max(Sinistra, Fine + Spazio)
            Next
            Dim Destra As Integer = Sinistra
            For Each Oggetto As Control In NellaColonna
                Dim Riga As Integer = DirectCast(Oggetto, IPosizione).PosizioneRiga
                Oggetto.Left = Sinistra
                FineRiga(Riga) = Math.Max(FineRiga(Riga), Oggetto.Right + If(Accodati.ContainsKey(Oggetto), Accodati(Oggetto), 0))
                Destra = Math.Max(Destra, Oggetto.Right)
            Next
            Sinistra = Destra + Spazio
        Next

        Pannello.Width = FineRiga.Values.DefaultIfEmpty(0).Max() + Spazio
        Pannello.Height = Altezza + Spazio \ 2
    End Sub

End Class

Public Class Costanti
    Public ReadOnly Application As New CostantiApplicazione
    Public ReadOnly Key As New CostantiTasti
    Public ReadOnly Screen As New CostantiSchermo
    Public ReadOnly Messages As New CostantiMessaggi
End Class

Public Class CostantiApplicazione
    Public ReadOnly Versione As String = GetType(CostantiApplicazione).Assembly.GetName().Version.ToString(2)
End Class

Public Class CostantiTasti
    Public ReadOnly Help As Keys = Keys.F1
End Class

''' <summary>
''' Screen resolution against the 96 DPI that sizes are written for.
''' </summary>
Public Class CostantiSchermo
    Public ReadOnly Width_FattoreMoltiplicativo As Double
    Public ReadOnly Height_FattoreMoltiplicativo As Double

    Public Sub New()
        Using Grafica As Graphics = Graphics.FromHwnd(IntPtr.Zero)
            Width_FattoreMoltiplicativo = Grafica.DpiX / 96
            Height_FattoreMoltiplicativo = Grafica.DpiY / 96
        End Using
    End Sub
End Class

Public Class CostantiMessaggi
    ''' <summary>
    ''' Language text of the warnings' title.
    ''' </summary>
    Public ReadOnly Attenzione As Integer = 4
End Class
