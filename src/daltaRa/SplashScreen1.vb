Imports daltaRa.BusinessLayer.Helpers
Imports daltaRa.Common
Imports daltaRa.BusinessLayer.Extensions
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.Presentation

Public NotInheritable Class SplashScreen1

#Region "Constructor"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

#Region "Declarations"

    Public ProcessDescription As New pnl_SimplePanel
    Public Details As New pnl_SimplePanel

#End Region

#Region "Event Handlers"

    Private Sub SplashScreen1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Double buffering with user painting reduces flicker while the form fades.
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        Me.Height = sn(360)
        Me.Width = sn(542)

        Me.Refresh()

        '========================================================
        'REMEMBER! Use 'OPACITY PROPERTY AS OPACITY PROPERTY WILL DRAW UI-ELEMENTS AS TRANSPARENT, NOT THE INDIVDUAL COLOUR PROPERTIES
        'REMEMBER! ALL except 'IMAGE' WILL BE TRANSPARENT IN THIS CASE - IMAGE ALSO TENDS THE INHERET TRANSPARENCY FROM CONTROL-COLOR
        Opacity = 0
        TopMost = True
        Me.Visible = False

        ' This colour becomes the TransparencyKey after the back layer is built, so every pixel of
        ' it is see-through. It must stay distinct from lightColDC (253,253,255), or the panels
        ' drawn in that colour would be punched through as well.
        BackColor = Color.FromArgb(255, 255, 254)

        Dim lightColDC As Color = Color.FromArgb(253, 253, 255)
        Dim bottomHeight As Integer = 0
        '======================================================================================================================


        '#####################################################################################################
        '***************** DRAW MAIN CANVAS *******************
        Dim pnl_BACKLAYER As New pnl_SplashPanel
        With pnl_BACKLAYER
            .Parent = Me
            ' The back layer overhangs the form by one pixel on each side (-1 offset, +2 size), so
            ' no strip of the keyed background shows at the edges.
            .Top = -1
            .Left = -1
            .Width = Me.Width + 2
            .Height = Me.Height + 2
            .BackColor = Color.Transparent

            .FillType = pnl_SplashPanel.eFillType.Solid

            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.MidnightBlue, Color.MidnightBlue}, New Single() {0.0F, 1.0F})

            .ColorFillSolid = lightColDC

            .Corners.All = sn(5)
            .BorderWidth = 0
            .BorderShow = False
            .BorderShow = True
            .BorderWidth = sn(3)

            ' The top padding is 15% of the back layer height. For example, a height of 362 gives
            ' 54.3, which is stored as 54. The logo's Top below is offset by this value.
            bottomHeight = CType(pnl_BACKLAYER.Height * 0.15, Integer)

            .Padding = New Padding(sn(3), bottomHeight, sn(3), sn(3))

        End With
        '========================================================
        '*************** TRANSPARENCYKEY ****************
        TransparencyKey = BackColor
        '***************************************************
        '#####################################################################################################

        '****************************************
        '* =================================================================================================================================================================================
        Dim pnlLogo As New pnl_SimplePanel
        With pnlLogo
            .Parent = pnl_BACKLAYER
            Skin_1.Set_SimplePanel_New(pnlLogo)
            .Top = bottomHeight + sn(115)
            .Left = sn(12)
            .Height = sn(30)
            .Width = sn(180)
            .ColorFillSolid = lightColDC
            .BorderWidth = 1
            .BorderShow = False
            .BackColor = lightColDC
            ' Falls back to the embedded resource logo when no application logo is set.
            .BackgroundImage = If(IsNothing(AppGlobals.GetAppLogo), Images.SetBitmap(My.Resources.daltaRa_Inst, 3, 3), AppGlobals.GetAppLogo)
            .BackgroundImageLayout = ImageLayout.Zoom
        End With
        '* ---------------------------------------------------------------------------------
        Dim pnl02 As New pnl_SimplePanel
        With pnl02
            .Parent = pnl_BACKLAYER
            Skin_1.Set_SimplePanel_New(pnl02)
            .Top = pnlLogo.Top + pnlLogo.Height + sn(10)
            .Height = sn(30)
            ' Eighty percent of the back layer width, rounded to an Integer.
            .Width = pnl_BACKLAYER.Width * 0.8
            .Left = pnlLogo.Left + sn(5)
            .ColorFillSolid = lightColDC
            .BorderWidth = 0
            .BorderShow = False
            .BackColor = lightColDC
            .TextMargin = New Padding(0, 0, 0, 0)
            .Margin = New Padding(0)
            .Padding = New Padding(0)
            .Text = AppGlobals.CompanyInfo.ApplicationName.Trim() & " - Automated Sample Preparation Application"
            .Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
            .ForeColor = Color.MidnightBlue

            .TextAlign = ContentAlignment.MiddleLeft

            .BringToFront()
        End With
        '****************************************
        With Details
            .Parent = pnl_BACKLAYER
            Skin_1.Set_SimplePanel_New(Details)
            .Top = pnlLogo.Top + pnlLogo.Height + sn(56)
            .Left = pnl_BACKLAYER.BorderWidth + pnl_BACKLAYER.Padding.Left + sn(3)
            ' This fills the rest of the back layer for now.
            .Height = pnl_BACKLAYER.Height - pnl_BACKLAYER.BorderWidth - pnl_BACKLAYER.Padding.Bottom - .Top - 2 ' To accommodate new layout
            .Width = pnl_BACKLAYER.Width - .Left - pnl_BACKLAYER.BorderWidth - pnl_BACKLAYER.Padding.Right - 1
            .ColorFillSolid = Color.FromArgb(240, 240, 255)
            .BorderWidth = 0
            .BorderShow = False
            .BackColor = lightColDC
            .Text = ""
            .Corners.All = 0
            ' Details takes the back layer's lower corners, so its fill follows the rounded bottom
            ' of the frame.
            .Corners.LowerLeft = pnl_BACKLAYER.Corners.LowerLeft
            .Corners.LowerRight = pnl_BACKLAYER.Corners.LowerRight
            .BringToFront()
        End With
        '------------------------------------------------------
        With ProcessDescription
            .Parent = Details
            Skin_1.Set_SimplePanel_New(ProcessDescription)
            .ColorFillSolid = Color.Transparent
            .BorderWidth = 0
            .BorderShow = False
            .Top = sn(5)
            .Width = sn(300)
            .Height = sn(20)
            .Left = sn(5)
            .TextAlign = ContentAlignment.BottomLeft
            .ForeColor = Color.Black
            .Font = eFont.Font("Calibri", sn(11), FontStyle.Regular)
            .Text = ""
        End With
        '******************************************************
        Dim Description As String = ""

        Dim lblAddress As New pnl_SimplePanel
        With lblAddress
            .Parent = Details
            Skin_1.Set_SimplePanel_New(lblAddress)
            .ColorFillSolid = Color.Transparent
            .BorderWidth = 0
            .BorderShow = False
            .Top = sn(5)
            .Width = sn(500)
            .Height = sn(20)
            ' Right-aligned inside Details, so Details.Width must be set before this line.
            .Left = Details.Width - .Width - sn(5)
            .TextAlign = ContentAlignment.MiddleRight
            .ForeColor = Color.Black
            .Font = eFont.Font("Calibri", sn(11), FontStyle.Regular)
            Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
            .Text = AppGlobals.GetSoftwareVersion(asm, AppGlobals.softwareVersionCustomString, True)
        End With

        Dim now_DateTime As New daltaRaDateTime

        '------------------------------------------------------------------

        Dim lblCreditRight As New pnl_SimplePanel
        With lblCreditRight
            .Parent = Details
            Skin_1.Set_SimplePanel_New(lblCreditRight)
            .ColorFillSolid = Color.Transparent
            .BorderWidth = 0
            .BorderShow = False
            .Top = lblAddress.Top + lblAddress.Height + sn(3)
            .Width = sn(200)
            .Height = sn(40)
            .Left = Details.Width - .Width - sn(5)
            Dim year As String = ""
            .Text = "© 2017-" & now_DateTime.GetYear() & " daltaRa Pty Ltd" & vbNewLine & "All rights reserved"
            .Font = eFont.Font("Calibri", sn(11), FontStyle.Regular)
            .TextAlign = ContentAlignment.MiddleRight
            .ForeColor = Color.Black
        End With

        Details.Height = lblCreditRight.Top + lblCreditRight.Height + sn(3)
        Me.Height = Details.Top + Details.Height + sn(5)
        Me.Refresh()


        ' The back layer is re-sized after the form shrinks so that the two-pixel overhang is
        ' kept.
        pnl_BACKLAYER.Height = Me.Height + 2
        pnl_BACKLAYER.Refresh()

        '---------------------------------------------------------------------
        Me.Visible = True

        ' The flag stays true until FormClosing clears it.
        AppGlobals.splashScreenShowing = True

        ' Opacity was set to 0 before the form became visible, so the form only appears through
        ' this fade.
        Transition.fade_in(Me, 6)

        ' This subscription must be removed when the form closes (see MainForm_FormClosing).
        ' Otherwise the router keeps calling into a closed form.
        AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand

    End Sub

    Private Sub SplashScreen1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        AppGlobals.splashScreenShowing = False


    End Sub

    ''' <summary>
    ''' Both FormClosing handlers run for the same event: one clears the flag and the other
    ''' unsubscribes.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand

    End Sub

#End Region

#Region "Event Handling"

    Private Sub OnGraphicCommand(sender As Object, args As wfGraphicEventArgs)

        ' Active_Form is reassigned on every command, before the interpreter runs.
        Active_Form = Me
        If SystemSettings.showOnGraphics Then
            System.Console.WriteLine("OnGraphics = " & Active_Form.Name)
        End If

        Try

            ' Router commands may be raised off the UI thread. Invoke marshals them to the form's
            ' thread and blocks the caller until the interpreter returns.
            If Me.InvokeRequired Then
                Dim d As New wfGraphicEventDelegate(AddressOf Graphics_Interpreter.Graphic_Handler)
                Me.Invoke(d, New Object() {args})
            Else
                Graphics_Interpreter.Graphic_Handler(args)
            End If

        Catch ex As Exception
            DebugHelper.WriteDebug(ex.ToString)
        End Try


    End Sub

#End Region


End Class
