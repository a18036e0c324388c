''' <summary>
''' Start of the program: the report window with the program's configuration.
''' </summary>
Module Avvio
    Sub Main()
        Dim FormParametri As New Parametri
        FormParametri.ConfigurazioniSoftware = New Configurazioni.ConfigurazioniSoftware
        Application.Run(FormParametri)
    End Sub
End Module
