Imports System.Drawing.Bitmap
Imports System.Drawing
Imports System.Drawing.Drawing2D

Module Header_New

    'Set dimensions and position of page frame
    Private m_hideCenterFrame As Boolean = False
    Public buttonSize As Integer = SysTools.sn(60)
    Public buttonSpacing As Integer = SysTools.sn(10)
    Public UserButLeft As Integer = 0
    Public UserButTop As Integer = 0

    ''' <summary>
    ''' Lays out a form for the page frame. The form is left hidden, so showing it is up to the
    ''' caller. With setSizesOnly, the scale values are recomputed but no paint handler is touched.
    ''' </summary>
    Public Sub SetSize_New(ByVal frm As Form, Optional ByVal HideCenterFrame As Boolean = False, Optional ByVal DontPaint As Boolean = False, Optional ByVal allowTransparent As Boolean = False, Optional ByVal setSizesOnly As Boolean = False)
        'standard for all forms 

        frm.Visible = False

        ' makes sure the new frm stays on the same screen - multiple screens 
        SysTools.SetPos(frm)

        If allowTransparent Then
            frm.AllowTransparency = True
        Else
            frm.AllowTransparency = False
        End If

        'set the new positions

        frm.StartPosition = FormStartPosition.CenterParent

        ' Pixels per centimetre are measured once, on the first form laid out, and reused for
        ' every later form.
        If DotsPer_CM_X = 0 Then
            Dim GraphObj As Graphics
            GraphObj = frm.CreateGraphics
            DotsPer_CM_X = GraphObj.DpiX / 2.54  '2.54 cm = 1 inch 
            DotsPer_CM_Y = GraphObj.DpiY / 2.54
            GraphObj.Dispose()
        End If

        'only for output 
        Dim width As Integer = SysTools.GetSplit(0, vbSettings.AspectRatio, ":", False)
        Dim height As Integer = SysTools.GetSplit(1, vbSettings.AspectRatio, ":", False)

        ' A frmPageWidth of 0 means no frame has been measured yet. Once CalcSreenDimensions fills
        ' it, later forms reuse the stored size and are placed at left 0.
        If vbSettings.frmPageWidth = 0 Then
            'the first time the frame gets set up, set the topleft positions of the frame
            If vbSettings.MaxSize Then

                'Maximized
                frm.Visible = True
                ' The form is shown only while WindowState switches to Maximized and is hidden
                ' again before the dimensions are read.
                frm.WindowState = FormWindowState.Maximized
                frm.Visible = False

                frm.Refresh()
                vbSettings.frmPageLeft = 0
                vbSettings.frmPageTop = 0

                'Get Coordinates
                If vbSettings.frmPageWidth = 0 Then vbSettings.CalcSreenDimensions()
            Else

                'full screen with borders
                frm.Visible = False
                frm.WindowState = FormWindowState.Normal
                frm.FormBorderStyle = FormBorderStyle.None

                'Get Coordinates
                If vbSettings.frmPageWidth = 0 Then vbSettings.CalcSreenDimensions()

                'apply Frame dimensions
                frm.Visible = False
                frm.Left = vbSettings.frmPageLeft
                frm.Top = vbSettings.frmPageTop
                frm.Width = vbSettings.frmPageWidth
                frm.Height = vbSettings.frmPageHeight
            End If
        Else
            'calc and set border again
            frm.WindowState = FormWindowState.Normal
            frm.FormBorderStyle = FormBorderStyle.None

            'set coordinates
            frm.Left = 0
            frm.Top = vbSettings.frmPageTop
            frm.Width = vbSettings.frmPageWidth
            frm.Height = vbSettings.frmPageHeight

        End If

        ' scalefactor is the frame width over 26 cm in pixels: at 96 dpi, 26 cm is about 983 px,
        ' so a 1280 px frame gives about 1.30. Heightfactor reduces to frm.Height / 553, so a
        ' height of 1106 gives 2.0.
        frm.Refresh()
        'set the base for all control sizes
        '26cm based on AspectRatio 4:3 or 16:9
        vbSettings.scalefactor = vbSettings.frmPageWidth / (26 * DotsPer_CM_X)

        'set the Heightfactor
        'Heightfactor allows for large screen to fill the frame programmatically
        'Heightfacctor based on ratio 4:3
        vbSettings.Heightfactor = 1 + ((frm.Height - 553) / 553)

        'page top  needs to be equal to the menu divider position
        vbSettings.PageLeft = 0
        '<<<Not any more, page top now BELOW menu>>>'
        vbSettings.PageTop = vbSettings.headerTop + vbSettings.headerHeight + SysTools.sn(10) + vbSettings.PageMenu_height + SysTools.sn(10)


        'set the general properties of the Frames
        Skin_1.SetFrameSize()

        ' With DontPaint False, the gradient background is painted. With DontPaint True and
        ' HideCenterFrame False, the form's own colour becomes the transparency key, so unpainted
        ' areas show through and only SetFrame_Controller draws. With both True, no paint handler
        ' is attached here.
        If Not setSizesOnly Then
            If Not DontPaint Then
                AddHandler frm.Paint, AddressOf SetBackground_Controller
            Else
                If Not HideCenterFrame Then

                    frm.BackColor = Skin_1.Skin.FormTransparencyKey
                    frm.TransparencyKey = Skin_1.Skin.FormTransparencyKey
                    ' use this for future drawings - not yet performed - use SetPanel instead
                    RemoveHandler frm.Paint, AddressOf SetBackground_Controller

                    'main frame of the program
                    AddHandler frm.Paint, AddressOf SetFrame_Controller

                End If
            End If
            frm.Update()
        End If


    End Sub

    ''' <summary>
    ''' These adapters match the Paint signature, so the same delegate can be attached with
    ''' AddHandler and detached with RemoveHandler.
    ''' </summary>
    Public Sub SetBackground_Controller(ByVal owner As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        SetBackground_New(owner, e, m_hideCenterFrame)
    End Sub
    Public Sub SetFrame_Controller(ByVal owner As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        SetPanel_New(owner, e)
    End Sub

    'Define the Background
    Public Sub SetBackground(ByVal owner As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        'set the gradient colors of the background
        Dim blendcolors As New ColorBlend()
        ' Positions must pair one to one with these colours, start at 0 and end at 1, or setting
        ' InterpolationColors fails.
        blendcolors.Colors = New Color() {Color.FromArgb(150, 150, 150), Color.FromArgb(10, 10, 10), _
        Color.FromArgb(20, 20, 20), Color.FromArgb(100, 100, 100)}

        'where is the fading to come?
        blendcolors.Positions = New Single() {0, 0.13, 0.7, 1}

        'Fill the forms background
        e.Graphics.Clear(CType(owner, Form).BackColor)

        Dim FramePath As New GraphicsPath()
        Dim FrameRect As New RectangleF

        'draw the Form background
        FrameRect = New RectangleF(0, 0, CType(owner, Form).Width, CType(owner, Form).Height)
        FramePath.AddRectangle(FrameRect)

        ' Create linear gradient brush.
        Using brush As New LinearGradientBrush(FrameRect, Color.White, Color.White, LinearGradientMode.Vertical)

            ' The blend replaces the two white colours given to the constructor.
            brush.InterpolationColors = blendcolors
            e.Graphics.FillPath(brush, FramePath)

        End Using 'Dispose the not needed brush
        FramePath.Dispose()
        '-------------------

    End Sub

    ''' <summary>
    ''' Creates a new logo panel and returns it through logo. Header and but_back must already
    ''' exist; they are only configured here. Any exception stops the build at that step and is
    ''' swallowed, which leaves the header partly set up.
    ''' </summary>
    Public Sub DrawPageHeader_New(ByVal Owner As Object, ByRef logo As pnl_SimplePanel, ByRef Header As pnl_SimplePanel, ByRef but_back As but_IndentedRound)


        Try

            logo = New pnl_SimplePanel
            With logo
                .Parent = Owner
                .Corners = Skin_1.Skin.Background.Logo.Logo_Corners
                .BackgroundImage = SetBitmap(Skin_1.Skin.Background.Logo.Logo_BackgroundImage, 1, 1)
                .BackgroundImageLayout = Skin_1.Skin.Background.Logo.Logo_BackgroundImageLayout
                .Height = Skin_1.Skin.Background.Logo.Logo_Height
                .Width = Skin_1.Skin.Background.Logo.Logo_Width
                .Left = Skin_1.Skin.Background.Logo.Logo_Left
                .Top = Skin_1.Skin.Background.Logo.Logo_Top
                .ColorFillSolid = Skin_1.Skin.Background.Logo.Logo_ColorFillSolid
                .BackColor = Skin_1.Skin.Background.Logo.Logo_BackColor
                .BringToFront()

            End With

            With Header
                .Parent = Owner
                Skin_1.Set_SimplePanel_New(Header)

                ' 4 lines have to be defined - don't know yet, the text of all panels will be the same
                .Style = pnl_SimplePanel.eStyle.Task
                .Left = logo.Left + logo.Width + SysTools.sn(20)
                ' The header runs from Left to FrameSize_Width minus Left, centred on the frame.
                ' For example, a width of 1000 and a Left of 200 give 600, spanning 200 to 800.
                .Width = (Skin_1.Skin.Background.FrameSize_Width / 2 - .Left) * 2
                .Font = New Font("Calibri", SysTools.sn(30), FontStyle.Regular)
                .ForeColor = Skin_1.Skin.Header.TextColor

                .TextMargin = New Padding(0, 0, 0, SysTools.sn(3))

                .AuxForeColor = Skin_1.Skin.Header.AuxTextColor
                .AuxFont = New Font("Calibri", SysTools.sn(12), FontStyle.Regular)
                .AuxTextMargin = New Padding(0, SysTools.sn(3), 0, 0)
                .AuxSpacePercent = 35
                .Top = SysTools.sn(5)
                ' Fills the band from 5 below the form's top to 5 above the frame's top edge.
                .Height = Skin_1.Skin.Background.FramePos_top - .Top - SysTools.sn(5)

            End With


            With but_back
                .Parent = Owner

                'define appearance of the "back" button
                Set_HeadButton_New(but_back)
                .Text = "<"

                .Top = SysTools.sn(5)
                .Width = Skin_1.Skin.Header.buttonSize_new
                .Height = Skin_1.Skin.Header.buttonSize_new

                ' Right-aligned 20 inside the frame's right edge.
                .Left = Skin_1.Skin.Background.FramePos_right - .Width - SysTools.sn(20)
                .AuxText = "Exit"

                .HLState = False

                .Font = New Font("MS Gothic", SysTools.sn(16), FontStyle.Regular)

                ' Owner is late bound, so it must expose an accessible Back_Click taking the
                ' button and mouse args, or the click fails at run time. Calling this twice with
                ' the same button attaches a second handler.
                AddHandler but_back.ButCLick, Sub(butSender As but_IndentedRound, mouseArgs As MouseEventArgs) Owner.Back_Click(butSender, mouseArgs)


            End With

        Catch ex As Exception

        End Try
    End Sub

    Public Sub HeaderButtons_Enabled(ByVal status As Boolean, ByRef but_back As but_IndentedRound)

        ' A button that has not been created yet is ignored.
        If Not IsNothing(but_back) Then but_back.Enabled = status


    End Sub

    Public Sub HeaderText(ByRef header As pnl_SimplePanel, ByVal text As String)
        Dim TextArr() As String

        ' "Title//Subtitle" sets the header to Title and the subheader to Subtitle. Text after a
        ' second "//" is ignored, and without "//" the existing subheader is left as it is.
        TextArr = Split(text, "//")

        Dim oldFont As Font = header.Font
        header.Font = New Font("Calibri", SysTools.FontSize_ToFit_Auto(header, TextArr(0), 4, 30, False), FontStyle.Regular)
        If oldFont IsNot Nothing AndAlso oldFont IsNot header.Font AndAlso oldFont IsNot Control.DefaultFont AndAlso (header.Parent Is Nothing OrElse oldFont IsNot header.Parent.Font) Then oldFont.Dispose()
        header.Text = TextArr(0)

        If TextArr.Count > 1 Then SubHeaderText(header, TextArr(1))

    End Sub
    Public Sub SubHeaderText(ByRef header As pnl_SimplePanel, ByVal subtext As String)
        Dim oldAuxFont As Font = header.AuxFont
        header.AuxFont = New Font("Calibri", SysTools.FontSize_ToFit_Auto(header, subtext, 4, 20, True), FontStyle.Regular)
        If oldAuxFont IsNot Nothing Then oldAuxFont.Dispose()
        header.AuxText = subtext

    End Sub

End Module
