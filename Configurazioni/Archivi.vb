''' <summary>
''' An item of a list shown in a combo: ID is the value, Descrizione the text.
''' </summary>
Public Class GenericListClass
    Public Property ID As Integer
    Public Property Descrizione As String
End Class

''' <summary>
''' The archives listed in Archivi.xml in the data folder.
''' </summary>
Public Class Archivi
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    Public Function Load(ByVal Parametro1 As Boolean, ByVal Parametro2 As Boolean) As List(Of GenericListClass)
        Dim Elenco As New List(Of GenericListClass)
        For Each Archivio As XElement In XDocument.Load(ConfigurazioniSoftware.PercorsoFilesDB & "Archivi.xml").Root.Elements("Archivio")
            Elenco.Add(New GenericListClass With {.ID = CInt(Archivio.Element("ID")), .Descrizione = CStr(Archivio.Element("Descrizione"))})
        Next
        Return Elenco
    End Function

    Public Function GetByID(ByVal ID As Integer) As GenericListClass
        Return Load(True, False).Find(Function(a) a.ID = ID)
    End Function
End Class
