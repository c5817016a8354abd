Imports System.ComponentModel
Imports daltaRa.FirmwareInstaller_GUI.Controls
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text


''' <summary>
''' Button
''' </summary>
''' <remarks></remarks>
<Serializable(), _
ToolboxItem(True), _
ToolboxBitmap(GetType(pnl_SimpleText), "ButtonLib.Button.bmp")> _
Public Class pnl_SimpleText : Implements ICloneable : Implements Interfaces_VB.iKBText


#Region " --- Declarations --- "

    Enum eMouseDrawState
        None
        Over
        Down
        Up
        Selected
        UnSelected
        Move
        Help
        Draging
    End Enum

    Enum eTextPos
        top
        middle
        bottom
        none
    End Enum

    Enum eTextStyle
        leftRight
        topBottom
        none
    End Enum

    ''' <summary>
    ''' Starting in Up means a MouseMove with no prior press raises no gesture events.
    ''' </summary>
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up

    Private ButtonArea, TextArea, TextArea2 As RectangleF


    ' ----- Events -----
    Public Event ShowHelp(ByVal sender As Object, ByVal e As System.Windows.Forms.HelpEventArgs)

    Private TempDat As String
    Private TempMoving As Boolean


    Private StartYVal As Single
    Private StartXVal As Single

    Public Event GestureMove(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)
    Public Event GestureStop(ByVal sender As Object, ByVal e As MouseEventArgs)


    Public Event ButCLick(ByVal sender As pnl_SimpleText, ByVal e As MouseEventArgs)

    Private fnt() As Font
    Private fcolor() As Color

#End Region

#Region " --- Dlls --- "
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" _
    (ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam _
    As Long, ByVal lParam As IntPtr) As Long

#End Region


#Region "Variables"


    Private CurrentFont As Font

    Private ButPressed As Boolean = False


    ' --- New Variables
    Private _CornerSize As Integer = 5
    Private _TextPos As eTextPos
    Private _ColorFillSolid As Color = SystemColors.Control

    Private _TextStyle As eTextStyle = eTextStyle.leftRight ' topBottom

    Private _Text As String = ""

    Private _AuxText As String = ""

    Private _AuxFont As New Drawing.Font("Calibri", sn(10), FontStyle.Regular)
    Private _AuxForeColor As Color = Color.Gray
    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _AuxTextMargin As New Padding(2)
    Private _AuxSpacePercent As Single 'as a fraction
    Private _TextSmoothingMode As TextRenderingHint = TextRenderingHint.ClearTypeGridFit
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _TextMargin As New Padding(2)
    Private _HelpIndex As String


#End Region

#Region " --- New Properties --- "
    Public Property CornerSize() As Integer
        Get
            Return _CornerSize
        End Get
        Set(ByVal value As Integer)
            ' Any change to a property that affects appearance calls Invalidate so the shape and
            ' text are redrawn.
            _CornerSize = value
            Me.Invalidate()
        End Set
    End Property

    Public Property Textpos() As eTextPos
        Get
            Return _TextPos
        End Get
        Set(ByVal value As eTextPos)
            _TextPos = value
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance Button"), Description("The Solid Color to fill the Button")> _
    Public Property ColorFillSolid() As Color
        Get
            Return Me._ColorFillSolid
        End Get
        Set(ByVal value As Color)
            Me._ColorFillSolid = value
            Me.Invalidate()
        End Set
    End Property

    Public Property TextStyle() As eTextStyle
        Get
            Return Me._TextStyle
        End Get
        Set(ByVal Value As eTextStyle)
            Me._TextStyle = Value
            Me.Invalidate()
        End Set
    End Property

    Public Overrides Property Text() As String Implements Interfaces_VB.iKBText.Text
        Get
            Return _Text
        End Get
        Set(ByVal Value As String)
            _Text = Value
            Me.Invalidate()
        End Set
    End Property

    Public Property AuxText() As String
        Get
            Return _AuxText
        End Get
        Set(ByVal Value As String)
            _AuxText = Value
            Me.Invalidate()
        End Set
    End Property


    <Category("Appearance Button")> _
    <Description("Get or Set the Button AuxText Font")> _
    <DefaultValue("Button")> _
    Public Property AuxFont() As Font
        Get
            Return Me._AuxFont
        End Get
        Set(ByVal Value As Font)
            Me._AuxFont = Value
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
    <Description("Get or Set the color for the Aux Text")> _
    <DefaultValue("Button")> _
    Public Property AuxForeColor() As Color
        Get
            Return Me._AuxForeColor
        End Get
        Set(ByVal Value As Color)
            Me._AuxForeColor = Value
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
    <Description("Get or Set the alignment for the text")> _
    <DefaultValue(ContentAlignment.MiddleCenter)> _
    Public Property AuxTextAlign() As ContentAlignment
        Get
            Return Me._AuxTextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            Me._AuxTextAlign = Value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Get or Set the margion between the text and the button edge
    ''' </summary>
    ''' <value>(ByVal Value As ) CLR Type: <see cref="Padding"/></value>
    ''' <remarks></remarks>
    <Category("Appearance Button")> _
    <Description("Get or Set the margion between the text and the button edge")> _
    <DefaultValue("2,2,2,2")> _
    Public Property AuxTextMargin() As Padding
        Get
            Return Me._AuxTextMargin
        End Get
        Set(ByVal Value As Padding)
            Me._AuxTextMargin = Value
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
    <Description("Get or Set the percentage of the button space allocated to the Aux Text")> _
    Public Property AuxSpacePercent() As Single
        Get
            Return Me._AuxSpacePercent * 100
        End Get
        Set(ByVal Value As Single)
            ' The value is stored as a fraction but exposed as a percent. Setting 40 stores 0.4,
            ' and the getter multiplies it back to 40.
            Me._AuxSpacePercent = Value / 100
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Get or Set if the text is rendered with a Smoothing technique
    ''' </summary>
    ''' <value>(ByVal Value As ) CLR Type: <see cref="TextRenderingHint"/></value>
    ''' <remarks></remarks>
    <Category("Appearance Button")> _
    <Description("Get or Set if the text is rendered with a Smoothing technique")> _
    <DefaultValue(TextRenderingHint.ClearTypeGridFit)> _
    Public Property TextSmoothingMode() As TextRenderingHint
        Get
            Return Me._TextSmoothingMode
        End Get
        Set(ByVal Value As TextRenderingHint)
            Me._TextSmoothingMode = Value
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
     <Description("Get or Set the alignment for the text")> _
    <DefaultValue(ContentAlignment.MiddleCenter)> _
    Public Property TextAlign() As ContentAlignment
        Get
            Return Me._TextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            Me._TextAlign = Value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Get or Set the margion between the text and the button edge
    ''' </summary>
    ''' <value>(ByVal Value As ) CLR Type: <see cref="Padding"/></value>
    ''' <remarks></remarks>
    <Category("Appearance Button")> _
    <Description("Get or Set the margion between the text and the button edge")> _
    <DefaultValue("2,2,2,2")> _
    Public Property TextMargin() As Padding
        Get
            Return Me._TextMargin
        End Get
        Set(ByVal Value As Padding)
            Me._TextMargin = Value
            Me.Invalidate()
        End Set
    End Property


    ''' <summary>
    '''  Get or Set the Help file message index
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("Appearance Button")> _
     <Description("Get or Set the Help file message index")> _
    Public Property HelpIndex() As String
        Get
            Return Me._HelpIndex
        End Get
        Set(ByVal Value As String)
            Me._HelpIndex = Value

        End Set
    End Property

#End Region

#Region " --- New Methods"

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = Me._TextSmoothingMode

        ' ButtonArea must be computed before SetImageAndText, because both text areas are derived
        ' from it.
        ButtonArea = AdjustRect(New RectangleF(0, 0,
            Me.Size.Width, Me.Size.Height), Me.Padding)


        ' --- Fill Button
        Dim gp As GraphicsPath
        gp = Me.GetPath(ButtonArea) ' --- the the Button Region path

        Dim ForeC As Color
        Dim AuxForeC As Color

        Using sb As Brush = New SolidBrush(Me._ColorFillSolid)
            e.Graphics.FillPath(sb, gp)
        End Using
        ' The path is disposed once the fill is done, since nothing after this point draws it
        ' again.
        gp.Dispose()

        ForeC = Me.ForeColor
        AuxForeC = Me._AuxForeColor

        Me.SetImageAndText(e.Graphics)

        ' In the none style only the main text is drawn. TextArea2 keeps whatever the last stacked
        ' or side-by-side layout gave it.
        Using fb As New SolidBrush(ForeC), ab As New SolidBrush(AuxForeC)
        If _TextStyle = eTextStyle.none Then
            e.Graphics.DrawString(Me.Text, Font, fb, TextArea,
            GetStringFormat(Me.TextAlign))
        ElseIf _TextStyle = eTextStyle.topBottom Then
            e.Graphics.DrawString(Me.Text, Font, fb, TextArea,
            GetStringFormat(Me.TextAlign))
            e.Graphics.DrawString(Me.AuxText, _AuxFont, ab, TextArea2,
            GetStringFormat(Me.AuxTextAlign))

        ElseIf _TextStyle = eTextStyle.leftRight Then
            e.Graphics.DrawString(Me.Text, Font, fb, TextArea,
            GetStringFormat(Me.TextAlign))
            e.Graphics.DrawString(Me.AuxText, _AuxFont, ab, TextArea2,
            GetStringFormat(Me.AuxTextAlign))

        End If
        End Using
    End Sub

    Private Sub SetImageAndText(ByVal g As Graphics)
        Dim AuxWidth As Integer
        Dim Posy As Integer = 0

        If _TextStyle = eTextStyle.none Then
            TextArea = AdjustRect(ButtonArea, TextMargin)
            TextArea.Y += Posy

        ElseIf _TextStyle = eTextStyle.topBottom Then
            ' In stacked mode the split is taken from the height instead of the width.
            ' _AuxSpacePercent defaults to 0, so AuxWidth is 0 until AuxSpacePercent is set.
            AuxWidth = ButtonArea.Height * _AuxSpacePercent
            With _TextMargin

                Dim TextSizeT As SizeF = g.MeasureString(Me.Text, Me.Font)
                TextArea = AdjustRect(ButtonArea,
                    New Padding(.Left, .Top, .Right, AuxWidth + .Bottom))
                TextArea.Y += Posy
            End With

            ' This is the complement of the first AuxWidth. With a height of 50 at 40 percent, the
            ' aux text begins 30 pixels down, plus its top margin.
            AuxWidth = ButtonArea.Height - (ButtonArea.Height * _AuxSpacePercent)
            With _AuxTextMargin
                Dim TextSizeB As SizeF = g.MeasureString(Me.AuxText, Me.AuxFont)
                TextArea2 = AdjustRect(ButtonArea,
                    New Padding(.Left, AuxWidth + .Top, .Right, .Bottom))
                TextArea2.Y += Posy
            End With

        ElseIf _TextStyle = eTextStyle.leftRight Then
            ' The aux share is taken from the width here. With a width of 90 and AuxSpacePercent
            ' set to 40, AuxWidth is 36. Implicit conversion to Integer rounds to the nearest
            ' whole number instead of truncating.
            AuxWidth = ButtonArea.Width * _AuxSpacePercent
            With _TextMargin
                Dim TextSizeL As SizeF = g.MeasureString(Me.Text, Me.Font)

                TextArea = AdjustRect(ButtonArea,
                    New Padding(.Left, .Top, AuxWidth + .Right, .Bottom))
                TextArea.Y += Posy
            End With

            ' AuxWidth now holds the main text's share of the width, so the aux text area starts
            ' that far from the left edge. With the same 90 pixels at 40, this is 54.
            AuxWidth = ButtonArea.Width - (ButtonArea.Width * _AuxSpacePercent)
            With _AuxTextMargin
                Dim TextSizeR As SizeF = g.MeasureString(Me.AuxText, Me.AuxFont)
                TextArea2 = AdjustRect(ButtonArea,
                    New Padding(AuxWidth + .Left, .Top, .Right, .Bottom))
                TextArea2.Y += Posy
            End With
        End If



    End Sub

    Private Function GetPath(ByVal baseRect As RectangleF) As GraphicsPath
        Dim gp As New GraphicsPath
        Dim CorX As Integer = baseRect.X
        Dim CorY As Integer = baseRect.Y
        ' The path starts at the top-left corner of baseRect and takes its size.
        Dim CorW As Integer = baseRect.Width
        Dim CorH As Integer = baseRect.Height
        ' CornerSize acts as the arc radius, since each arc's bounding square is twice it. The
        ' default of 5 gives 10-pixel arcs. A CornerSize above half the width or height makes the
        ' arcs overlap.
        Dim CornerSizeX2 As Integer = Me.CornerSize * 2

        With gp
            ' Textpos picks which corners are rounded. Top rounds the two upper corners, middle
            ' rounds none, bottom rounds the two lower corners, and none rounds all four.
            If Me.Textpos = eTextPos.top Then
                .AddLine(CorX + CornerSizeX2, CorY, CorX + CorW - CornerSizeX2, CorY)
                ' GDI+ angles run clockwise from the positive x-axis, so 270 sweeping 90 draws the
                ' top-right corner.
                .AddArc(CorX + CorW - CornerSizeX2, CorY, CornerSizeX2, CornerSizeX2, 270, 90)

                .AddLine(CorX + CorW, CorY + CornerSizeX2, CorX + CorW, CorY + CorH)
                .AddLine(CorX + CorW, CorY + CorH, CorX, CorY + CorH)

                .AddLine(CorX, CorY + CorH, CorX, CorY + CornerSizeX2)
                .AddArc(CorX, CorY, CornerSizeX2, CornerSizeX2, 180, 90)

            ElseIf Me.Textpos = eTextPos.middle Then
                .AddLine(CorX, CorY, CorX + CorW, CorY)
                .AddLine(CorX + CorW, CorY, CorX + CorW, CorY + CorH)
                .AddLine(CorX + CorW, CorY + CorH, CorX, CorY + CorH)
                .AddLine(CorX, CorY + CorH, CorX, CorY)

            ElseIf Textpos = eTextPos.bottom Then
                .AddLine(CorX, CorY, CorX + CorW, CorY)
                .AddLine(CorX + CorW, CorY, CorX + CorW, CorY + CorH - CornerSizeX2)

                .AddArc(CorX + CorW - CornerSizeX2, CorY + CorH - CornerSizeX2,
                    CornerSizeX2, CornerSizeX2, 0, 90)

                .AddLine(CorX + CorW - CornerSizeX2, CorY + CorH, CorX + CornerSizeX2, CorY + CorH)
                .AddArc(CorX, CorY + CorH - CornerSizeX2, CornerSizeX2, CornerSizeX2, 90, 90)

                .AddLine(CorX, CorY + CorH - CornerSizeX2, CorX, CorY)

            ElseIf Textpos = eTextPos.none Then


                .AddLine(CorX + CornerSizeX2, CorY, CorX + CorW - CornerSizeX2, CorY)
                .AddArc(CorX + CorW - CornerSizeX2, CorY, CornerSizeX2, CornerSizeX2, 270, 90)

                .AddLine(CorX + CorW, CorY + CornerSizeX2, CorX + CorW, CorY + CorH - CornerSizeX2)
                .AddArc(CorX + CorW - CornerSizeX2, CorY + CorH - CornerSizeX2, CornerSizeX2, CornerSizeX2, 0, 90)

                .AddLine(CorX + CorW - CornerSizeX2, CorY + CorH, CorX + CornerSizeX2, CorY + CorH)
                .AddArc(CorX, CorY + CorH - CornerSizeX2, CornerSizeX2, CornerSizeX2, 90, 90)

                .AddLine(CorX, CorY + CorH - CornerSizeX2, CorX, CorY + CornerSizeX2)
                .AddArc(CorX, CorY, CornerSizeX2, CornerSizeX2, 180, 90)
            End If
        End With

        Return gp
    End Function
#End Region

    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As _
        System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' The press point is recorded here so that MouseMove can measure the drag distance from
        ' it.
        MouseDrawState = eMouseDrawState.Selected
        StartYVal = e.Y
        StartXVal = e.X
    End Sub

    Private Sub Button_MouseMove(ByVal sender As Object, ByVal e As _
    System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If MouseDrawState = eMouseDrawState.Selected Then
            ' A press becomes a drag only after the pointer moves more than 4 pixels on either
            ' axis from the press point. Smaller jitter still ends as a click.
            If (Math.Abs(e.Y - StartYVal) > 4) Or (Math.Abs(e.X - StartXVal) > 4) Then ' mouse has moved
                MouseDrawState = eMouseDrawState.Move
            End If
        End If

        If MouseDrawState = eMouseDrawState.Move Then

            Dim YParam As Single
            Dim XParam As Single
            ' Offsets are measured from the original press point, not from the previous move. Each
            ' GestureMove carries the total displacement so far.
            YParam = e.Y - StartYVal
            XParam = e.X - StartXVal
            ' Once dragging, a pointer brought back exactly to the press point raises no
            ' GestureMove.
            If YParam <> 0 Or XParam <> 0 Then
                RaiseEvent GestureMove(Me, XParam, YParam)
            End If
        End If

    End Sub


    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As _
        System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp


        ' A drag ends with GestureStop only, and ButCLick is not raised. TempMoving and TempDat
        ' are only written here.
        If MouseDrawState = eMouseDrawState.Move Then
            MouseDrawState = eMouseDrawState.Up
            TempMoving = False
            TempDat &= vbTab & " (GestureStop Event)"
            RaiseEvent GestureStop(Me, e)
            Exit Sub
        End If
        ' Any release that did not follow a drag raises ButCLick, whatever state came before it.
        MouseDrawState = eMouseDrawState.Up

        RaiseEvent ButCLick(Me, e)

    End Sub

#Region " --- Interfaces"

    ''' <summary>
    ''' Clone this button
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' This is a shallow copy, so reference fields such as the fonts are shared with the
        ' original control.
        Return MemberwiseClone()
    End Function


#End Region

    Public Sub New()
        InitializeComponent()
        ' The double buffering styles together with AllPaintingInWmPaint stop flicker from a
        ' separate background erase. ResizeRedraw repaints the shape whenever the size changes.
        Me.SetStyle(ControlStyles.DoubleBuffer Or ControlStyles.UserPaint Or _
        ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or _
        ControlStyles.SupportsTransparentBackColor, True)

        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        ' Setting Transparent depends on SupportsTransparentBackColor being set above. Without
        ' that style, WinForms throws ArgumentException here.
        Me.BackColor = Color.Transparent
        Me.Font = New Font("Arial", 10, FontStyle.Bold)
    End Sub

End Class
