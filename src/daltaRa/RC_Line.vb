#Region " Imports "

Imports System.Drawing.Drawing2D
Imports System.ComponentModel

#End Region

Partial Public Class RC_Line
  Inherits Control
  Implements ICloneable

#Region " Public Method "

  Public Function Clone() As Object Implements System.ICloneable.Clone

    Return Me.MemberwiseClone

  End Function

#End Region

#Region " Construction - Destruction "

  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

    Me.SetStyle( _
     ControlStyles.UserPaint Or _
     ControlStyles.ResizeRedraw Or _
     ControlStyles.SupportsTransparentBackColor Or _
     ControlStyles.AllPaintingInWmPaint Or _
     ControlStyles.DoubleBuffer, True)
    ' This height lasts only until the first paint resets it to LineWidth.
    Me.Size = New Size(90, 3)
    ' OnPaint never reads ForeColor; the line is drawn with Color.
    Me.ForeColor = Color.White
    Me.BackColor = Color.Transparent


  End Sub

#End Region

#Region " Property "
  ''' <summary>
  ''' Transparent by default, so no line shows until Color is set.
  ''' </summary>
  Private _Color As System.Drawing.Color = Color.Transparent
  Private Authlock As Boolean
  Private ButtonArea As RectangleF

  Public Property Color() As Drawing.Color
    Get
      Return Me._Color
    End Get
    Set(ByVal Value As Drawing.Color)

      Me._Color = Value
      Invalidate()

    End Set
  End Property

  Private _LineWidth As Integer = 1
  Public Property LineWidth() As Integer
    Get
      Return Me._LineWidth
    End Get
    Set(ByVal Value As Integer)

      Me._LineWidth = Value
      ' The repaint also reapplies the size, since OnPaint sets it.
      Invalidate()

    End Set
  End Property

  Enum Line_Direction
    Horizontal = 0
    Vertical = 1
  End Enum

  Private _LineDirection As Line_Direction = Line_Direction.Horizontal
  <Category("Appearance Button"), _
        Description("The direction of the highlight line")> _
  Public Property LineDirection() As Line_Direction
    Get
      Return Me._LineDirection
    End Get
    Set(ByVal Value As Line_Direction)

      Me._LineDirection = Value
      Invalidate()

    End Set
  End Property

#End Region

#Region " Overriden Methods "

  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

    e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

    ' Set the transparent.
    BackColor = Drawing.Color.Transparent

    ' Draw Line
    Dim penstyle As Pen = New Drawing.Pen(Me._Color, Me._LineWidth)
    Dim half As Single = Me._LineWidth / 2.0F
    If LineDirection = Line_Direction.Horizontal Then
      e.Graphics.DrawLine(penstyle, 0.0F, half, CSng(Me.Width), half)
      ' Resizing inside paint makes the control hug the line; with ResizeRedraw set this queues
      ' one more paint, which finds the size unchanged.
      Me.Height = Me._LineWidth
    ElseIf LineDirection = Line_Direction.Vertical Then
      e.Graphics.DrawLine(penstyle, half, 0.0F, half, CSng(Me.Height))
      ' The width follows LineWidth, so LineWidth 4 gives a 4-pixel-wide control whatever size was
      ' set.
      Me.Width = Me._LineWidth
    End If
    penstyle.Dispose()

  End Sub

#End Region

End Class
