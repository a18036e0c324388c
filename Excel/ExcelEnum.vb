Public Class ExcelEnum
    ''' <summary>
    ''' The formats FunzioniExcel.FormatCell applies.
    ''' </summary>
    Public Enum tFormat
        FormatoTitoloRpt
        Grassetto
        Corsivo
        Sottolineato
        Centrato
        DestraOrizzontale
        FormatoNumerico
        Bordo
    End Enum
End Class
