Imports System.IO

''' <summary>
''' Formats, column letters and the showing of a workbook.
''' </summary>
Public Class FunzioniExcel
    ''' <summary>
    ''' ARGB colour of the borders drawn by FormatCell with Bordo.
    ''' </summary>
    Public Property ColoreBordi As Integer

    Public Sub FormatCell(ByVal Cella As SpreadsheetGear.IRange, ByVal Formato As ExcelEnum.tFormat)
        Select Case Formato
            Case ExcelEnum.tFormat.FormatoTitoloRpt
                Cella.Font.Size = 12
            Case ExcelEnum.tFormat.Grassetto
                Cella.Font.Bold = True
            Case ExcelEnum.tFormat.Corsivo
                Cella.Font.Italic = True
            Case ExcelEnum.tFormat.Sottolineato
                Cella.Font.Underline = SpreadsheetGear.UnderlineStyle.Single
            Case ExcelEnum.tFormat.Centrato
                Cella.HorizontalAlignment = SpreadsheetGear.HAlign.Center
            Case ExcelEnum.tFormat.DestraOrizzontale, ExcelEnum.tFormat.FormatoNumerico
                Cella.HorizontalAlignment = SpreadsheetGear.HAlign.Right
            Case ExcelEnum.tFormat.Bordo
                Cella.Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
                Cella.Borders.Color = System.Drawing.Color.FromArgb(ColoreBordi)
        End Select
    End Sub

    ''' <summary>
    ''' The letters of the zero-based column Colonna: 0 is "A", 25 "Z", 26 "AA".
    ''' </summary>
    Public Function StringaColonna(ByVal Colonna As Integer) As String
        Dim Lettere As String = String.Empty
        Colonna += 1
        Do While Colonna > 0
            Colonna -= 1
            Lettere = ChrW(AscW("A"c) + Colonna Mod 26) & Lettere
            Colonna \= 26
        Loop
        Return Lettere
    End Function

    ''' <summary>
    ''' Saves the workbook as .xlsx in the temporary folder and opens it with the default program.
    ''' </summary>
    Public Sub ShowWorkbook(ByVal Workbook As SpreadsheetGear.IWorkbook, ByVal ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware)
        Dim NomeFile As String = Path.Combine(Path.GetTempPath(), ConfigurazioniSoftware.DescrizioniInLingua(89) & " " & DateTime.Now.ToString("yyyyMMdd HHmmss fff") & ".xlsx")
        Workbook.SaveAs(NomeFile, SpreadsheetGear.FileFormat.OpenXMLWorkbook)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            ' Mono's shell start of a document fails on Linux, so the desktop's opener is called.
            Process.Start("xdg-open", """" & NomeFile & """")
        Else
            Process.Start(NomeFile)
        End If
    End Sub
End Class
