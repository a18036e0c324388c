' Stand-in for SpreadsheetGear's shapes and charts (see Workbook.vb): column charts drawn by EPPlus.
Imports OfficeOpenXml
Imports OfficeOpenXml.Drawing.Chart

Namespace Shapes
    Public NotInheritable Class IShapes
        Private ReadOnly Foglio As ExcelWorksheet

        Friend Sub New(ByVal Foglio As ExcelWorksheet)
            Me.Foglio = Foglio
        End Sub

        ''' <summary>
        ''' A column chart placed and sized in points.
        ''' </summary>
        Public Function AddChart(ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double) As IShape
            Dim Grafico As ExcelChart = Foglio.Drawings.AddChart("Grafico " & (Foglio.Drawings.Count + 1), eChartType.ColumnClustered)
            Grafico.SetPosition(CInt(Top / 0.75), CInt(Left / 0.75))
            Grafico.SetSize(CInt(Width / 0.75), CInt(Height / 0.75))
            Return New IShape(New Charts.IChart(Grafico, Foglio))
        End Function
    End Class

    Public NotInheritable Class IShape
        Public ReadOnly Chart As Charts.IChart

        Friend Sub New(ByVal Chart As Charts.IChart)
            Me.Chart = Chart
        End Sub
    End Class
End Namespace

Namespace Charts
    Public Enum RowCol
        Rows
        Columns
    End Enum

    Public Enum AxisType
        Category
        Value
    End Enum

    Public NotInheritable Class IChart
        Private ReadOnly Grafico As ExcelChart
        Private ReadOnly Foglio As ExcelWorksheet
        ''' <summary>
        ''' Series colours in turn, so that every reader draws the bars, not only those with automatic colours.
        ''' </summary>
        Private Shared ReadOnly ColoriSerie() As System.Drawing.Color = {System.Drawing.Color.SteelBlue, System.Drawing.Color.DarkOrange, System.Drawing.Color.Gray, System.Drawing.Color.Goldenrod}

        Friend Sub New(ByVal Grafico As ExcelChart, ByVal Foglio As ExcelWorksheet)
            Me.Grafico = Grafico
            Me.Foglio = Foglio
        End Sub

        ''' <summary>
        ''' By columns: the range's first row names the series, its first column labels the
        ''' categories, and each further column is a series.
        ''' </summary>
        Public Sub SetSourceData(ByVal Sorgente As IRange, ByVal Orientamento As RowCol)
            ' Orientamento is ignored here: series always come from the range's columns, whereas
            ' SpreadsheetGear with RowCol.Rows makes each row a series.
            Dim Etichette As String = ExcelCellBase.GetAddress(Sorgente.Riga1 + 1, Sorgente.Colonna1, Sorgente.Riga2, Sorgente.Colonna1)
            For Colonna As Integer = Sorgente.Colonna1 + 1 To Sorgente.Colonna2
                Dim Serie As ExcelChartSerie = Grafico.Series.Add(ExcelCellBase.GetAddress(Sorgente.Riga1 + 1, Colonna, Sorgente.Riga2, Colonna), Etichette)
                Serie.HeaderAddress = New ExcelAddress(ExcelCellBase.GetFullAddress(Foglio.Name, ExcelCellBase.GetAddress(Sorgente.Riga1, Colonna)))
                Serie.Fill.Color = ColoriSerie((Colonna - Sorgente.Colonna1 - 1) Mod ColoriSerie.Length)
            Next
        End Sub

        Public ReadOnly Property Axes(ByVal Tipo As AxisType) As IAxis
            Get
                Return New IAxis(If(Tipo = AxisType.Value, Grafico.YAxis, Grafico.XAxis))
            End Get
        End Property

        Public WriteOnly Property HasLegend As Boolean
            Set(ByVal value As Boolean)
                If value Then Grafico.Legend.Add() Else Grafico.Legend.Remove()
            End Set
        End Property

        Public WriteOnly Property HasTitle As Boolean
            Set(ByVal value As Boolean)
                ' A False value leaves the chart title as it is in this stub, whereas
                ' SpreadsheetGear removes the title.
                If value Then Grafico.Title.Text = Grafico.Name
            End Set
        End Property
    End Class

    Public NotInheritable Class IAxis
        Private ReadOnly Asse As ExcelChartAxis

        Friend Sub New(ByVal Asse As ExcelChartAxis)
            Me.Asse = Asse
        End Sub

        Public WriteOnly Property HasTitle As Boolean
            Set(ByVal value As Boolean)
                ' Only True acts here; False does not remove an axis title as it does in
                ' SpreadsheetGear.
                If value Then Asse.Title.Text = String.Empty
            End Set
        End Property
    End Class
End Namespace
