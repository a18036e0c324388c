' Stand-in for SpreadsheetGear's ranges (see Workbook.vb): a block of cells of an EPPlus sheet.
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Public NotInheritable Class IRange
    Implements IEnumerable(Of IRange)

    Friend ReadOnly Foglio As ExcelWorksheet
    Friend ReadOnly Riga1, Colonna1, Riga2, Colonna2 As Integer
    Private ReadOnly PerColonne As Boolean

    ''' <summary>
    ''' Rows and columns here are EPPlus's, one-based. A range made by Columns enumerates its
    ''' columns.
    ''' </summary>
    Friend Sub New(ByVal Foglio As ExcelWorksheet, ByVal Riga1 As Integer, ByVal Colonna1 As Integer, ByVal Riga2 As Integer, ByVal Colonna2 As Integer, Optional ByVal PerColonne As Boolean = False)
        Me.Foglio = Foglio
        Me.Riga1 = Riga1
        Me.Colonna1 = Colonna1
        Me.Riga2 = Riga2
        Me.Colonna2 = Colonna2
        Me.PerColonne = PerColonne
    End Sub

    Private ReadOnly Property Celle As ExcelRange
        Get
            Return Foglio.Cells(Riga1, Colonna1, Riga2, Colonna2)
        End Get
    End Property

    Public WriteOnly Property Value As Object
        Set(ByVal value As Object)
            ' Write-only in this stub, so values cannot be read back through the range as they can
            ' in SpreadsheetGear.
            Celle.Value = value
        End Set
    End Property

    Public WriteOnly Property NumberFormat As String
        Set(ByVal value As String)
            Celle.Style.Numberformat.Format = value
        End Set
    End Property

    Public ReadOnly Property Font As IFont
        Get
            Return New IFont(Celle.Style.Font)
        End Get
    End Property

    Public ReadOnly Property Interior As IInterior
        Get
            Return New IInterior(Celle.Style.Fill)
        End Get
    End Property

    Public ReadOnly Property Borders As IBorders
        Get
            Return New IBorders(Celle.Style.Border)
        End Get
    End Property

    Public WriteOnly Property HorizontalAlignment As HAlign
        Set(ByVal value As HAlign)
            Celle.Style.HorizontalAlignment = If(value = HAlign.Center, ExcelHorizontalAlignment.Center, If(value = HAlign.Right, ExcelHorizontalAlignment.Right, ExcelHorizontalAlignment.Left))
        End Set
    End Property

    Public Sub Merge()
        Celle.Merge = True
    End Sub

    Public ReadOnly Property Columns As IRange
        Get
            Return New IRange(Foglio, Riga1, Colonna1, Riga2, Colonna2, True)
        End Get
    End Property

    Public ReadOnly Property ColumnCount As Integer
        Get
            Return Colonna2 - Colonna1 + 1
        End Get
    End Property

    Public Sub AutoFit()
        Celle.AutoFitColumns()
    End Sub

    ''' <summary>
    ''' Width of the first column in characters; setting it sets every column of the range.
    ''' </summary>
    Public Property ColumnWidth As Double
        Get
            Return Foglio.Column(Colonna1).Width
        End Get
        Set(ByVal value As Double)
            For Colonna As Integer = Colonna1 To Colonna2
                Foglio.Column(Colonna).Width = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Height in points of every row of the range.
    ''' </summary>
    Public WriteOnly Property RowHeight As Double
        Set(ByVal value As Double)
            For Riga As Integer = Riga1 To Riga2
                Foglio.Row(Riga).Height = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' A range made by Columns yields its columns; any other range yields its cells row by row.
    ''' </summary>
    Public Iterator Function GetEnumerator() As IEnumerator(Of IRange) Implements IEnumerable(Of IRange).GetEnumerator
        If PerColonne Then
            For Colonna As Integer = Colonna1 To Colonna2
                Yield New IRange(Foglio, Riga1, Colonna, Riga2, Colonna)
            Next
        Else
            For Riga As Integer = Riga1 To Riga2
                For Colonna As Integer = Colonna1 To Colonna2
                    Yield New IRange(Foglio, Riga, Colonna, Riga, Colonna)
                Next
            Next
        End If
    End Function

    Private Function GetEnumeratorOggetti() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public NotInheritable Class IFont
    Private ReadOnly Carattere As ExcelFont

    Friend Sub New(ByVal Carattere As ExcelFont)
        Me.Carattere = Carattere
    End Sub

    Public WriteOnly Property Color As System.Drawing.Color
        Set(ByVal value As System.Drawing.Color)
            Carattere.Color.SetColor(value)
        End Set
    End Property

    Public WriteOnly Property Bold As Boolean
        Set(ByVal value As Boolean)
            Carattere.Bold = value
        End Set
    End Property

    Public WriteOnly Property Italic As Boolean
        Set(ByVal value As Boolean)
            Carattere.Italic = value
        End Set
    End Property

    Public WriteOnly Property Underline As UnderlineStyle
        Set(ByVal value As UnderlineStyle)
            Carattere.UnderLine = (value = UnderlineStyle.Single)
        End Set
    End Property

    Public WriteOnly Property Size As Double
        Set(ByVal value As Double)
            Carattere.Size = CSng(value)
        End Set
    End Property
End Class

Public NotInheritable Class IInterior
    Private ReadOnly Riempimento As ExcelFill

    Friend Sub New(ByVal Riempimento As ExcelFill)
        Me.Riempimento = Riempimento
    End Sub

    ''' <summary>
    ''' A solid fill of that colour.
    ''' </summary>
    Public WriteOnly Property Color As System.Drawing.Color
        Set(ByVal value As System.Drawing.Color)
            Riempimento.PatternType = ExcelFillStyle.Solid
            Riempimento.BackgroundColor.SetColor(value)
        End Set
    End Property
End Class

''' <summary>
''' The four edges of every cell of a range.
''' </summary>
Public NotInheritable Class IBorders
    Private ReadOnly Bordo As Border

    Friend Sub New(ByVal Bordo As Border)
        Me.Bordo = Bordo
    End Sub

    Private ReadOnly Property Lati As ExcelBorderItem()
        Get
            Return {Bordo.Top, Bordo.Bottom, Bordo.Left, Bordo.Right}
        End Get
    End Property

    Public WriteOnly Property LineStyle As SpreadsheetGear.LineStyle
        Set(ByVal value As SpreadsheetGear.LineStyle)
            For Each Lato As ExcelBorderItem In Lati
                Lato.Style = If(value = SpreadsheetGear.LineStyle.Continuous, ExcelBorderStyle.Thin, ExcelBorderStyle.None)
            Next
        End Set
    End Property

    Public WriteOnly Property Color As System.Drawing.Color
        Set(ByVal value As System.Drawing.Color)
            For Each Lato As ExcelBorderItem In Lati
                Lato.Color.SetColor(value)
            Next
        End Set
    End Property
End Class
