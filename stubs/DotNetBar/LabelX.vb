' Stand-in for DevComponents.DotNetBar (not served by any registry): only the types the program
' calls. LabelX is a Label that paints its own background, border and text from BackgroundStyle.

Public Enum eStyleTextAlignment
    Near
    Center
    Far
End Enum

''' <summary>
''' This stub has only None and Solid; DotNetBar's eStyleBorderType also offers other kinds of
''' border.
''' </summary>
Public Enum eStyleBorderType
    None
    Solid
End Enum

''' <summary>
''' The look of a LabelX; every change repaints the label that owns it.
''' </summary>
Public Class ElementStyle
    Friend Owner As Control
    Private _TextAlignment As eStyleTextAlignment = eStyleTextAlignment.Near
    Private _Border As eStyleBorderType = eStyleBorderType.None
    Private _TextColor As Color = SystemColors.ControlText
    Private _BackColor As Color = Color.Empty

    Public Property TextAlignment() As eStyleTextAlignment
        Get
            Return _TextAlignment
        End Get
        Set(ByVal value As eStyleTextAlignment)
            _TextAlignment = value
            Owner?.Invalidate()
        End Set
    End Property

    Public Property Border() As eStyleBorderType
        Get
            Return _Border
        End Get
        Set(ByVal value As eStyleBorderType)
            _Border = value
            Owner?.Invalidate()
        End Set
    End Property

    Public Property TextColor() As Color
        Get
            Return _TextColor
        End Get
        Set(ByVal value As Color)
            _TextColor = value
            Owner?.Invalidate()
        End Set
    End Property

    Public Property BackColor() As Color
        Get
            Return _BackColor
        End Get
        Set(ByVal value As Color)
            _BackColor = value
            Owner?.Invalidate()
        End Set
    End Property
End Class

Public Class LabelX
    Inherits Label

    Public ReadOnly BackgroundStyle As New ElementStyle

    Public Sub New()
        BackgroundStyle.Owner = Me
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim Area As Rectangle = ClientRectangle
        If Not BackgroundStyle.BackColor.IsEmpty Then
            Using Pennello As New SolidBrush(BackgroundStyle.BackColor)
                e.Graphics.FillRectangle(Pennello, Area)
            End Using
        End If
        If BackgroundStyle.Border = eStyleBorderType.Solid Then
            e.Graphics.DrawRectangle(SystemPens.ControlDark, 0, 0, Area.Width - 1, Area.Height - 1)
        End If
        Dim Allineamento As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine
        Select Case BackgroundStyle.TextAlignment
            Case eStyleTextAlignment.Center
                Allineamento = Allineamento Or TextFormatFlags.HorizontalCenter
            Case eStyleTextAlignment.Far
                Allineamento = Allineamento Or TextFormatFlags.Right
        End Select
        TextRenderer.DrawText(e.Graphics, Text, Font, Area, BackgroundStyle.TextColor, Allineamento)
    End Sub
End Class
