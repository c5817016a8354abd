Imports System.ComponentModel
Imports System.Runtime.InteropServices

<Serializable(), ToolboxItem(True), _
ToolboxBitmapAttribute(GetType(RC_Target), "ButtonLib.Button.bmp")> _
Partial Public Class RC_Target
    Inherits Control
    Implements ICloneable

    <DllImport("user32", EntryPoint:="SendMessageA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long
    End Function

    Private ButtonArea As RectangleF
    Private _ClickColorBlend As Color()
    Private _ClickColorSolid As Color

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone is shallow, so reference-type fields are shared with the clone.
        Return MemberwiseClone()
    End Function

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows.Forms Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        SetStyle(ControlStyles.AllPaintingInWmPaint Or _
                 ControlStyles.UserPaint Or _
                 ControlStyles.ResizeRedraw Or _
                 ControlStyles.SupportsTransparentBackColor Or _
                 ControlStyles.DoubleBuffer, True)

        ' This default size lasts only until the first paint, which resizes the control to
        ' TargetDiameter.
        Size = New Size(90, 25)
        ForeColor = Color.White
        BackColor = Color.Transparent
        Font = eFont.Font("Arial", 10, FontStyle.Bold)

    End Sub

    Private _Corners As New CornersProperty(6)

    Private _Pos_X As Single = 0

    Private _Pos_Y As Single = 0

    Private _BorderShow As Boolean = True

    Private _TargetWidth As Integer = 1

    Private _TargetDiameter As Integer = 20

    Private _TargetColor As Color = Color.White

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    <Category("Appearance Button"), Description("Get or Set the Corner Radii")> _
    Public Property Corners As CornersProperty
        Get
            Return _Corners
        End Get
        Set(value As CornersProperty)
            _Corners = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button"), Description("Get or Set  the x position of the control"), DefaultValue(0)> _
    Public Property Pos_X() As Single
        Get
            Return _Pos_X
        End Get
        Set(ByVal x_pos As Single)
            _Pos_X = x_pos
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button"), Description("Get or Set  the y position of the control"), DefaultValue(0)> _
    Public Property Pos_Y() As Single
        Get
            Return _Pos_Y
        End Get
        Set(ByVal y_pos As Single)
            _Pos_Y = y_pos
            Invalidate()
        End Set

    End Property


    <Category("Appearance Button"), Description("Get or Set whether to show the Border"), DefaultValue(True)> _
    Public Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal value As Boolean)
            _BorderShow = value

            Invalidate()
        End Set
    End Property

    <Category("Appearance Button"), Description("Get or Set the Border width"), DefaultValue(1)> _
    Public Property TargetWidth() As Integer
        Get
            Return _TargetWidth
        End Get
        Set(ByVal value As Integer)
            _TargetWidth = value

            Invalidate()
        End Set
    End Property


    <Category("Appearance Button"), Description("Get or Set the Border width"), DefaultValue(1)> _
    Public Property TargetDiameter() As Integer
        Get
            Return _TargetDiameter
        End Get
        Set(ByVal value As Integer)
            _TargetDiameter = value
            ' The control's size follows the diameter so the circle fills a square control.
            Width = _TargetDiameter
            Height = _TargetDiameter

            Invalidate()
        End Set
    End Property

    Public Property TargetColor() As Color
        Get
            Return _TargetColor
        End Get
        Set(ByVal value As Color)
            _TargetColor = value

            Invalidate()
        End Set
    End Property


    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed

        BackColor = Color.Transparent

        ' The control is forced back to a TargetDiameter square on every paint, so any other Width
        ' or Height does not last past the next repaint.
        Width = _TargetDiameter
        Height = _TargetDiameter

        ' A TargetWidth of zero or less draws nothing and only sets ButtonArea to the padded
        ' rectangle.
        If TargetWidth > 0 Then
            ButtonArea = New RectangleF(0, 0, Size.Width, Size.Height)

            Dim _Path As Drawing2D.GraphicsPath = GetPath()

            Dim _pen As Pen = New Pen(_TargetColor, CSng(_TargetWidth))


            ' When BorderShow is False the path and pen are still built, but nothing is drawn.
            If BorderShow And _TargetWidth > 0 Then
                e.Graphics.DrawPath(_pen, _Path)

            End If

            _pen.Dispose()
            _Path.Dispose()
            _pen = Nothing

        Else
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)

        End If

    End Sub


    Private Function GetPath() As System.Drawing.Drawing2D.GraphicsPath
        Dim _Path As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath

        ' The ellipse shrinks by TargetWidth minus one on each axis and stays at the origin. For
        ' example, diameter 20 and width 3 give an 18 by 18 ellipse.
        _Path.AddEllipse(0, 0, CInt(ButtonArea.Width - (_TargetWidth - 1)), CInt(ButtonArea.Height - (_TargetWidth - 1)))

        Return _Path
    End Function


    ''' <summary>
    ''' Shrinks the rectangle by the padding and moves it inward. For example, 20 by 20 with padding
    ''' 2 on every side gives 16 by 16 at (2, 2).
    ''' </summary>
    Private Function AdjustRect(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF

        With BaseRect
            .Width -= Pad.Horizontal
            .Height -= Pad.Vertical
            .Offset(Pad.Left, Pad.Top)
        End With

        Return BaseRect

    End Function

End Class
