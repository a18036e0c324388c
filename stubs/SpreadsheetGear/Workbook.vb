' Stand-in for SpreadsheetGear (not served by any registry): the members that clsExcel and
' Excel.FunzioniExcel call, written from those calls, doing the work through EPPlus 4.5.3.3 (LGPL).
' Types keep the I-names the callers use; rows and columns are zero-based, as the callers count them.
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Public Enum FileFormat
    OpenXMLWorkbook
End Enum

Public Enum HAlign
    Left
    Center
    Right
End Enum

Public Enum UnderlineStyle
    None
    [Single]
End Enum

Public Enum LineStyle
    None
    Continuous
End Enum

Public NotInheritable Class Factory
    ''' <summary>
    ''' A new workbook holding one empty worksheet.
    ''' </summary>
    Public Shared Function GetWorkbook() As IWorkbook
        Dim Workbook As New IWorkbook
        Workbook.Worksheets.Add()
        Return Workbook
    End Function
End Class

Public NotInheritable Class IWorkbook
    Friend ReadOnly Package As New ExcelPackage
    Public ReadOnly Worksheets As New IWorksheets(Me)

    Public Sub SaveAs(ByVal NomeFile As String, ByVal Formato As FileFormat)
        Package.SaveAs(New IO.FileInfo(NomeFile))
    End Sub
End Class

Public NotInheritable Class IWorksheets
    Private ReadOnly Workbook As IWorkbook
    Private ReadOnly Fogli As New List(Of IWorksheet)

    Friend Sub New(ByVal Workbook As IWorkbook)
        Me.Workbook = Workbook
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Fogli.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Indice As Integer) As IWorksheet
        Get
            Return Fogli(Indice)
        End Get
    End Property

    Public Function Add() As IWorksheet
        Dim Foglio As New IWorksheet(Workbook.Package.Workbook.Worksheets.Add("Sheet" & (Fogli.Count + 1)))
        Fogli.Add(Foglio)
        Return Foglio
    End Function
End Class

Public NotInheritable Class IWorksheet
    Friend ReadOnly Foglio As ExcelWorksheet
    Public ReadOnly WindowInfo As IWorksheetWindowInfo
    Public ReadOnly Shapes As Shapes.IShapes

    Friend Sub New(ByVal Foglio As ExcelWorksheet)
        Me.Foglio = Foglio
        WindowInfo = New IWorksheetWindowInfo(Foglio)
        Shapes = New Shapes.IShapes(Foglio)
    End Sub

    Public Property Name As String
        Get
            Return Foglio.Name
        End Get
        Set(ByVal value As String)
            Foglio.Name = value
        End Set
    End Property

    Public ReadOnly Property Cells(ByVal Riga As Integer, ByVal Colonna As Integer) As IRange
        Get
            Return New IRange(Foglio, Riga + 1, Colonna + 1, Riga + 1, Colonna + 1)
        End Get
    End Property

    Public ReadOnly Property Range(ByVal Riga As Integer, ByVal Colonna As Integer) As IRange
        Get
            Return Cells(Riga, Colonna)
        End Get
    End Property

    ''' <summary>
    ''' The range of an A1 address such as "A4:C9".
    ''' </summary>
    Public ReadOnly Property Range(ByVal Indirizzo As String) As IRange
        Get
            Dim Area As New ExcelAddress(Indirizzo)
            Return New IRange(Foglio, Area.Start.Row, Area.Start.Column, Area.End.Row, Area.End.Column)
        End Get
    End Property

    ''' <summary>
    ''' From the first to the last cell that holds something; A1 on an empty sheet.
    ''' </summary>
    Public ReadOnly Property UsedRange As IRange
        Get
            If Foglio.Dimension Is Nothing Then Return Cells(0, 0)
            Return New IRange(Foglio, Foglio.Dimension.Start.Row, Foglio.Dimension.Start.Column, Foglio.Dimension.End.Row, Foglio.Dimension.End.Column)
        End Get
    End Property
End Class

''' <summary>
''' Positions on the sheet in points, from the column widths and row heights.
''' </summary>
Public NotInheritable Class IWorksheetWindowInfo
    Private ReadOnly Foglio As ExcelWorksheet

    Friend Sub New(ByVal Foglio As ExcelWorksheet)
        Me.Foglio = Foglio
    End Sub

    ''' <summary>
    ''' The left edge of the zero-based column: a width of w characters is w * 7 + 5 pixels.
    ''' </summary>
    Public Function ColumnToPoints(ByVal Colonna As Double) As Double
        Dim Punti As Double = 0
        For i As Integer = 1 To CInt(Math.Floor(Colonna))
            Punti += (Foglio.Column(i).Width * 7 + 5) * 0.75
        Next
        Return Punti
    End Function

    ''' <summary>
    ''' The top edge of the zero-based row.
    ''' </summary>
    Public Function RowToPoints(ByVal Riga As Double) As Double
        Dim Punti As Double = 0
        For i As Integer = 1 To CInt(Math.Floor(Riga))
            Punti += Foglio.Row(i).Height
        Next
        Return Punti
    End Function
End Class
