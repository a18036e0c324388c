Imports System.IO

''' <summary>
''' An income or expense entry.
''' </summary>
Public Class MovimentoClass
    Public Property Data As Date
    Public Property Categoria As String
    Public Property Descrizione As String
    Public Property Consuntivo As Double
End Class

Public Class EntrataClass
    Inherits MovimentoClass
End Class

Public Class SpesaClass
    Inherits MovimentoClass
End Class

''' <summary>
''' Income, from the files "GestioneEntrate M.xml" of each year folder.
''' </summary>
Public Class Entrate
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    ''' <summary>
    ''' The current archive's income from month MeseDa of AnnoDa to month MeseA of AnnoA;
    ''' uncollected income only when IncludiNonIncassate. Parametro is passed on by the callers
    ''' and changes nothing here.
    ''' </summary>
    Public Function Load(ByVal MeseDa As Integer, ByVal AnnoDa As Integer, ByVal MeseA As Integer, ByVal AnnoA As Integer, ByVal IncludiNonIncassate As Boolean, ByVal Parametro As Boolean) As List(Of EntrataClass)
        Return LeggiMovimenti(Of EntrataClass)(ConfigurazioniSoftware, MeseDa, AnnoDa, MeseA, AnnoA, Function(Mese) "GestioneEntrate " & Mese & ".xml", "Incassata", IncludiNonIncassate)
    End Function
End Class

''' <summary>
''' Expenses, from the files "GestioneSpese MM.xml" of each year folder.
''' </summary>
Public Class Spese
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    ''' <summary>
    ''' The current archive's expenses from month MeseDa of AnnoDa to month MeseA of AnnoA; unpaid
    ''' ones only when IncludiNonPagate. Parametro1 and Parametro2 are passed on by the callers and
    ''' change nothing here.
    ''' </summary>
    Public Function Load(ByVal MeseDa As Integer, ByVal AnnoDa As Integer, ByVal MeseA As Integer, ByVal AnnoA As Integer, ByVal Parametro1 As Boolean, ByVal Parametro2 As Boolean, ByVal IncludiNonPagate As Boolean) As List(Of SpesaClass)
        Return LeggiMovimenti(Of SpesaClass)(ConfigurazioniSoftware, MeseDa, AnnoDa, MeseA, AnnoA, Function(Mese) "GestioneSpese " & Mese.ToString("00") & ".xml", "Pagata", IncludiNonPagate)
    End Function
End Class

Friend Module FileMovimenti
    ''' <summary>
    ''' Reads the month files from (MeseDa, AnnoDa) to (MeseA, AnnoA), skipping missing ones. An
    ''' entry whose Stato element is not true is left out unless IncludiTutti.
    ''' </summary>
    Friend Function LeggiMovimenti(Of T As {MovimentoClass, New})(ByVal Configurazione As ConfigurazioniSoftware, ByVal MeseDa As Integer, ByVal AnnoDa As Integer, ByVal MeseA As Integer, ByVal AnnoA As Integer, ByVal NomeFile As Func(Of Integer, String), ByVal Stato As String, ByVal IncludiTutti As Boolean) As List(Of T)
        Dim Elenco As New List(Of T)
        Dim Mese As New Date(AnnoDa, MeseDa, 1)
        Do While Mese <= New Date(AnnoA, MeseA, 1)
            Dim Percorso As String = Path.Combine(Configurazione.PercorsoFilesDB, Mese.Year.ToString, NomeFile(Mese.Month))
            If File.Exists(Percorso) Then
                For Each Voce As XElement In XDocument.Load(Percorso).Root.Elements()
                    If CInt(Voce.Element("IDArchivio")) <> Configurazione.CurrentArchiveID Then Continue For
                    If Not IncludiTutti AndAlso Not CType(Voce.Element(Stato), Boolean?).GetValueOrDefault Then Continue For
                    Elenco.Add(New T With {.Data = CDate(Voce.Element("Data")), .Categoria = If(CStr(Voce.Element("Categoria")), String.Empty), .Descrizione = If(CStr(Voce.Element("Descrizione")), String.Empty), .Consuntivo = CDbl(Voce.Element("Consuntivo"))})
                Next
            End If
            Mese = Mese.AddMonths(1)
        Loop
        Return Elenco
    End Function
End Module
