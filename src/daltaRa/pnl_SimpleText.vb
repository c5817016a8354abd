Imports daltaRa.Common

<System.Serializable(), ToolboxBitmap(GetType(pnl_SimpleText), "ButtonLib.Button.bmp"), System.ComponentModel.ToolboxItem(True)> _
Partial Public Class pnl_SimpleText
    Implements ICloneable, Interfaces_VB.iKBText

#Region " Declarations "
    ' button mode enumerations
    Public Enum eMouseDrawState
        ''' <summary>
        ''' Only Up, Selected and Move are set or tested in this class.
        ''' </summary>
        None = 0
        Over = 1
        Down = 2
        Up = 3
        Selected = 4
        UnSelected = 5
        Move = 6
        Help = 7
        Draging = 8
    End Enum

    ' text position within button
    Public Enum eTextPos
        top = 0
        middle = 1
        bottom = 2
        none = 3
    End Enum
    Public Enum eTextStyle
        leftRight = 0
        topBottom = 1
        none = 2
    End Enum

    ' variables for button size and scale
    Dim MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Dim ButtonArea As RectangleF
    Dim TextArea As RectangleF
    Dim TextArea2 As RectangleF

    ' general button properties
    Private CurrentFont As Font
    Dim ButPressed As Boolean = False
    Dim TempDat As String
    Dim TempMoving As Boolean
    Dim StartYVal As Single
    Dim StartXVal As Single

#End Region

#Region " Clone "
    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the copy shares Font and other reference fields
    ''' with this control.
    ''' </summary>
    Public Shadows Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
#End Region

#Region " Constructor and Event Declarations "
    Event ShowHelp(ByVal sender As Object, ByVal e As HelpEventArgs)
    Event GestureMove(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)
    Event GestureStop(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Event ButCLick(ByVal sender As pnl_SimpleText, ByVal e As System.Windows.Forms.MouseEventArgs)


    Private fnt() As Font
    Private fcolor() As Color

    ' initialise the control
    Public Sub New()

        ' initialise the control
        InitializeComponent()

        ' set the controls base style
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw _
               Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
        ' set the controls size, forecolor and backcolor
        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)

    End Sub

#End Region

#Region " Properties and Methods "
    ' button properties and methods
    Dim _CornerSize As Integer = 5
    Public Property CornerSize() As Integer
        Get
            Return _CornerSize
        End Get
        Set(ByVal Value As Integer)
            _CornerSize = Value
            ' Every appearance setter invalidates so that the change shows on the next paint.
            Me.Invalidate()
        End Set
    End Property

    Dim _TextPos As eTextPos
    Public Property Textpos() As eTextPos
        Get
            Return _TextPos
        End Get
        Set(ByVal Value As eTextPos)

            _TextPos = Value
            Me.Invalidate()
        End Set
    End Property
    Dim _ColorFillSolid As Color = SystemColors.Control
    <System.ComponentModel.Category("Appearance Button"), System.ComponentModel.Description("The Solid Color to fill the Button")> _
        Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal value As Color)
            _ColorFillSolid = value
            Me.Invalidate()
        End Set
    End Property

    Dim _TextStyle As eTextStyle = eTextStyle.leftRight
    Public Property TextStyle() As eTextStyle
        Get
            Return _TextStyle
        End Get
        Set(ByVal value As eTextStyle)
            _TextStyle = value
            Me.Invalidate()
        End Set
    End Property

    'text
    Dim _Text As String = ""
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        'overloaded Text Set to allow the background to be invalidated when the button text is changed
        Set(ByVal value As String)
            ' The text is kept in _Text and not passed to the base class, so this setter does not
            ' raise TextChanged. It only triggers a repaint.
            _Text = value


            MyBase.Invalidate()
        End Set
    End Property
    Dim _AuxText As String = ""
    Public Property AuxText() As String Implements Interfaces_VB.iKBText.AuxText
        Get
            Return _AuxText
        End Get
        'overloaded Text Set to allow the background to be invalidated when the button text is changed
        Set(ByVal value As String)
            _AuxText = value

            Invalidate()
        End Set
    End Property

    Dim _AuxFont As Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("Get or Set the Button AuxText Font")> _
    <System.ComponentModel.DefaultValue("Button")> _
    Public Property AuxFont() As System.Drawing.Font
        Get
            Return _AuxFont
        End Get
        Set(ByVal value As Font)
            _AuxFont = value
            Me.Invalidate()
        End Set
    End Property

    Dim _AuxForeColor As Color = Color.Gray
    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("Get or Set the color for the Aux Text")> _
    <System.ComponentModel.DefaultValue("Button")> _
    Public Property AuxForeColor() As System.Drawing.Color

        Get
            Return Me._AuxForeColor
        End Get
        Set(ByVal value As Color)
            Me._AuxForeColor = value
            Invalidate()
        End Set
    End Property



    'Text alignment
    Dim _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("Get or Set the alignment for the text")> _
    <System.ComponentModel.DefaultValue(ContentAlignment.MiddleCenter)> _
    Public Property AuxTextAlign() As System.Drawing.ContentAlignment

        Get
            Return Me._AuxTextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            Me._AuxTextAlign = value
            Invalidate()
        End Set
    End Property


    'Text margin

    Dim _AuxTextMargin As New Padding(2)
    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("Get or Set the margion between the text and the button edge")> _
    <System.ComponentModel.DefaultValue("2,2,2,2")> _
     Public Property AuxTextMargin() As System.Windows.Forms.Padding
        Get
            Return Me._AuxTextMargin
        End Get
        Set(ByVal value As Padding)
            Me._AuxTextMargin = value
            Invalidate()
        End Set
    End Property
    Dim _AuxSpacePercent As Single

    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("Get or Set the percentage of the button space allocated to the Aux Text")> _
    Public Property AuxSpacePercent() As Single
        Get
            ' The value is stored as a fraction and shown as a percentage. Setting 25 stores 0.25,
            ' and reading it back gives 25.
            Return _AuxSpacePercent * 100
        End Get
        Set(ByVal value As Single)
            _AuxSpacePercent = value / 100
            Invalidate()
        End Set
    End Property

    Dim _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("Get or Set if the text is rendered with a Smoothing technique")> _
    <System.ComponentModel.DefaultValue(System.Drawing.Text.TextRenderingHint.ClearTypeGridFit)> _
    Public Property TextSmoothingMode() As System.Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal value As System.Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = value
            Invalidate()
        End Set
    End Property
    'Text alignment
    Dim _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("Get or Set the alignment for the text")> _
    <System.ComponentModel.DefaultValue(ContentAlignment.MiddleCenter)> _
    Public Property TextAlign() As System.Drawing.ContentAlignment

        Get
            Return Me._TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            Me._TextAlign = value
            Invalidate()
        End Set
    End Property


    'Text margin

    Dim _TextMargin As New Padding(2)
    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("Get or Set the margion between the text and the button edge")> _
    <System.ComponentModel.DefaultValue("2,2,2,2")> _
     Public Property TextMargin() As System.Windows.Forms.Padding
        Get
            Return Me._TextMargin
        End Get
        Set(ByVal value As Padding)
            Me._TextMargin = value
            Invalidate()
        End Set
    End Property

    Dim _HelpIndex As String
    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("Get or Set the Help file message index")> _
    Public Property HelpIndex() As String
        Get
            Return Me._HelpIndex
        End Get
        Set(ByVal value As String)
            ' The help index is not drawn, so no repaint is needed here.
            Me._HelpIndex = value
        End Set
    End Property
#End Region

#Region " Draw Control "
    ' draw the control
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' set the graphics mode to produce cleaner drawing, with higher
        ' quality, although it is also more taxing on system resources
        ' use System.Drawing.Drawing2D.SmoothingMode.HighSpeed for faster, but more jaggy drawing
        e.Graphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode
        ' get the object area, then set the button and text area.
        ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)

        Dim myPath As Drawing2D.GraphicsPath = GetPath(ButtonArea)

        ' create & attach the region
        Dim myRegion As New Region(myPath)

        ' draw the button 
        Dim BackBrush As New SolidBrush(ColorFillSolid)
        e.Graphics.FillPath(BackBrush, myPath)
        BackBrush.Dispose()


        ' The path is only needed for the fill, so it is released before the text is drawn.
        myRegion.Dispose()
        myPath.Dispose()

        ' set the text colour
        Dim GaugeForegroundColor As Color = Me.ForeColor
        Dim GaugeForegroundColor2 As Color = Me._AuxForeColor
        ' This must run after ButtonArea is set and before the strings are drawn, because it fills
        ' TextArea and TextArea2.
        SetImageAndText(e.Graphics)


        ' none draws only the main text, inset by TextMargin over the whole button. topBottom and
        ' leftRight draw the same way and differ only in the areas SetImageAndText computed.
        Dim ForeBrush As New SolidBrush(GaugeForegroundColor)
        Dim AuxBrush As New SolidBrush(GaugeForegroundColor2)
        If _TextStyle = eTextStyle.none Then
            e.Graphics.DrawString(Text, Font, ForeBrush, TextArea, GetStringFormat(TextAlign))
        ElseIf TextStyle = eTextStyle.topBottom Then
            e.Graphics.DrawString(Text, Font, ForeBrush, TextArea, GetStringFormat(TextAlign))
            e.Graphics.DrawString(AuxText, _AuxFont, AuxBrush, TextArea2, GetStringFormat(AuxTextAlign))
        ElseIf TextStyle = eTextStyle.leftRight Then
            e.Graphics.DrawString(Text, Font, ForeBrush, TextArea, GetStringFormat(TextAlign))
            e.Graphics.DrawString(AuxText, _AuxFont, AuxBrush, TextArea2, GetStringFormat(AuxTextAlign))
        End If
        ForeBrush.Dispose()
        AuxBrush.Dispose()
    End Sub
    Private Sub SetImageAndText(ByVal g As Graphics)
        Dim X As Integer
        Dim fDY As Single
        Dim fDY2 As Single
        Dim sz As SizeF
        ' This local hides the drag start field of the same name, so the StartYVal offsets added
        ' below are always 0 and a press position never shifts the text.
        Dim StartYVal As Integer = 0

        If _TextStyle = eTextStyle.none Then

            ' get the text area based on it's size
            TextArea = AdjustRect(ButtonArea, _TextMargin)
            TextArea.Y += StartYVal
        ElseIf _TextStyle = eTextStyle.topBottom Then

            ' X is an Integer, so the product is rounded to the nearest pixel. With
            ' AuxSpacePercent 40 on a 50 pixel high button, X = 20 is reserved below the main
            ' text, and the next X = 30 makes the aux text start 30 pixels down.
            X = ButtonArea.Height * _AuxSpacePercent
            sz = g.MeasureString(Text, Font)
            fDY = sz.Height

            ' get the text areas based on it's size
            With _TextMargin
                TextArea = AdjustRect(ButtonArea, New Padding(.Left, .Top, .Right, X + .Bottom))
                TextArea.Y += StartYVal
            End With

            ' With the default AuxSpacePercent of 0 this is the full height, so the aux area
            ' starts at the bottom edge and gets no space.
            X = ButtonArea.Height - ButtonArea.Height * _AuxSpacePercent
            sz = g.MeasureString(AuxText, AuxFont)
            fDY2 = sz.Height

            With _AuxTextMargin
                TextArea2 = AdjustRect(ButtonArea, New Padding(.Left, X + .Top, .Right, .Bottom))
                TextArea2.Y += StartYVal
            End With

        ElseIf _TextStyle = eTextStyle.leftRight Then

            ' Same split as topBottom but across the width. With AuxSpacePercent 25 on a 90 pixel
            ' wide button, the main text gets about 68 pixels and the aux text starts at 68.
            X = ButtonArea.Width * _AuxSpacePercent
            sz = g.MeasureString(Text, Font)
            fDY = sz.Height

            ' get the text areas based on it's size
            With _TextMargin
                TextArea = AdjustRect(ButtonArea, New Padding(.Left, .Top, X + .Right, .Bottom))
                TextArea.Y += StartYVal
            End With

            X = ButtonArea.Width - ButtonArea.Width * _AuxSpacePercent
            sz = g.MeasureString(AuxText, AuxFont)
            fDY2 = sz.Height

            With _AuxTextMargin
                TextArea2 = AdjustRect(ButtonArea, New Padding(X + .Left, .Top, .Right, .Bottom))
                TextArea2.Y += StartYVal
            End With

        End If
    End Sub

    ' create the path for the window
    Private Function GetPath(ByVal baseRect As RectangleF) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath


        ' position of the button within the window
        Dim X As Integer = 0
        Dim y As Integer = 0

        ' Only the size of baseRect is used. The path always starts at 0,0, so the left and top
        ' Padding shrink the shape but do not move it.
        Dim Width As Integer = baseRect.Width
        Dim Height As Integer = baseRect.Height

        ' CornerSize is a radius and the arcs take a bounding box, so CornerSize 5 gives 10 by 10
        ' arcs.
        Dim cornerDia As Integer = CornerSize * 2

        Dim p As Drawing2D.GraphicsPath
        p = path
        ' Textpos only picks which corners are rounded: top rounds the top two, middle none,
        ' bottom the bottom two, and none all four. The default value is top.
        If Textpos = eTextPos.top Then
            ' draw from the top left in an antii-clockwise direction
            p.AddLine(X + cornerDia, y, X + width - cornerDia, y)
            p.AddArc(X + width - cornerDia, y, cornerDia, cornerDia, 270, 90)
            p.AddLine(X + width, y + cornerDia, X + width, y + Height)
            p.AddLine(X + width, y + Height, X, y + Height)
            p.AddLine(X, y + Height, X, y + cornerDia)
            p.AddArc(X, y, cornerDia, cornerDia, 180, 90)
        ElseIf Textpos = eTextPos.middle Then
            p.AddLine(X, y, X + width, y)
            p.AddLine(X + width, y, X + width, y + Height)
            p.AddLine(X + width, y + Height, X, y + Height)
            p.AddLine(X, y + Height, X, y)

        ElseIf Textpos = eTextPos.bottom Then
            p.AddLine(X, y, X + width, y)
            p.AddLine(X + width, y, X + width, y + Height - cornerDia)
            p.AddArc(X + width - cornerDia, y + Height - cornerDia, cornerDia, cornerDia, 0, 90)
            p.AddLine(X + width - cornerDia, y + Height, X + cornerDia, y + Height)
            p.AddArc(X, y + Height - cornerDia, cornerDia, cornerDia, 90, 90)
            p.AddLine(X, y + Height - cornerDia, X, y)
        ElseIf Textpos = eTextPos.none Then
            ' draw from the top left in an antii-clockwise direction
            p.AddLine(X + cornerDia, y, X + width - cornerDia, y)
            p.AddArc(X + width - cornerDia, y, cornerDia, cornerDia, 270, 90)
            p.AddLine(X + width, y + cornerDia, X + width, y + Height - cornerDia)
            p.AddArc(X + width - cornerDia, y + Height - cornerDia, cornerDia, cornerDia, 0, 90)

            p.AddLine(X + width - cornerDia, y + Height, X + cornerDia, y + Height)
            p.AddArc(X, y + Height - cornerDia, cornerDia, cornerDia, 90, 90)
            p.AddLine(X, y + Height - cornerDia, X, y + cornerDia)
            p.AddArc(X, y, cornerDia, cornerDia, 180, 90)
        End If
        p = Nothing

        Return path

    End Function
#End Region

#Region " Mouse Events "
    ' capture mouse events

    ' mouse down event
    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' In help mode the press is ignored and the state is left as it was, so MouseUp alone
        ' handles the tap that ends help mode.
        If Help_ButMode = True Then Exit Sub
        MouseDrawState = eMouseDrawState.Selected
        StartYVal = e.Y
        StartXVal = e.X
    End Sub

    Private Sub Button_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseMove
        If MouseDrawState = eMouseDrawState.Selected Then
            ' Movement of more than 4 pixels on either axis turns a press into a drag. Smaller
            ' jitter still ends as a ButCLick.
            If Math.Abs(e.Y - StartYVal) > 4 Or Math.Abs(e.X - StartXVal) > 4 Then
                MouseDrawState = eMouseDrawState.Move
            End If
        End If
        ' Read as (MouseDrawState = Move) = True, which is true only while dragging.
        If MouseDrawState = eMouseDrawState.Move = True Then
            ' The deltas are measured from the press point, not from the last move. A press at Y
            ' 10 and a move to Y 17 reports 7, and a later move to Y 19 reports 9.
            Dim deltY As Single = e.Y - StartYVal
            Dim deltX As Single = e.X - StartXVal
            If deltY <> 0 Or deltX <> 0 Then RaiseEvent GestureMove(Me, deltX, deltY)
        End If
    End Sub
    ' mouse up event
    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' A tap in help mode ends help mode: it stops the help button flashing, clears its
        ' highlight and clears Help_ButMode. Neither ButCLick nor GestureStop is raised.
        If Help_ButMode = True Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Help Active")

            MouseDrawState = eMouseDrawState.Up
            ActiveHelpBut_New.Flashrate = 0
            ActiveHelpBut_New.HLState = False
            Help_ButMode = False
            Dim f As New frmHelp
            f.Dispose()
            f = Nothing
            Exit Sub
        Else
            ' A drag ends with GestureStop and never with ButCLick. Any release that never passed
            ' the 4 pixel threshold counts as a click.
            If MouseDrawState = eMouseDrawState.Move Then
                MouseDrawState = eMouseDrawState.Up

                TempMoving = False
                TempDat = TempDat & vbTab & " (GestureStop Event)"
                RaiseEvent GestureStop(Me, e)

            Else
                MouseDrawState = eMouseDrawState.Up
                RaiseEvent ButCLick(Me, e)
            End If

        End If


    End Sub

#End Region

#Region " Win32 "
    <System.Runtime.InteropServices.DllImport("user32", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="SendMessageA")> _
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long
    End Function

#End Region
End Class
