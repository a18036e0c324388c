''' <summary>
''' Where a control sits in its panel and which language text it shows; ConfigurazioneStandardOggetti
''' reads it. A column of 0 leaves the control's Left to the form.
''' </summary>
Public Interface IPosizione
    ''' <summary>
    ''' Rows are laid out by ascending value and need not be consecutive: rows 2 and 5 become the
    ''' first and second row. Each row is as tall as its tallest control, and shorter controls are
    ''' centred vertically in it.
    ''' </summary>
    Property PosizioneRiga As Integer
    ''' <summary>
    ''' Columns above 0 are placed in ascending order and need not be consecutive: 1, 3 and 7 become
    ''' three columns side by side. Each column starts at least one gap after the widest control of
    ''' the column before it.
    ''' </summary>
    Property PosizioneColonna As Integer
    ''' <summary>
    ''' Only a value above 0 replaces Text. An index missing from the language file gives an empty
    ''' text, because DescrizioniInLingua returns String.Empty.
    ''' </summary>
    Property IndiceDescrizione As Integer
End Interface

Public Class MyForm
    Inherits Form
End Class

Public Class MyPanel
    Inherits Panel
    ''' <summary>
    ''' Panels with the same value get the same Top. Rows are stacked in ascending order under the
    ''' toolbar, each as tall as its tallest panel. MyPanel does not implement IPosizione, so
    ''' DisponiPannello never moves a panel placed inside another panel.
    ''' </summary>
    Public Property PosizioneRiga As Integer

    Public Sub New()
        BorderStyle = BorderStyle.FixedSingle
    End Sub
End Class

Public Class MyLabel
    Inherits DevComponents.DotNetBar.LabelX
    Implements IPosizione
    Public Property PosizioneRiga As Integer Implements IPosizione.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IPosizione.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IPosizione.IndiceDescrizione

    Public Sub New(ByVal Stile As Integer)
        ' With AutoSize, the size follows the text, and DisponiPannello reads Width and Height
        ' after it has set the language text.
        AutoSize = True
    End Sub
End Class

Public Class MyComboBox
    Inherits ComboBox
    Implements IPosizione
    Public Property PosizioneRiga As Integer Implements IPosizione.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IPosizione.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IPosizione.IndiceDescrizione

    Public Sub New(ByVal Stile As Integer)
    End Sub

    ''' <summary>
    ''' The longest text that can be typed in.
    ''' </summary>
    Public Sub Definisci_MaxLenght(ByVal Lunghezza As Integer)
        ' A value of 0 means no limit, as with ComboBox.MaxLength.
        MaxLength = Lunghezza
    End Sub
End Class

Public Class MyButton
    Inherits Button
    Implements IPosizione
    Public Property PosizioneRiga As Integer Implements IPosizione.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IPosizione.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IPosizione.IndiceDescrizione

    Public Sub New(ByVal Stile As Integer)
        AutoSize = True
    End Sub
End Class

Public Class MyCheckBox
    Inherits CheckBox
    Implements IPosizione
    Public Property PosizioneRiga As Integer Implements IPosizione.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IPosizione.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IPosizione.IndiceDescrizione

    Public Sub New()
        AutoSize = True
    End Sub
End Class

Public Class MyRadioButton
    Inherits RadioButton
    Implements IPosizione
    Public Property PosizioneRiga As Integer Implements IPosizione.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IPosizione.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IPosizione.IndiceDescrizione

    Public Sub New()
        AutoSize = True
    End Sub
End Class

''' <summary>
''' Toolbar across the top of the form: the buttons from the left, and on the right a label that
''' shows the tooltip text of the button under the mouse.
''' </summary>
Public Class MyBubbleBar
    Inherits Panel
    Public ReadOnly MenuBarTab As New MyBubbleBarTab
    Public ReadOnly ToolTip As New Label

    Public Sub New()
        Dock = DockStyle.Top
        ' 44 pixels hold the 40-pixel buttons. ConfigurazioneStandardOggetti reads this Height to
        ' start the first row of panels below the bar.
        Height = 44
        ToolTip.Width = 250
        ToolTip.TextAlign = ContentAlignment.MiddleLeft
        MenuBarTab.Dock = DockStyle.Fill
        Controls.Add(ToolTip)
        Controls.Add(MenuBarTab)
    End Sub
End Class

Public Class MyBubbleBarTab
    Inherits FlowLayoutPanel

    ''' <summary>
    ''' This is the same collection as Controls, so adding a button here runs OnControlAdded.
    ''' </summary>
    Public ReadOnly Property Buttons() As ControlCollection
        Get
            Return Controls
        End Get
    End Property

    Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        ' Every control added to the tab must be a MyBubbleBarButton, or this cast throws
        ' InvalidCastException.
        Dim Pulsante As MyBubbleBarButton = DirectCast(e.Control, MyBubbleBarButton)
        ' Parent and TooltipText are read when the mouse moves, not when the button is added. By
        ' then the tab must sit inside a MyBubbleBar, and later changes to TooltipText are shown.
        AddHandler Pulsante.MouseEnter, Sub() DirectCast(Parent, MyBubbleBar).ToolTip.Text = Pulsante.TooltipText
        AddHandler Pulsante.MouseLeave, Sub() DirectCast(Parent, MyBubbleBar).ToolTip.Text = String.Empty
    End Sub
End Class

Public Class MyBubbleBarButton
    Inherits Button
    ''' <summary>
    ''' The empty default means hovering a button that has no text leaves the label blank.
    ''' </summary>
    Public Property TooltipText As String = String.Empty

    Public Sub New()
        Size = New Size(40, 40)
    End Sub
End Class
