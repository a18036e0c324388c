Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The data folder beside the tests, the report window as the program opens it, and the modal
''' windows it opens, read and closed while they are shown.
''' </summary>
Friend Module Ambiente
    Friend ReadOnly CartellaDati As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dati")

    ''' <summary>
    ''' An empty data folder with two archives: 1 Famiglia and 2 Lavoro.
    ''' </summary>
    Friend Sub NuoviDati()
        If Directory.Exists(CartellaDati) Then Directory.Delete(CartellaDati, True)
        Directory.CreateDirectory(CartellaDati)
        File.WriteAllText(Path.Combine(CartellaDati, "Archivi.xml"), "<Archivi><Archivio><ID>1</ID><Descrizione>Famiglia</Descrizione></Archivio><Archivio><ID>2</ID><Descrizione>Lavoro</Descrizione></Archivio></Archivi>")
    End Sub

    ''' <summary>
    ''' Writes the expense ("Spesa") or income ("Entrata") file of a month. Each entry is
    ''' "Categoria;Descrizione;Consuntivo", optionally followed by ";false" (unpaid or uncollected)
    ''' and ";IDArchivio".
    ''' </summary>
    Friend Sub ScriviMese(ByVal Tipo As String, ByVal Anno As Integer, ByVal Mese As Integer, ByVal ParamArray Voci() As String)
        Dim Cartella As String = Path.Combine(CartellaDati, Anno.ToString)
        Directory.CreateDirectory(Cartella)
        Dim Radice As New XElement(If(Tipo = "Spesa", "GestioneSpese", "GestioneEntrate"))
        For Each Voce As String In Voci
            Dim Campi() As String = Voce.Split(";"c)
            Radice.Add(New XElement(Tipo, New XElement("IDArchivio", If(Campi.Length > 4, Campi(4), "1")), New XElement("Data", New Date(Anno, Mese, 3)),
                New XElement("Categoria", Campi(0)), New XElement("Descrizione", Campi(1)), New XElement("Consuntivo", Campi(2)), New XElement(If(Tipo = "Spesa", "Pagata", "Incassata"), If(Campi.Length > 3, Campi(3), "true"))))
        Next
        Radice.Save(Path.Combine(Cartella, If(Tipo = "Spesa", "GestioneSpese " & Mese.ToString("00"), "GestioneEntrate " & Mese) & ".xml"))
    End Sub

    Friend Function ApriFinestra(Optional ByVal Configurazione As Configurazioni.ConfigurazioniSoftware = Nothing) As Parametri
        Dim Finestra As New Parametri With {.ConfigurazioniSoftware = If(Configurazione, New Configurazioni.ConfigurazioniSoftware)}
        Finestra.Show()
        Application.DoEvents()
        Return Finestra
    End Function

    Friend Function Campo(Of T)(ByVal Finestra As Parametri, ByVal Nome As String) As T
        ' A WithEvents field is kept under its name with a leading underscore.
        Dim Trovato As FieldInfo = If(GetType(Parametri).GetField(Nome, BindingFlags.NonPublic Or BindingFlags.Instance), GetType(Parametri).GetField("_" & Nome, BindingFlags.NonPublic Or BindingFlags.Instance))
        Return DirectCast(Trovato.GetValue(Finestra), T)
    End Function

    Friend Sub Premi(ByVal Finestra As Parametri, ByVal Pulsante As String)
        Campo(Of Button)(Finestra, Pulsante).PerformClick()
    End Sub

    ''' <summary>
    ''' Presses the button; the first window it opens is read by Leggi and closed.
    ''' </summary>
    Friend Function Durante(ByVal Finestra As Parametri, ByVal Pulsante As String, ByVal Leggi As Func(Of Form, Object)) As Object
        Dim Letto As Object = Nothing
        Dim Trovata As Boolean = False
        Dim Gestore As EventHandler = Sub()
                                          Dim Aperta As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) Not TypeOf f Is Parametri AndAlso f.Visible)
                                          If Trovata OrElse Aperta Is Nothing Then Return
                                          Trovata = True
                                          Letto = Leggi(Aperta)
                                          Aperta.Close()
                                      End Sub
        AddHandler Application.Idle, Gestore
        Try
            Premi(Finestra, Pulsante)
        Finally
            RemoveHandler Application.Idle, Gestore
        End Try
        Return Letto
    End Function

    ''' <summary>
    ''' The report's rows in its order, each "IDTipo|Descrizione|Descrizione2|Consuntivo|Consuntivo_Confronta|Periodo".
    ''' </summary>
    Friend Function Report(ByVal Finestra As Parametri) As String()
        Dim Righe As DataTable = DirectCast(Durante(Finestra, "tlbBtnVideo", Function(f) DirectCast(f, Reports.ReportConfig_New).dvDetails.ToTable()), DataTable)
        Return Righe.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("IDTipo"), r("Descrizione"), r("Descrizione2"), r("Consuntivo"), r("Consuntivo_Confronta"), r("Periodo"))).ToArray()
    End Function

    ''' <summary>
    ''' The text of the message box the button shows.
    ''' </summary>
    Friend Function Avviso(ByVal Finestra As Parametri, ByVal Pulsante As String) As String
        Return CStr(Durante(Finestra, Pulsante, Function(f) f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
    End Function
End Module
