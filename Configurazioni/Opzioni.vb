Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The user's options, kept in Opzioni.xml in the data folder. Colours are ARGB integer text.
''' </summary>
Public Class Opzioni
    Public Property LinguaUtente As String = "ITALIANO"
    Public Property EntrateColoreTesto As String = Color.Black.ToArgb.ToString
    Public Property EntrateColoreSfondo As String = Color.White.ToArgb.ToString
    Public Property EntrateOrdinamento As Integer = 0
    Public Property StampaSoloEntrateIncassate As Boolean = False
    Public Property SpeseColoreTesto As String = Color.Black.ToArgb.ToString
    Public Property SpeseColoreSfondo As String = Color.White.ToArgb.ToString
    Public Property SpeseOrdinamento As Integer = 0
    Public Property StampaSoloSpesePagate As Boolean = False
    Public Property Excel_BordiColore As String = Color.Black.ToArgb.ToString

    Private NomeFile As String

    ''' <summary>
    ''' The options saved in NomeFile, or the defaults when it does not exist.
    ''' </summary>
    Public Shared Function Load(ByVal NomeFile As String) As Opzioni
        Dim Lette As New Opzioni
        If File.Exists(NomeFile) Then
            Using Flusso As FileStream = File.OpenRead(NomeFile)
                Lette = DirectCast(New XmlSerializer(GetType(Opzioni)).Deserialize(Flusso), Opzioni)
            End Using
        End If
        Lette.NomeFile = NomeFile
        Return Lette
    End Function

    Public Sub Save()
        Using Flusso As FileStream = File.Create(NomeFile)
            Dim Serializzatore As New XmlSerializer(GetType(Opzioni))
            Serializzatore.Serialize(Flusso, Me)
        End Using
    End Sub
End Class
