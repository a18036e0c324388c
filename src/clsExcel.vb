' Builds an income and expense worksheet, one block per period, from a DataView, optionally side
' by side with a comparison period, and then opens the workbook. GeneraFile is the entry point: it
' picks or adds a sheet, composes the title from the month, year and archive description, and
' hands off to GeneraTabella. GeneraTabella walks the rows once and writes period headers,
' amounts, percentage changes, totals and a result line. GeneraGrafico draws a chart under each
' period block and at the end, reading the shared row cursor nRiga. ConfigurazioniSoftware and
' dvDetail must be set before GeneraFile runs, because both are read without checks.
Option Strict On
Option Explicit On

Imports Configurazioni

Public Class clsExcel
    ''' <summary>
    ''' Raised by GeneraFile after the table is written and before the workbook is shown; being
    ''' Private, only code inside this class can handle it, and its handlers run synchronously.
    ''' </summary>
    Private Event ThreadTerminato()
    ''' <summary>
    ''' Raised as the last step of GeneraFile, after ShowWorkbook returns; GeneraFile has no handler
    ''' of its own, so an exception in an earlier step stops it from being raised.
    ''' </summary>
    Public Event ElaborazioneTerminata()

#Region "Enumerazioni"
    ''' <summary>
    ''' Supplies localized texts, month names, the number format, colours and the current archive
    ''' ID; GeneraFile and GeneraTabella read it without checks.
    ''' </summary>
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
#End Region


#Region "Properties"
    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property

    ''' <summary>
    ''' Year text that only ever appears in the title; nothing parses it, so any string is accepted.
    ''' </summary>
    Private _AnnoConsiderato As String = String.Empty
    Public Property AnnoConsiderato() As String
        Get
            Return _AnnoConsiderato
        End Get
        Set(ByVal Value As String)
            If Value <> _AnnoConsiderato Then
                _AnnoConsiderato = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' A value above zero turns on the comparison columns; when a comparison month is also set, the
    ''' title uses the monthly comparison text instead.
    ''' </summary>
    Private _AnnoConsiderato_Confronta As Integer = 0
    Public Property AnnoConsiderato_Confronta() As Integer
        Get
            Return _AnnoConsiderato_Confronta
        End Get
        Set(ByVal Value As Integer)
            If Value <> _AnnoConsiderato_Confronta Then
                _AnnoConsiderato_Confronta = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Zero means the whole year, so the title uses the yearly text instead of a month name.
    ''' </summary>
    Private _MeseConsiderato As Integer = 0
    Public Property MeseConsiderato() As Integer
        Get
            Return _MeseConsiderato
        End Get
        Set(ByVal Value As Integer)
            If Value <> _MeseConsiderato Then
                _MeseConsiderato = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' A value above zero here, or in the comparison year, sets bDifferenza.
    ''' </summary>
    Private _MeseConsiderato_Confronta As Integer = 0
    Public Property MeseConsiderato_Confronta() As Integer
        Get
            Return _MeseConsiderato_Confronta
        End Get
        Set(ByVal Value As Integer)
            If Value <> _MeseConsiderato_Confronta Then
                _MeseConsiderato_Confronta = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changes the column spacing (see the layout comment in GeneraTabella) and moves records
    ''' without a detail one column left of the amounts, which keeps them out of the totals.
    ''' </summary>
    Private _StampaCategorieeDettagli As Boolean = False
    Public Property StampaCategorieeDettagli() As Boolean
        Get
            Return _StampaCategorieeDettagli
        End Get
        Set(ByVal Value As Boolean)
            _StampaCategorieeDettagli = Value
        End Set
    End Property

    ''' <summary>
    ''' When true, a chart is drawn after each period block and after the result line.
    ''' </summary>
    Private _StampaGrafici As Boolean = True
    Public Property StampaGrafici() As Boolean
        Get
            Return _StampaGrafici
        End Get
        Set(ByVal Value As Boolean)
            _StampaGrafici = Value
        End Set
    End Property
#End Region

    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe

#Region "Variabili Modulo"
#Region "Excel"
    ''' <summary>
    ''' Helper for cell formats, column letters and showing the workbook; GeneraFile sets its border
    ''' colour from the options on every call.
    ''' </summary>
    Private ReadOnly ExcelFunctions As New Excel.FunzioniExcel
    ''' <summary>
    ''' Created once per instance, so every GeneraFile call on the same instance writes into this
    ''' one workbook.
    ''' </summary>
    Private ReadOnly Workbook As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook
    Private Worksheet As SpreadsheetGear.IWorksheet
    ''' <summary>
    ''' Counts GeneraFile calls; the Nth call writes to the sheet at index N - 1 and names it "N".
    ''' </summary>
    Private nWorksheets As Integer = 0
    ''' <summary>
    ''' Zero-based write cursor for Cells(row, column). A1 strings built from these values read the
    ''' number as a one-based row, so the same number points one row higher; the chart and merge
    ''' ranges depend on this.
    ''' </summary>
    Private nRiga As Integer
    Private nColonna As Integer
    ''' <summary>
    ''' Amount columns are recomputed at every period header from the header's label column, and the
    ''' values from the last period are reused for the totals and result rows.
    ''' </summary>
    Private nColonnaEntrate As Integer
    Private nColonnaSpese As Integer
    Private nColonnaEntrate_Confronta As Integer
    Private nColonnaSpese_Confronta As Integer
    ''' <summary>
    ''' Zero-based row of the first record of the current period; read as an A1 row number, it names
    ''' the header row above it, so chart ranges built from it include the headers.
    ''' </summary>
    Private nRigaDati As Integer
    ''' <summary>
    ''' Label column where data blocks, totals and chart ranges start; it is always 0, because
    ''' nColonna is reset in GeneraFile just before it is copied.
    ''' </summary>
    Private nColonnaDati As Integer
#End Region

    ''' <summary>
    ''' Must hold the columns Descrizione, Descrizione2, Periodo, Periodo_Confronta, Mese,
    ''' Consuntivo, Consuntivo_Confronta and IDTipo. Rows of one period must be adjacent, since a
    ''' new block starts whenever Periodo differs from the previous row.
    ''' </summary>
    Public dvDetail As DataView

#Region "Report"
    ''' <summary>
    ''' Written to cell (0, 0) of the sheet.
    ''' </summary>
    Private TitoloRpt As String
#End Region
#End Region


    ''' <summary>
    ''' When true, every record also gets a comparison amount and, where the two amounts differ, a
    ''' percentage change.
    ''' </summary>
    Private bDifferenza As Boolean
    Private FormatoPercentuale As String

    ''' <summary>
    ''' The order matters: the sheet, flags and title must be ready before GeneraTabella runs, and
    ''' both events fire only after the table and charts are complete.
    ''' </summary>
    Public Sub GeneraFile()
        ' Integer.Parse throws if the option text is not an integer, and this happens before any
        ' sheet is touched.
        ExcelFunctions.ColoreBordi = Integer.Parse(ConfigurazioniSoftware.CurrentOptions.Excel_BordiColore)

        ' A workbook from the factory may already hold sheets, so the sheet at the counter's index
        ' is reused when it exists and a new sheet is added only past the end.
        nWorksheets += 1
        If nWorksheets > Workbook.Worksheets.Count Then
            Worksheet = Workbook.Worksheets.Add()
        Else
            Worksheet = Workbook.Worksheets(nWorksheets - 1)
        End If
        Worksheet.Name = nWorksheets.ToString
        FormatoPercentuale = "0.00%"

        ' Comparison is on if either the comparison month or the comparison year is positive; zero
        ' or negative values count as no comparison.
        If MeseConsiderato_Confronta > 0 OrElse AnnoConsiderato_Confronta > 0 Then
            bDifferenza = True
        Else
            bDifferenza = False
        End If
        ' The title goes at cell (0, 0), and GeneraTabella continues from this cursor.
        nRiga = 0
        nColonna = 0

        ' With a month, the title is the monthly text, the month name and the year; otherwise it
        ' is the yearly text and the year.
        If MeseConsiderato > 0 Then
            TitoloRpt = ConfigurazioniSoftware.DescrizioniInLingua(713) & " " & ConfigurazioniSoftware.FindMonthName(MeseConsiderato) & " - " & AnnoConsiderato
        Else
            TitoloRpt = ConfigurazioniSoftware.DescrizioniInLingua(714) & " " & AnnoConsiderato
        End If

        ' The comparison month is checked first, so a month and year together produce the monthly
        ' comparison text followed by that year.
        If MeseConsiderato_Confronta > 0 Then
            TitoloRpt &= " - " & ConfigurazioniSoftware.DescrizioniInLingua(715) & " " & ConfigurazioniSoftware.FindMonthName(MeseConsiderato_Confronta) & " - " & AnnoConsiderato_Confronta
        ElseIf AnnoConsiderato_Confronta > 0 Then
            TitoloRpt &= " - " & ConfigurazioniSoftware.DescrizioniInLingua(716) & " " & AnnoConsiderato_Confronta
        End If

        ' Archivi needs the configuration before GetByID can look up the current archive.
        GestioneArchivi.ConfigurazioniSoftware = ConfigurazioniSoftware

        ' The archive description is appended in brackets, giving "title (description)".
        TitoloRpt &= " (" & GestioneArchivi.GetByID(ConfigurazioniSoftware.CurrentArchiveID).Descrizione & ")"
        ' The field dvDetail is passed as the argument, and the table loop reads that same field.
        GeneraTabella(dvDetail)

        RaiseEvent ThreadTerminato()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' The whole workbook, holding the sheets written by earlier calls as well, is passed to
        ' ShowWorkbook on every call.
        ExcelFunctions.ShowWorkbook(Workbook, ConfigurazioniSoftware)

        RaiseEvent ElaborazioneTerminata()
    End Sub

    ''' <summary>
    ''' Writes one block per period: a month title, a header row, and one row per record with its
    ''' amounts; after the loop it writes a total row and a result row covering all records. Any
    ''' exception is caught and ignored, so the sheet keeps whatever was written before it, and
    ''' GeneraFile goes on to show the workbook.
    ''' </summary>
    Private Sub GeneraTabella(ByVal dvDetail As DataView)
        Dim ChartSourceData As String
        Dim CurrObj As SpreadsheetGear.IWorksheet

        ' These sums run across every record in the view and are not reset at a period change, so
        ' the final totals cover all periods.
        Dim ValoreEntratePeriodo As Double = 0
        Dim ValoreEntratePeriodo_Confronta As Double = 0
        Dim ValoreSpesePeriodo As Double = 0
        Dim ValoreSpesePeriodo_Confronta As Double = 0

        Try
            'Output
            CurrObj = Worksheet
            ' Row 0 holds the title, and the first month title lands at row 2 after the increments
            ' that follow.
            CurrObj.Cells(nRiga, nColonna).Value = TitoloRpt
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoTitoloRpt)
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)

            nRiga += 1

            nColonnaDati = nColonna

            ' Because the previous period starts empty, the first record always opens a new block,
            ' and no chart is drawn for it since no block comes before it.
            Dim ValorePrecedentePeriodo As String = String.Empty
            Dim ValorePrecedentePeriodo_Confronta As String = String.Empty
            Dim ValorePrecedenteCategoria As String = String.Empty

            ' Records are read from the class field dvDetail, not from the parameter.
            For Each dr As DataRowView In Me.dvDetail
                Dim CurrValoreCategoria As String = dr("Descrizione").ToString
                Dim CurrValoreDettaglio As String = dr("Descrizione2").ToString

                ' A change of Periodo closes the previous block with a chart and opens a new one.
                If ValorePrecedentePeriodo <> dr("Periodo").ToString Then
                    If StampaGrafici AndAlso ValorePrecedentePeriodo.Length > 0 Then
                        ' For example, a header at zero-based row 3 gives nRigaDati = 4, and data
                        ' on rows 4 to 7 leave nRiga at 8. The A1 rows 4:8 then cover zero-based
                        ' rows 3 to 7, from the header to the last record, spanning the label
                        ' column through the expense column of the closing period.
                        ChartSourceData = ExcelFunctions.StringaColonna(nColonnaDati) & nRigaDati.ToString & ":" & ExcelFunctions.StringaColonna(nColonnaSpese) & nRiga.ToString

                        GeneraGrafico(ChartSourceData)
                        ' Skips the row that GeneraGrafico enlarged to the chart height, so the
                        ' next month title lands below the chart.
                        nRiga += 2
                    End If

                    ValorePrecedentePeriodo = dr("Periodo").ToString
                    ValorePrecedentePeriodo_Confronta = dr("Periodo_Confronta").ToString
                    ' A comparison period that starts with "0-" means there is none; it is blanked
                    ' so that no comparison label text is built from it.
                    If ValorePrecedentePeriodo_Confronta.StartsWith("0-") Then ValorePrecedentePeriodo_Confronta = String.Empty

                    ' Leaves one blank row before each month title.
                    nRiga += 1
                    nColonna = 0
                    ' Mese is written as it stands, while the header labels below are built from
                    ' Periodo.
                    CurrObj.Cells(nRiga, nColonna).Value = dr("Mese").ToString
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoTitoloRpt)
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)

                    nRiga += 1
                    ' The Categorie header column appears only if the first record of the period
                    ' has both a category and a detail, and it moves the Dettagli header one
                    ' column to the right.
                    If CurrValoreCategoria.Length > 0 AndAlso CurrValoreDettaglio.Length > 0 Then
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Corsivo)
                        CurrObj.Cells(nRiga, nColonna).Value = ConfigurazioniSoftware.DescrizioniInLingua(880) 'Categorie
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoTitoloRpt)
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Centrato)
                        nColonna += 1
                    End If

                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Corsivo)
                    CurrObj.Cells(nRiga, nColonna).Value = ConfigurazioniSoftware.DescrizioniInLingua(729) 'Dettagli
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoTitoloRpt)
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Centrato)

                    ' With categories and details, one free column is kept before each amount
                    ' column for the category subtotal amounts. That gives income at +2 and
                    ' expenses at +4 from the label column, and the comparison income and expenses
                    ' at +6 and +8; otherwise +1, +2, +3 and +4.
                    If StampaCategorieeDettagli Then
                        nColonnaEntrate = nColonna + 2
                        nColonnaEntrate_Confronta = nColonna + 6
                    Else
                        nColonnaEntrate = nColonna + 1
                        nColonnaEntrate_Confronta = nColonna + 3
                    End If
                    If StampaCategorieeDettagli Then
                        nColonnaSpese = nColonna + 4
                        nColonnaSpese_Confronta = nColonna + 8
                    Else
                        nColonnaSpese = nColonna + 2
                        nColonnaSpese_Confronta = nColonna + 4
                    End If

                    Dim CurrPeriodoEntrate As String
                    ' Periodo is read as four year characters, a separator and a two-digit month,
                    ' where month "00" means the whole year. A value ending in "-00" gives a space
                    ' and the year; one ending in "-05" gives the name of month 5, " - " and the
                    ' year. On a shorter string, Substring(5, 2) throws, and the catch of this
                    ' method absorbs it.
                    If ValorePrecedentePeriodo.EndsWith("00") Then
                        CurrPeriodoEntrate = " " & ValorePrecedentePeriodo.Substring(0, 4)
                    Else
                        CurrPeriodoEntrate = " " & ConfigurazioniSoftware.FindMonthName(Integer.Parse(ValorePrecedentePeriodo.Substring(5, 2))) & " - " & ValorePrecedentePeriodo.Substring(0, 4)
                    End If
                    Dim CurrPeriodoSpese As String
                    ' When the comparison period is blank, CurrPeriodoSpese stays Nothing, and the
                    ' comparison headers show just the label, because & treats Nothing as an empty
                    ' string.
                    If ValorePrecedentePeriodo_Confronta.EndsWith("00") Then
                        CurrPeriodoSpese = " " & ValorePrecedentePeriodo_Confronta.Substring(0, 4)
                    Else
                        If ValorePrecedentePeriodo_Confronta.Length > 0 Then CurrPeriodoSpese = " " & ConfigurazioniSoftware.FindMonthName(Integer.Parse(ValorePrecedentePeriodo_Confronta.Substring(5, 2))) & " - " & ValorePrecedentePeriodo_Confronta.Substring(0, 4)
                    End If

                    'Entrate
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate), Excel.ExcelEnum.tFormat.Corsivo)
                    ' The header label is the localized text followed by the period text.
                    CurrObj.Cells(nRiga, nColonnaEntrate).Value = ConfigurazioniSoftware.DescrizioniInLingua(723) & CurrPeriodoEntrate 'Entrate
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate), Excel.ExcelEnum.tFormat.FormatoTitoloRpt)
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate), Excel.ExcelEnum.tFormat.Grassetto)
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate), Excel.ExcelEnum.tFormat.Centrato)

                    'Spese
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese), Excel.ExcelEnum.tFormat.Corsivo)
                    ' The expense header also takes its period text from CurrPeriodoEntrate, so
                    ' both current headers name the same period.
                    CurrObj.Cells(nRiga, nColonnaSpese).Value = ConfigurazioniSoftware.DescrizioniInLingua(722) & CurrPeriodoEntrate 'Spese
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese), Excel.ExcelEnum.tFormat.FormatoTitoloRpt)
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese), Excel.ExcelEnum.tFormat.Grassetto)
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese), Excel.ExcelEnum.tFormat.Centrato)

                    ' The percentage change is one column right of the comparison expenses.
                    If bDifferenza Then
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate_Confronta), Excel.ExcelEnum.tFormat.Corsivo)
                        ' The comparison headers use the comparison period text held in
                        ' CurrPeriodoSpese.
                        CurrObj.Cells(nRiga, nColonnaEntrate_Confronta).Value = ConfigurazioniSoftware.DescrizioniInLingua(723) & CurrPeriodoSpese 'Entrate
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate_Confronta), Excel.ExcelEnum.tFormat.FormatoTitoloRpt)
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate_Confronta), Excel.ExcelEnum.tFormat.Grassetto)
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate_Confronta), Excel.ExcelEnum.tFormat.Centrato)

                        'Spese
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese_Confronta), Excel.ExcelEnum.tFormat.Corsivo)
                        CurrObj.Cells(nRiga, nColonnaSpese_Confronta).Value = ConfigurazioniSoftware.DescrizioniInLingua(722) & CurrPeriodoSpese 'Spese
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese_Confronta), Excel.ExcelEnum.tFormat.FormatoTitoloRpt)
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese_Confronta), Excel.ExcelEnum.tFormat.Grassetto)
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese_Confronta), Excel.ExcelEnum.tFormat.Centrato)

                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese_Confronta + 1), Excel.ExcelEnum.tFormat.Corsivo)
                        CurrObj.Cells(nRiga, nColonnaSpese_Confronta + 1).Value = ConfigurazioniSoftware.DescrizioniInLingua(717) 'Var %
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese_Confronta + 1), Excel.ExcelEnum.tFormat.FormatoTitoloRpt)
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese_Confronta + 1), Excel.ExcelEnum.tFormat.Grassetto)
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese_Confronta + 1), Excel.ExcelEnum.tFormat.Centrato)
                    End If

                    ' nRigaDati marks the first record row of this block, which the chart ranges
                    ' and the final title merge build on.
                    nRiga += 1
                    nRigaDati = nRiga
                End If

                ' DirectCast does no conversion, so these columns must hold boxed Double values;
                ' any other type, DBNull included, throws InvalidCastException, which ends the
                ' table through the catch.
                Dim Importo As Double = DirectCast(dr("Consuntivo"), Double)
                Dim Importo_Confronta As Double = DirectCast(dr("Consuntivo_Confronta"), Double)

                ' A record whose current and comparison amounts are both zero gets no label and no
                ' current amount, but its row is still used.
                If Importo <> 0 OrElse Importo_Confronta <> 0 Then
                    nColonna = nColonnaDati
                    ' A detail equal to the marker string marks a category line: the detail is
                    ' blanked, and the category is written at the label column. A normal detail
                    ' that comes with a category blanks the category and indents the detail by one
                    ' column, so each record shows only one label.
                    If CurrValoreDettaglio.Length > 0 Then
                        If CurrValoreDettaglio = "##@@##@@" Then
                            CurrValoreDettaglio = String.Empty
                        ElseIf CurrValoreCategoria.Length > 0 Then
                            CurrValoreCategoria = String.Empty
                            nColonna += 1
                        End If
                    End If
                    If CurrValoreCategoria.Length > 0 Then
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Corsivo)
                        CurrObj.Cells(nRiga, nColonna).Value = CurrValoreCategoria 'Spese/Entrate
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Sottolineato)
                        nColonna += 1
                    End If

                    If CurrValoreDettaglio.Length > 0 Then
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Corsivo)
                        CurrObj.Cells(nRiga, nColonna).Value = CurrValoreDettaglio 'Spese/Entrate
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Sottolineato)
                        nColonna += 1
                    End If

                    ' IDTipo "E" goes to the income columns; any other value goes to the expense
                    ' columns.
                    If dr("IDTipo").ToString = "E" Then
                        ' With StampaCategorieeDettagli set, a record with no detail (marker rows
                        ' included, since they were blanked above) is written one column left of
                        ' the amount column and is not summed. For example, with the header label
                        ' at column 1, income sits at column 3 and a category line at column 2.
                        ' Without the flag, such records land in the amount column and count
                        ' toward the totals.
                        If (StampaCategorieeDettagli AndAlso (CurrValoreDettaglio.Length = 0 OrElse CurrValoreDettaglio = "##@@##@@")) OrElse CurrValoreDettaglio = "##@@##@@" Then
                            nColonna = nColonnaEntrate - 1
                        Else
                            nColonna = nColonnaEntrate
                            ValoreEntratePeriodo += Importo 'Entrate

                        End If
                        ' Colours are built from ARGB integers stored in the options.
                        CurrObj.Cells(nRiga, nColonna).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreTesto, Integer))
                        CurrObj.Cells(nRiga, nColonna).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreSfondo, Integer))
                    Else
                        If (StampaCategorieeDettagli AndAlso (CurrValoreDettaglio.Length = 0 OrElse CurrValoreDettaglio = "##@@##@@")) OrElse CurrValoreDettaglio = "##@@##@@" Then
                            nColonna = nColonnaSpese - 1
                        Else
                            nColonna = nColonnaSpese
                            ValoreSpesePeriodo += Importo 'Spese
                        End If
                        CurrObj.Cells(nRiga, nColonna).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreTesto, Integer))
                        CurrObj.Cells(nRiga, nColonna).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreSfondo, Integer))
                    End If

                    CurrObj.Cells(nRiga, nColonna).NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
                    CurrObj.Cells(nRiga, nColonna).Value = Importo
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoNumerico)
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Bordo)
                End If

                ' While comparing, the comparison amount is written for every record, including
                ' ones skipped above because both amounts were zero.
                If bDifferenza Then
                    If dr("IDTipo").ToString = "E" Then
                        ' Uses the same placement rule as the current amount, applied to the
                        ' comparison columns.
                        If (StampaCategorieeDettagli AndAlso (CurrValoreDettaglio.Length = 0 OrElse CurrValoreDettaglio = "##@@##@@")) OrElse CurrValoreDettaglio = "##@@##@@" Then
                            nColonna = nColonnaEntrate_Confronta - 1
                        Else
                            nColonna = nColonnaEntrate_Confronta
                            ValoreEntratePeriodo_Confronta += Importo_Confronta 'Entrate

                        End If
                        CurrObj.Cells(nRiga, nColonna).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreTesto, Integer))
                        CurrObj.Cells(nRiga, nColonna).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreSfondo, Integer))
                    Else
                        If (StampaCategorieeDettagli AndAlso (CurrValoreDettaglio.Length = 0 OrElse CurrValoreDettaglio = "##@@##@@")) OrElse CurrValoreDettaglio = "##@@##@@" Then
                            nColonna = nColonnaSpese_Confronta - 1
                        Else
                            nColonna = nColonnaSpese_Confronta
                            ValoreSpesePeriodo_Confronta += Importo_Confronta 'Spese
                        End If
                        CurrObj.Cells(nRiga, nColonna).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreTesto, Integer))
                        CurrObj.Cells(nRiga, nColonna).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreSfondo, Integer))
                    End If

                    CurrObj.Cells(nRiga, nColonna).NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
                    CurrObj.Cells(nRiga, nColonna).Value = Importo_Confronta
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoNumerico)
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Bordo)


                    ' Equal amounts, both zero included, leave the percentage cell empty.
                    If Importo <> Importo_Confronta Then
                        Dim Variazione As Double = 0
                        ' A zero current amount gives -1, shown as -100.00%, and a zero comparison
                        ' amount gives 1, shown as 100.00%.
                        If Importo = 0 Then
                            Variazione = -1
                        ElseIf Importo_Confronta = 0 Then
                            Variazione = 1
                        Else
                            ' Every branch here works out to (Importo - Importo_Confronta) /
                            ' Importo_Confronta, whatever IDTipo is. For example, 120 against 100
                            ' gives 0.2; 80 against 100 starts from 0, subtracts 0.2, and gives
                            ' -0.2.
                            If (Importo > Importo_Confronta) Then
                                If dr("IDTipo").ToString = "E" Then
                                    Variazione = (Importo - Importo_Confronta) / Importo_Confronta
                                Else
                                    Variazione = (Importo - Importo_Confronta) / Importo_Confronta
                                End If
                            Else
                                If dr("IDTipo").ToString = "E" Then Variazione -= (Importo_Confronta - Importo) / Importo_Confronta Else Variazione -= (Importo_Confronta - Importo) / Importo_Confronta
                            End If
                        End If

                        ' The value is a fraction under the "0.00%" format, so 0.2 shows as
                        ' 20.00%, in the column under the Var % header.
                        nColonna = nColonnaSpese_Confronta + 1
                        CurrObj.Cells(nRiga, nColonna).NumberFormat = FormatoPercentuale
                        CurrObj.Cells(nRiga, nColonna).Value() = Variazione
                        ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoNumerico)
                    End If
                End If

                ' The row advances for every record, whether or not anything was written on it.
                nRiga += 1
            Next

            'Intestazione e Totali
            Dim MyRange As SpreadsheetGear.IRange = CurrObj.Range(ExcelFunctions.StringaColonna(nColonnaDati) & (nRigaDati - 1).ToString & ":" & ExcelFunctions.StringaColonna(nColonna) & (nRigaDati - 1).ToString)
            ' Zero-based row nRigaDati - 2 is the month title row of the last period, and as an A1
            ' number it reads nRigaDati - 1. The merge runs from the label column to the column
            ' nColonna holds after the loop, which is the last column written for the final
            ' record.
            MyRange.Merge()


            'adatta le colonne al contenuto
            CurrObj.UsedRange.Columns.AutoFit()
            ' AutoFit runs before the total and result rows exist, so their widths are not
            ' counted; every used column is then kept at least 10 wide.
            For Each rColumns As SpreadsheetGear.IRange In CurrObj.UsedRange.Columns
                If rColumns.ColumnWidth < 10 Then rColumns.ColumnWidth = 10
            Next

            ' The totals row sits directly below the last record row.
            nColonna = nColonnaDati
            CurrObj.Cells(nRiga, nColonna).Value = ConfigurazioniSoftware.DescrizioniInLingua(724) '"Totale periodo"
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Sottolineato)
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.DestraOrizzontale)
            ' The totals use the amount columns computed at the last period header.
            CurrObj.Cells(nRiga, nColonnaEntrate).NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
            CurrObj.Cells(nRiga, nColonnaEntrate).Value = ValoreEntratePeriodo
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate), Excel.ExcelEnum.tFormat.FormatoNumerico)
            CurrObj.Cells(nRiga, nColonnaEntrate).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreTesto, Integer))
            CurrObj.Cells(nRiga, nColonnaEntrate).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreSfondo, Integer))
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate), Excel.ExcelEnum.tFormat.Grassetto)
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate), Excel.ExcelEnum.tFormat.Bordo)
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaEntrate), Excel.ExcelEnum.tFormat.DestraOrizzontale)
            CurrObj.Cells(nRiga, nColonnaSpese).NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
            CurrObj.Cells(nRiga, nColonnaSpese).Value = ValoreSpesePeriodo
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese), Excel.ExcelEnum.tFormat.FormatoNumerico)
            CurrObj.Cells(nRiga, nColonnaSpese).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreTesto, Integer))
            CurrObj.Cells(nRiga, nColonnaSpese).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreSfondo, Integer))
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese), Excel.ExcelEnum.tFormat.Grassetto)
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese), Excel.ExcelEnum.tFormat.Bordo)
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonnaSpese), Excel.ExcelEnum.tFormat.DestraOrizzontale)
            ' The comparison totals go under the comparison income and expense columns.
            If bDifferenza Then
                nColonna = nColonnaEntrate_Confronta
                CurrObj.Cells(nRiga, nColonna).NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
                CurrObj.Cells(nRiga, nColonna).Value = ValoreEntratePeriodo_Confronta
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoNumerico)
                CurrObj.Cells(nRiga, nColonna).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreTesto, Integer))
                CurrObj.Cells(nRiga, nColonna).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreSfondo, Integer))
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Bordo)
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.DestraOrizzontale)
                nColonna = nColonnaSpese_Confronta
                CurrObj.Cells(nRiga, nColonna).NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
                CurrObj.Cells(nRiga, nColonna).Value = ValoreSpesePeriodo_Confronta
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoNumerico)
                CurrObj.Cells(nRiga, nColonna).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreTesto, Integer))
                CurrObj.Cells(nRiga, nColonna).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreSfondo, Integer))
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Bordo)
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.DestraOrizzontale)
            End If
            ' Moves the cursor back to the label column for the result row.
            nColonna = nColonnaDati

            ' Leaves one empty row between the totals and the result.
            nRiga += 2
            CurrObj.Cells(nRiga, nColonna).Value = ConfigurazioniSoftware.DescrizioniInLingua(728) '"Risultato"
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Sottolineato)
            ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)
            ' The result is the sum of both totals. It goes under income when the income total is
            ' larger and under expenses otherwise, ties included; for example, totals of 500 and
            ' -300 put 200 under income.
            If ValoreEntratePeriodo > ValoreSpesePeriodo Then
                nColonna = nColonnaEntrate
                CurrObj.Cells(nRiga, nColonna).NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoNumerico)
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)
                CurrObj.Cells(nRiga, nColonna).Value = ValoreEntratePeriodo + ValoreSpesePeriodo
                CurrObj.Cells(nRiga, nColonna).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreTesto, Integer))
                CurrObj.Cells(nRiga, nColonna).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreSfondo, Integer))
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Bordo)
                nColonna += 1
            Else
                nColonna = nColonnaSpese
                CurrObj.Cells(nRiga, nColonna).NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoNumerico)
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)
                CurrObj.Cells(nRiga, nColonna).Value = ValoreSpesePeriodo + ValoreEntratePeriodo
                CurrObj.Cells(nRiga, nColonna).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreTesto, Integer))
                CurrObj.Cells(nRiga, nColonna).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreSfondo, Integer))
                ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Bordo)
            End If

            If bDifferenza Then
                ' The comparison result sits under the comparison income or expense column.
                If ValoreEntratePeriodo_Confronta > ValoreSpesePeriodo_Confronta Then
                    nColonna = nColonnaEntrate_Confronta
                    CurrObj.Cells(nRiga, nColonna).NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoNumerico)
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)
                    CurrObj.Cells(nRiga, nColonna).Value = ValoreEntratePeriodo_Confronta + ValoreSpesePeriodo_Confronta
                    CurrObj.Cells(nRiga, nColonna).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreTesto, Integer))
                    CurrObj.Cells(nRiga, nColonna).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.EntrateColoreSfondo, Integer))
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Bordo)
                    nColonna += 1
                Else
                    nColonna = nColonnaSpese_Confronta
                    CurrObj.Cells(nRiga, nColonna).NumberFormat = ConfigurazioniSoftware.GetFormatoNumeri()
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.FormatoNumerico)
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Grassetto)
                    CurrObj.Cells(nRiga, nColonna).Value = ValoreSpesePeriodo_Confronta + ValoreEntratePeriodo_Confronta
                    CurrObj.Cells(nRiga, nColonna).Font.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreTesto, Integer))
                    CurrObj.Cells(nRiga, nColonna).Interior.Color = Drawing.Color.FromArgb(CType(ConfigurazioniSoftware.CurrentOptions.SpeseColoreSfondo, Integer))
                    ExcelFunctions.FormatCell(CurrObj.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Bordo)
                End If
            End If

            If StampaGrafici Then
                ' The result row is nRiga, so A1 row nRiga - 2 ends the range on the last data
                ' row, before the totals.
                ChartSourceData = ExcelFunctions.StringaColonna(nColonnaDati) & nRigaDati.ToString & ":" & ExcelFunctions.StringaColonna(nColonnaSpese) & (nRiga - 2).ToString

                ' This chart covers the label, income and expense columns of the last period, not
                ' the comparison columns.
                GeneraGrafico(ChartSourceData)
            End If

            CurrObj = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds a chart below row nRiga, using the given A1 range as its data; it draws on the sheet
    ''' chosen by GeneraFile and leaves moving nRiga to the caller.
    ''' </summary>
    Private Sub GeneraGrafico(ByVal ChartSourceData As String)
        With Worksheet
            Dim windowInfo = .WindowInfo
            ' The left edge is column 0 and the top edge is row nRiga + 1, both converted to
            ' points.
            Dim left As Double = windowInfo.ColumnToPoints(0)
            Dim top As Double = windowInfo.RowToPoints(nRiga + 1)
            ' The width is the offset in points of the column just past the used range, so when
            ' the used range starts at column 0, the chart spans every used column.
            Dim width As Double = windowInfo.ColumnToPoints(.UsedRange.Columns.ColumnCount)
            ' The height is fifteen times the offset of row 1, which is fifteen times the height
            ' of row 0.
            Dim height As Double = windowInfo.RowToPoints(1) * 15
            ' Row nRiga + 2 gets the chart height to make room in the grid; the chart starts at
            ' row nRiga + 1 and ends inside this row, and the caller's next text lands at nRiga +
            ' 3 or later.
            .Range(nRiga + 2, 0).RowHeight = height

            Dim shapeChart As SpreadsheetGear.Shapes.IShape = .Shapes.AddChart(left, top, width, height)

            ' RowCol.Columns plots each column of the range as one series.
            shapeChart.Chart.SetSourceData(Worksheet.Range(ChartSourceData), SpreadsheetGear.Charts.RowCol.Columns)
            ' Axis titles, the legend and the chart title are all turned off.
            shapeChart.Chart.Axes(SpreadsheetGear.Charts.AxisType.Value).HasTitle = False
            shapeChart.Chart.Axes(SpreadsheetGear.Charts.AxisType.Category).HasTitle = False
            shapeChart.Chart.HasLegend = False
            shapeChart.Chart.HasTitle = False
        End With
    End Sub

    ''' <summary>
    ''' Created together with the instance; GeneraFile sets its configuration before every lookup.
    ''' </summary>
    Private GestioneArchivi As New Archivi

End Class
