''' <summary>
''' Funzioni su cartelle e files
''' </summary>
Public Class GestioneFiles

    Public ReadOnly Directory As New FunzioniDirectory
    Public ReadOnly File As New FunzioniFile

    ''' <summary>
    ''' Both TestaEsistenza methods pass straight to System.IO. It returns False rather than
    ''' throwing for a null, invalid, missing or unreadable path.
    ''' </summary>
    Public Class FunzioniDirectory
        Public Function TestaEsistenza(ByVal Percorso As String) As Boolean
            Return System.IO.Directory.Exists(Percorso)
        End Function
    End Class

    Public Class FunzioniFile
        Public Function TestaEsistenza(ByVal Percorso As String) As Boolean
            Return System.IO.File.Exists(Percorso)
        End Function
    End Class

End Class
