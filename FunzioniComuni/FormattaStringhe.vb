''' <summary>
''' Funzioni di formattazione delle stringhe
''' </summary>
Public Class FormattaStringhe

    ''' <summary>
    ''' The last Lunghezza characters of Testo, or all of it when it is shorter.
    ''' </summary>
    Public Function Stringa_Destra(ByVal Testo As String, ByVal Lunghezza As Integer) As String
        Return Microsoft.VisualBasic.Right(Testo, Lunghezza)
    End Function

End Class
