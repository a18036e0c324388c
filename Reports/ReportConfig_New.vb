''' <summary>
''' The report of the rows of dvDetails on a PrintDocument named ReportName: the title, a heading at
''' each change of Periodo, then a line a row. Video shows it in a preview filling the window;
''' Printer prints it on the default printer and closes.
''' </summary>
Public Class ReportConfig_New
    Inherits Form

    ''' <summary>
    ''' Video builds a preview control in OnLoad. Printer prints in OnShown and closes the form.
    ''' </summary>
    Public Enum valTipoDiStampa
        Video
        Printer
    End Enum

    Public Property ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware
    Public Property ReportName As String
    ''' <summary>
    ''' A value of 0 means the whole year: the title uses text 714 and no month name.
    ''' </summary>
    Public Property MeseConsiderato As Integer
    ''' <summary>
    ''' Above 0, the title names a month to compare; otherwise AnnoConfronta alone gives a year
    ''' comparison. PrintPage adds the second amount column only when AnnoConfronta is above 0.
    ''' </summary>
    Public Property MeseConfronta As Integer
    Public Property AnnoConsiderato As Integer
    Public Property AnnoConfronta As Integer
    ''' <summary>
    ''' Columns read: Periodo, Periodo_Confronta, Mese, Tipo, Descrizione, Descrizione2, Consuntivo
    ''' and Consuntivo_Confronta.
    ''' </summary>
    Public Property dvDetails As DataView
    Public Property TipoDiStampa As valTipoDiStampa

    ''' <summary>
    ''' The preview and the print job share this one document, and its BeginPrint and PrintPage
    ''' handlers hold the paging state.
    ''' </summary>
    Private WithEvents Documento As New PrintDocument
    Private Titolo As String
    ''' <summary>
    ''' RigaCorrente and PeriodoCorrente carry position across PrintPage calls. BeginPrint resets
    ''' them, so each preview render or print starts again at row 0 with no period open.
    ''' </summary>
    Private RigaCorrente As Integer
    Private PeriodoCorrente As String

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If MeseConsiderato > 0 Then
            Titolo = ConfigurazioniSoftware.DescrizioniInLingua(713) & " " & ConfigurazioniSoftware.FindMonthName(MeseConsiderato) & " - " & AnnoConsiderato
        Else
            Titolo = ConfigurazioniSoftware.DescrizioniInLingua(714) & " " & AnnoConsiderato
        End If
        If MeseConfronta > 0 Then
            Titolo &= " - " & ConfigurazioniSoftware.DescrizioniInLingua(715) & " " & ConfigurazioniSoftware.FindMonthName(MeseConfronta) & " - " & AnnoConfronta
        ElseIf AnnoConfronta > 0 Then
            Titolo &= " - " & ConfigurazioniSoftware.DescrizioniInLingua(716) & " " & AnnoConfronta
        End If
        ' GetByID reads Archivi.xml again. The current archive must be listed there, because a
        ' missing ID gives Nothing and reading Descrizione then throws.
        Titolo &= " (" & New Configurazioni.Archivi With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.GetByID(ConfigurazioniSoftware.CurrentArchiveID).Descrizione & ")"

        Text = Titolo
        Documento.DocumentName = ReportName
        If TipoDiStampa = valTipoDiStampa.Video Then
            StartPosition = FormStartPosition.Manual
            ' The form fills the primary screen's working area, and the preview's Zoom of 1 shows
            ' the page at full size.
            Bounds = Screen.PrimaryScreen.WorkingArea
            Controls.Add(New PrintPreviewControl With {.Dock = DockStyle.Fill, .Document = Documento, .Zoom = 1})
        End If
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        If TipoDiStampa = valTipoDiStampa.Printer Then
            ' Print runs the whole print job before returning, so Close only comes after every
            ' page has been sent.
            Documento.Print()
            Close()
        End If
    End Sub

    Private Sub Documento_BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs) Handles Documento.BeginPrint
        RigaCorrente = 0
        PeriodoCorrente = Nothing
    End Sub

    ''' <summary>
    ''' Writes rows from RigaCorrente until the page is full; a new period needs room for its
    ''' heading and one row.
    ''' </summary>
    Private Sub Documento_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs) Handles Documento.PrintPage
        ' Mono draws on a printer page in points rather than hundredths of an inch: scaled back.
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Not Documento.PrintController.IsPreview Then e.Graphics.ScaleTransform(0.72F, 0.72F)
        Dim Area As Rectangle = e.MarginBounds
        Dim Confronto As Boolean = AnnoConfronta > 0
        ' Example: with margins Left 100 and Width 650, amounts are right-aligned at 620 and
        ' comparison amounts at 750. Without a comparison, amounts end at 750.
        Dim ColonnaImporto As Single = Area.Left + Area.Width * If(Confronto, 0.8F, 1.0F)
        Dim Destra As New StringFormat With {.Alignment = StringAlignment.Far}
        Using Carattere As New Font(Font.FontFamily, 9), Grassetto As New Font(Font.FontFamily, 10, FontStyle.Bold)
            ' One line height, from the bold font, is used for both headings and rows, so every
            ' line advances by the same amount.
            Dim Altezza As Single = Grassetto.GetHeight(e.Graphics) * 1.2F
            Dim y As Single = Area.Top
            ' RigaCorrente is 0 only before any row is drawn, so the title appears on the first
            ' page only.
            If RigaCorrente = 0 Then
                e.Graphics.DrawString(Titolo, Grassetto, Brushes.Black, Area.Left, y)
                y += Altezza * 2
            End If
            Do While RigaCorrente < dvDetails.Count
                Dim Riga As DataRowView = dvDetails(RigaCorrente)
                Dim NuovoPeriodo As Boolean = Riga("Periodo").ToString <> PeriodoCorrente
                ' A new period needs three lines: a gap, its heading and a first row. With Altezza
                ' 20, y 960 and Bottom 1000, a new period breaks the page (1020 > 1000), but a row
                ' of the same period fits (980).
                If y + Altezza * If(NuovoPeriodo, 3, 1) > Area.Bottom Then
                    ' RigaCorrente is not advanced, so the next page resumes at this row.
                    ' PeriodoCorrente is still unchanged, so the heading is drawn there. A period
                    ' already under way is not given its heading again.
                    e.HasMorePages = True
                    Return
                End If
                If NuovoPeriodo Then
                    PeriodoCorrente = Riga("Periodo").ToString
                    y += Altezza
                    e.Graphics.DrawString(Riga("Mese").ToString, Grassetto, Brushes.Black, Area.Left, y)
                    e.Graphics.DrawString(NomePeriodo(PeriodoCorrente), Grassetto, Brushes.Black, ColonnaImporto, y, Destra)
                    If Confronto Then e.Graphics.DrawString(NomePeriodo(Riga("Periodo_Confronta").ToString), Grassetto, Brushes.Black, Area.Right, y, Destra)
                    y += Altezza
                End If
                Dim Dettaglio As String = Riga("Descrizione2").ToString
                ' A row whose Descrizione2 equals this marker prints nothing in the detail column.
                If Dettaglio = "##@@##@@" Then Dettaglio = String.Empty
                e.Graphics.DrawString(Riga("Tipo").ToString, Carattere, Brushes.Black, Area.Left, y)
                ' Text columns start at 0%, 12% and 38% of the margin width; the amounts come
                ' after them.
                e.Graphics.DrawString(Riga("Descrizione").ToString, Carattere, Brushes.Black, Area.Left + Area.Width * 0.12F, y)
                e.Graphics.DrawString(Dettaglio, Carattere, Brushes.Black, Area.Left + Area.Width * 0.38F, y)
                ' GetFormatoNumeri gives "#,##0.00", so 1234.5 prints as 1,234.50 with the current
                ' culture's separators.
                e.Graphics.DrawString(CDbl(Riga("Consuntivo")).ToString(ConfigurazioniSoftware.GetFormatoNumeri), Carattere, Brushes.Black, ColonnaImporto, y, Destra)
                If Confronto Then e.Graphics.DrawString(CDbl(Riga("Consuntivo_Confronta")).ToString(ConfigurazioniSoftware.GetFormatoNumeri), Carattere, Brushes.Black, Area.Right, y, Destra)
                y += Altezza
                RigaCorrente += 1
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' "2024-00" is the year 2024, "2024-04" is April - 2024.
    ''' </summary>
    Private Function NomePeriodo(ByVal Periodo As String) As String
        If Periodo.EndsWith("-00") Then Return Periodo.Substring(0, 4)
        ' The period must be a four-digit year, a dash and a two-digit month. Characters 5 and 6
        ' give the month, and a month outside 1 to 12 makes FindMonthName throw.
        Return ConfigurazioniSoftware.FindMonthName(Integer.Parse(Periodo.Substring(5, 2))) & " - " & Periodo.Substring(0, 4)
    End Function
End Class
