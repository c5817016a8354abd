Option Explicit On
Imports System.ComponentModel
Imports System.Drawing.Text
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports daltaRa.Presentation
Imports daltaRa.Common
Imports daltaRa.Connectivity
Imports daltaRa.PresentationLayer.Models

Public Class ErrorDesc
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

    Public Const K_HELP_NOT_AVAILABLE As String = "Not Available"

    Private MyOwner As Form

    Private Desc_type As Declarations.DescriptionType

    Private Group_Index As Integer

    Private Task_Index As Integer

    Private ErrorScrollHolder As pnl_SimplePanel

    Private mRtfDialog As RTFForm
    Private ErrorHolder As pnl_SimplePanel
    Public TextUpArrow As but_IndentedRound
    Public TextDwnArrow As but_IndentedRound
    Private TopLine As Integer
    Private ButValidationErrors As but_SimpleButton
    Private ButValidationWarnings As but_SimpleButton
    Private ButValidationInfo As but_SimpleButton
    Private ErrorData As Error_Data
    ''' <summary>
    ''' ButSelect takes an err_Type, but ErrorDesc_Load passes an ErrType. This works only because
    ''' Errors, Warnings and Info have the values 0, 1 and 2, the same as eError, eWarning and
    ''' eInfo. Reordering either enum changes which tab opens.
    ''' </summary>
    Private Enum ErrType
        Errors = 0
        Warnings
        Info
    End Enum
    Private Structure Error_Data
        Public Error_RTF As String
        Public Warning_RTF As String
        Public Info_RTF As String
        Public HasErrors As Boolean
        Public HasWarnings As Boolean
        Public HasInfo As Boolean
    End Structure
    Private NoOfLines As Integer = -1
    Private mLines() As RC_Line
    Private mStartGroup As Integer = -1
    Private mEndGroup As Integer = -1
    Private mStartTask As Integer = -1
    Private mEndTask As Integer = -1

    Private Enum err_Type
        eError
        eWarning
        eInfo
        eHeader
        eSubHeader
        eHeadSpacer
    End Enum

    Private Enum err_Cause
        nono
        General
        Source
        Output
    End Enum

    Private HeaderPanel_new As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub Dialog_ContentsResized(ByVal sender As Object, ByVal e As System.Windows.Forms.ContentsResizedEventArgs)
        ' The text box grows to the full content height plus 10 and is never shorter than the
        ' holder. ErrorHolder clips it, and scrolling moves its Top. The arrows appear only when
        ' the content is taller than the holder.
        If (e.NewRectangle.Height + 10) > ErrorHolder.Height Then
            mRtfDialog.Height = e.NewRectangle.Height + 10
        Else
            mRtfDialog.Height = ErrorHolder.Height
        End If
        If mRtfDialog.Height > ErrorHolder.Height Then
            TextUpArrow.Visible = True
            TextDwnArrow.Visible = True
        Else
            TextUpArrow.Visible = False
            TextDwnArrow.Visible = False
        End If
        mRtfDialog.Width = ErrorHolder.Width - mRtfDialog.Left
    End Sub

    Private Sub ErrorDesc_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
    End Sub

    Private Sub ErrorDesc_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Me.Finalize()
    End Sub

    Private Sub ErrorDesc_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
    End Sub

    Private Sub ErrorDesc_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '  Define the size of the Window
        ' -------------------------------
        SysTools.SetPos(Me)

        Me.Show()

        Transition.fade_in(Me, 3)

        ErrorData = New Error_Data()
        ErrorData = ConstructRTFErrorString()
        ButValidationErrors.Enabled = False
        ButValidationWarnings.Enabled = False
        ButValidationInfo.Enabled = False
        ' The checks run from lowest to highest priority, so each later match overrides the one
        ' before: errors beat warnings, and warnings beat info. If nothing is found, all three
        ' buttons stay disabled and the Errors tab is still selected.
        Dim SError As ErrType = ErrType.Errors
        If ErrorData.HasInfo Then
            ButValidationInfo.Enabled = True
            SError = ErrType.Info
        End If
        If ErrorData.HasWarnings Then
            ButValidationWarnings.Enabled = True
            SError = ErrType.Warnings
        End If
        If ErrorData.HasErrors Then
            ButValidationErrors.Enabled = True
            SError = ErrType.Errors
        End If
        ButSelect(SError)

        mRtfDialog.SettingUp = False
        TopLine = 0
        SetArrows()

        Me.Top = 0

    End Sub

    Public Sub LoadForm(ByVal sender As Form)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.DoubleBuffer Or ControlStyles.SupportsTransparentBackColor, True)
        Opacity = 0.0
        SendToBack()

        Header_New.SetSize_New(Me, False, True, True, True)
        Visible = False
        DrawHeader_New()
        SetHeaderText("Workflow Faults and Warnings//" & EditWorkFlow.Name)
        DisplayTextEditor()

    End Sub

    Private Sub DrawHeader_New()
        Header_New.DrawPageHeader_New_3(Me, HeaderPanel_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)

    End Sub
    Private Sub SetHeaderText(ByVal text As String)
        Call Header_New.HeaderText(HeaderPanel_new, text)

    End Sub

    Private Sub TestRun()
        With mRtfDialog
            '//set initial font to a red bold font for a header title
            .Clear()
            .SelectionFont = New Font("Arial", 16)

            '//insert our title text into the RichTextBox
            .SelectedText = "The following is a list of bulleted items:\n"

            '//switch to normal font for list of bullet points
            .SelectionFont = New Font("Arial", 12)

            '//enable bullet
            .SelectionBullet = True

            '//set the color for our first point
            .SelectionColor = Color.Red
            '//insert first point
            .SelectedText = "Apples\n"
            '//set the color for our second point
            .SelectionFont = New Font("Arial", 12)
            .SelectionColor = Color.Orange
            '//insert second point
            .SelectedText = "Oranges\n"

            '//set the color for our third point
            .SelectionFont = New Font("Arial", 12)
            .SelectionColor = Color.Purple
            '//insert third point
            .SelectedText = "Grapes\n"

            '//disable bullet
            .SelectionBullet = False
            '//set font and enter new line for final sentencing
            .SelectionFont = New Font("Arial", 16)
            .SelectedText = "Bulleted Text Complete!"

        End With
    End Sub
    Private Sub DisplayTextEditor()

#Region " Text Editor Display "
        Dim TextDisplay As New pnl_SimplePanel
        With TextDisplay
            .Parent = Me
            Skin_1.Set_SimplePanel_New(TextDisplay)
            .Left = Skin_1.Skin.Background.FramePos_left + SysTools.sn(20)
            .Width = SystemSettings.frmPageWidth - .Left - SysTools.sn(60)
            .Top = Skin_1.Skin.Background.FramePos_top + SysTools.sn(15)
            .Height = SysTools.sn(44)
            .BorderShow = False
            .BorderWidth = 0
        End With

        ButValidationErrors = New but_SimpleButton
        With ButValidationErrors
            .Parent = TextDisplay

            .Height = TextDisplay.Height
            Call Skin_1.Set_SimpleButton_New(ButValidationErrors, Nothing)
            .Top = 0
            .Left = 0
            .Width = SysTools.sn(150)
            .Padding = New Padding(0, 0, 0, SysTools.sn(10))
            .Text = "Errors"
            .HLForecolor = Color.White
            .ForeColor = Color.Red
            .BorderShow = True
            .BorderWidth = 1
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin_1.Skin.DarkGray, Skin_1.Skin.DarkGray}, New Single() {0, 1})
            .HLStyle = but_SimpleButton.eHLStyle.None
            .DisabledTextCol = Skin_1.Skin.DisabledColor
            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin_1.Skin.DisabledColor, Skin_1.Skin.DisabledColor}, New Single() {0, 1})
            .HLColorClickSolid = Skin_1.Skin.Panels.PanelColor
        End With
        AddHandler ButValidationErrors.ButCLick, AddressOf ButErr_Click

        ButValidationWarnings = New but_SimpleButton
        With ButValidationWarnings
            .Parent = TextDisplay
            .Height = TextDisplay.Height
            Call Skin_1.Set_SimpleButton_New(ButValidationWarnings, Nothing)
            .Top = 0
            .Left = ButValidationErrors.Left + ButValidationErrors.Width + SysTools.sn(10)
            .Width = ButValidationErrors.Width
            .Padding = New Padding(0, 0, 0, SysTools.sn(10))
            .Text = "Warnings"
            .HLForecolor = Color.White
            .ForeColor = Color.Orange
            .BorderShow = True
            .BorderWidth = 1
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin_1.Skin.DarkGray, Skin_1.Skin.DarkGray}, New Single() {0, 1})
            .HLStyle = but_SimpleButton.eHLStyle.None
            .DisabledTextCol = Skin_1.Skin.DisabledColor
            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin_1.Skin.DisabledColor, Skin_1.Skin.DisabledColor}, New Single() {0, 1})
            .HLColorClickSolid = Skin_1.Skin.Panels.PanelColor
        End With
        AddHandler ButValidationWarnings.ButCLick, AddressOf ButWarn_Click

        ButValidationInfo = New but_SimpleButton
        With ButValidationInfo
            .Parent = TextDisplay
            .Height = TextDisplay.Height
            Call Skin_1.Set_SimpleButton_New(ButValidationInfo, Nothing)
            .Top = 0
            .Left = ButValidationWarnings.Left + ButValidationWarnings.Width + SysTools.sn(10)
            .Width = ButValidationErrors.Width
            .Padding = New Padding(0, 0, 0, SysTools.sn(10))
            .Text = "Information"
            .HLForecolor = Color.White
            .ForeColor = Color.Green
            .BorderShow = True
            .BorderWidth = 1
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin_1.Skin.DarkGray, Skin_1.Skin.DarkGray}, New Single() {0, 1})
            .HLStyle = but_SimpleButton.eHLStyle.None
            .DisabledTextCol = Skin_1.Skin.DisabledColor
            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin_1.Skin.DisabledColor, Skin_1.Skin.DisabledColor}, New Single() {0, 1})
            .HLColorClickSolid = Skin_1.Skin.Panels.PanelColor
        End With
        AddHandler ButValidationInfo.ButCLick, AddressOf ButNotes_Click


        ErrorScrollHolder = New pnl_SimplePanel
        With ErrorScrollHolder
            .Parent = Me
            Skin_1.Set_SimplePanel_New(ErrorScrollHolder)
            .Left = TextDisplay.Left
            .Width = TextDisplay.Width
            .Top = TextDisplay.Top + TextDisplay.Height
            .Height = SystemSettings.frmPageHeight - .Top - SysTools.sn(20)
            .Corners.All = Skin_1.Skin.Panels.PanelCornerRadius
            .ColorFillSolid = Skin_1.Skin.Panels.PanelColor
            .BorderShow = False
            .BorderWidth = 0
        End With


        'Up arrow
        TextUpArrow = New but_IndentedRound
        With TextUpArrow
            .Parent = Me
            Call Skin_1.Set_ArrowButton_New(TextUpArrow, Declarations.ButtonDirection.Up)
            .Tag = "List"
            .Enabled = False
            .Width = SysTools.sn(36)
            .Height = SysTools.sn(36)
            ' The arrows sit to the right of the panel, sn(20) above and below its vertical
            ' middle.
            .Top = ErrorScrollHolder.Top + ErrorScrollHolder.Height / 2 - .Height - SysTools.sn(20)
            .Left = ErrorScrollHolder.Left + ErrorScrollHolder.Width + SysTools.sn(5)
        End With
        AddHandler TextUpArrow.ButCLick, AddressOf UpTextArrow_Click

        'Down arrow
        TextDwnArrow = New but_IndentedRound
        With TextDwnArrow
            .Parent = Me
            Call Skin_1.Set_ArrowButton_New(TextDwnArrow, Declarations.ButtonDirection.Down)
            .Enabled = False
            .Tag = "List"
            .Width = SysTools.sn(36)
            .Height = SysTools.sn(36)
            .Left = TextUpArrow.Left
            .Top = ErrorScrollHolder.Top + ErrorScrollHolder.Height / 2 + SysTools.sn(20)
        End With
        AddHandler TextDwnArrow.ButCLick, AddressOf DownTextArrow_Click

        ErrorHolder = New pnl_SimplePanel
        With ErrorHolder
            .Parent = ErrorScrollHolder

            Skin_1.Set_SimplePanel_New(ErrorHolder)
            .Top = SysTools.sn(10)
            .Left = SysTools.sn(10)
            .BorderShow = False
            .BorderWidth = 0
            ' ErrorHolder is inset by sn(10) on every side of ErrorScrollHolder. mRtfDialog sits
            ' inside it at Left 1 and scrolls by changing its Top.
            .Width = ErrorScrollHolder.Width - (.Left * 2)
            .Height = ErrorScrollHolder.Height - (.Top * 2)
        End With

        mRtfDialog = New RTFForm
        With mRtfDialog
            .Parent = ErrorHolder
            .BorderStyle = BorderStyle.None
            .Dock = System.Windows.Forms.DockStyle.None
            .BackColor = Skin_1.Skin.Panels.PanelColor
            .Top = 0
            .Left = 1
            .Width = ErrorHolder.Width - (.Left * 2)
            .Height = ErrorHolder.Height
            .Multiline = True
            ' Scroll bars are off, so scrolling happens only by moving the box inside ErrorHolder
            ' with the arrow buttons.
            .ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
            .ReadOnly = True
            .Visible = False
            .SelectionProtected = True
        End With
        AddHandler mRtfDialog.ScrollValue, AddressOf Changescroll
        AddHandler mRtfDialog.LinkClicked, AddressOf LinkClicked
        AddHandler mRtfDialog.ContentsResized, AddressOf Dialog_ContentsResized


#End Region

    End Sub

    Private Function RTFHeader(ByVal which As Integer) As String
        Dim S As String = ""
        If which = 1 Then
            S = S & "{\rtf1\ansi\ansicpg1252\deff0\deflang1033\deflangfe1033{\fonttbl{\f0\fswiss\fprq2\fcharset0 Arial;}{\f1\fnil\fcharset0 Calibri;}}" & vbCrLf
            S = S & "{\colortbl ;\red255\green255\blue0;\red255\green255\blue255;\red128\green128\blue128;\red0\green255\blue255;\red150\green170\blue200;\red50\green50\blue50;\red100\green100\blue0}" & vbCrLf
            S = S & "{\*\generator Msftedit 5.41.21.2510;}\viewkind5\uc1{\*\background{\shp{\*\shpinst" & vbCrLf
            S = S & "{\sp{\sn fillType}{\sv 0}}" & vbCrLf
            S = S & "{\sp{\sn fillColor}{\sv 0}}" & vbCrLf
            S = S & "{\sp{\sn fillBackColor}{\sv 0}}" & vbCrLf
            S = S & "{\sp{\sn fillFocus}{\sv 0}}" & vbCrLf
            S = S & "{\sp{\sn fillBlip}{\sv {\pict\wmetafile0\picscalex1\picscaley1" & vbCrLf
            S = S & "}}}}}}"

        ElseIf which = 2 Then

            ' This form uses only RTFHeader(2). FormatError's colour numbers refer to this table:
            ' \cf1 is yellow (255,255,0) for headers, \cf2 white for body text, and \cf3 grey for
            ' /info/ lines. Entry 0 is the default colour.
            S = S & "{\rtf1\ansi\ansicpg1252\deff0\deflang1033\deflangfe1033{\fonttbl{\f0\fswiss\fprq2\fcharset0 Arial;}{\f1\fnil\fcharset0 Calibri;}}" & vbCrLf
            S = S & "{\colortbl ;"
            S = S & "\red255\green255\blue0;"
            S = S & "\red255\green255\blue255;"
            S = S & "\red170\green170\blue170;"
            S = S & "\red0\green255\blue255;"
            S = S & "\red200\green200\blue200;"
            S = S & "\red50\green50\blue50;"
            S = S & "\red0\green0\blue0;"
            S = S & "\red100\green100\blue0;}" & vbCrLf
            S = S & "{\*\generator Msftedit 5.41.21.2510;}\viewkind4\uc1\pard\sa200\sl276\slmult1\cf1\lang9"

        ElseIf which = 3 Then

            S = S & "{\rtf1\ansi\ansicpg1252\deff0\deflang1033\deflangfe1033{\fonttbl{\f0\fswiss\fprq2\fcharset0 Arial;}{\f1\fnil\fcharset0 Calibri;}}" & vbCrLf
            S = S & "{\colortbl ;"
            S = S & "\red0\green0\blue0;"
            S = S & "\red0\green0\blue200;"
            S = S & "\red70\green70\blue70;}" & vbCrLf
            S = S & "{\*\generator Msftedit 5.41.21.2510;}\viewkind4\uc1\pard\sa200\sl276\slmult1\cf1\lang9"
        End If
        Return S
    End Function

    ''' <summary>
    ''' The ":-" paragraph marks a separator. DrawLines finds each ":-", blanks it and draws a white
    ''' line at that spot, so this text must match lineText in DrawLines.
    ''' </summary>
    Private lineRFT As String = "\pard\pard\ :-\par"

    Private Function ConstructRTFErrorString() As Error_Data
        Dim t_ex As String = ""
        Dim t_warn As String = ""
        Dim t_info As String = ""
        ' Each counter starts at -1, so the first entry of a category brings it to 0. That entry
        ' opens the string with RTFHeader(2), and every later entry is preceded by lineRFT. The
        ' "}" added at the end closes the open RTF group, so a category with no entries ends up as
        ' just "}".
        Dim E As New Error_Data()
        'For Information
        Dim ErrCount As Integer = -1
        Dim warnCount As Integer = -1
        Dim infoCount As Integer = -1
        ' Within each task, entries are added in this order: info, warning, source warning, output
        ' warning, error, source error, output error. An entry is written only when its flag is
        ' set and its text is not empty.
        For G As Integer = 0 To EditWorkFlow.TaskGroups.Count - 1
            For T As Integer = 0 To EditWorkFlow.TaskGroups(G).Tasks.Count - 1
                ' Validation_Status uses the same group and task positions as
                ' EditWorkFlow.TaskGroups, so the validator results must hold one entry per task,
                ' in the same order.
                Dim V As Workflow.wfValidator.ValidationStatus = Workflow.wfValidator.Validation_Status(G)(T)
                'Check Info Text
                If (V.HasInfo) And (V.InfoText <> String.Empty) Then
                    E.HasInfo = True
                    infoCount += 1
                    If infoCount = 0 Then
                        t_info = Me.RTFHeader(2)
                        t_info = t_info & FormatError(err_Type.eHeader, V.TaskHeader)
                        t_info = t_info & Me.FormatError(err_Type.eInfo, V.InfoText)
                    Else
                        t_info = t_info & Me.lineRFT
                        t_info = t_info & FormatError(err_Type.eHeader, V.TaskHeader)
                        t_info = t_info & FormatError(err_Type.eInfo, V.InfoText)
                    End If

                End If
                'Check Warning Text
                If (V.HasWarnings) And (V.WarningText <> String.Empty) Then
                    E.HasWarnings = True
                    warnCount += 1
                    If warnCount = 0 Then
                        t_warn = Me.RTFHeader(2)
                        t_warn = t_warn & FormatError(err_Type.eHeader, V.TaskHeader)
                        t_warn = t_warn & FormatError(err_Type.eWarning, V.WarningText)
                    Else

                        t_warn = t_warn & Me.lineRFT
                        t_warn = t_warn & FormatError(err_Type.eHeader, V.TaskHeader)
                        t_warn = t_warn & FormatError(err_Type.eWarning, V.WarningText)
                    End If
                End If
                'check for source warnings
                If (V.HasSourceWarnings) And (V.SourceWarningText <> String.Empty) Then
                    E.HasWarnings = True
                    warnCount += 1
                    If warnCount = 0 Then
                        t_warn = Me.RTFHeader(2)
                        t_warn = t_warn & FormatError(err_Type.eHeader, V.TaskHeader)
                        t_warn = t_warn & FormatError(err_Type.eWarning, V.SourceWarningText)
                        t_warn = t_warn & CreateSubHeader(G, T, err_Cause.Source)
                    Else

                        t_warn = t_warn & Me.lineRFT
                        t_warn = t_warn & FormatError(err_Type.eHeader, V.TaskHeader)
                        t_warn = t_warn & FormatError(err_Type.eWarning, V.SourceWarningText)
                        t_warn = t_warn & CreateSubHeader(G, T, err_Cause.Source)
                    End If
                End If
                'check for output warnings
                If (V.HasOutputWarnings) And (V.OutputWarningText <> String.Empty) Then
                    E.HasWarnings = True
                    warnCount += 1
                    If warnCount = 0 Then
                        t_warn = Me.RTFHeader(2)
                        t_warn = t_warn & FormatError(err_Type.eHeader, V.TaskHeader)
                        t_warn = t_warn & FormatError(err_Type.eWarning, V.OutputWarningText)
                        t_warn = t_warn & CreateSubHeader(G, T, err_Cause.Output)
                    Else

                        t_warn = t_warn & Me.lineRFT

                        t_warn = t_warn & FormatError(err_Type.eHeader, V.TaskHeader)
                        t_warn = t_warn & FormatError(err_Type.eWarning, V.OutputWarningText)
                        t_warn = t_warn & CreateSubHeader(G, T, err_Cause.Output)
                    End If
                End If
                'Check Error Text
                If (V.HasErrors) And (V.ErrorText <> String.Empty) Then
                    E.HasErrors = True
                    ErrCount += 1
                    If ErrCount = 0 Then
                        t_ex = Me.RTFHeader(2)

                        t_ex = t_ex & FormatError(err_Type.eHeader, V.TaskHeader)


                        t_ex = t_ex & FormatError(err_Type.eError, V.ErrorText)
                    Else

                        t_ex = t_ex & Me.lineRFT

                        t_ex = t_ex & FormatError(err_Type.eHeader, V.TaskHeader)

                        t_ex = t_ex & FormatError(err_Type.eError, V.ErrorText)
                    End If
                End If
                'check for source errors
                If (V.HasSourceErrors) And (V.SourceErrorText <> String.Empty) Then
                    E.HasErrors = True
                    ErrCount += 1
                    If ErrCount = 0 Then
                        t_ex = Me.RTFHeader(2)
                        t_ex = t_ex & FormatError(err_Type.eHeader, V.TaskHeader)

                        t_ex = t_ex & FormatError(err_Type.eError, V.SourceErrorText)
                        t_ex = t_ex & CreateSubHeader(G, T, err_Cause.Source)
                    Else

                        t_ex = t_ex & Me.lineRFT
                        t_ex = t_ex & FormatError(err_Type.eHeader, V.TaskHeader)


                        t_ex = t_ex & FormatError(err_Type.eError, V.SourceErrorText)
                        t_ex = t_ex & CreateSubHeader(G, T, err_Cause.Source)
                    End If
                End If

                'check for output errors
                If (V.HasOutputErrors) And (V.OutputErrorText <> String.Empty) Then
                    E.HasErrors = True
                    ErrCount += 1
                    If ErrCount = 0 Then
                        t_ex = Me.RTFHeader(2)

                        t_ex = t_ex & FormatError(err_Type.eHeader, V.TaskHeader)
                        t_ex = t_ex & FormatError(err_Type.eError, V.OutputErrorText)
                        t_ex = t_ex & CreateSubHeader(G, T, err_Cause.Output)
                    Else
                        t_ex = t_ex & Me.lineRFT

                        t_ex = t_ex & FormatError(err_Type.eHeader, V.TaskHeader)

                        t_ex = t_ex & FormatError(err_Type.eError, V.OutputErrorText)
                        t_ex = t_ex & CreateSubHeader(G, T, err_Cause.Output)
                    End If
                End If

            Next
        Next

        'and now add the General_Error_Validation_Status fields
        For J As Integer = 0 To Workflow.wfValidator.GeneralError_Validation_Status.Count - 1
            ' General statuses are checked by flag only, with no empty-text test, and they get no
            ' task header and no affected-task list.
            Dim V As Workflow.wfValidator.ValidationStatus = Workflow.wfValidator.GeneralError_Validation_Status(J)
            If V.HasInfo Then
                infoCount = infoCount + 1
                E.HasInfo = True
                If infoCount = 0 Then t_info = Me.RTFHeader(2) Else t_info = t_info & Me.lineRFT
                t_info = t_info & FormatError(err_Type.eInfo, V.InfoText)
            End If
            If V.HasWarnings Then
                warnCount += 1
                E.HasWarnings = True
                If warnCount = 0 Then t_warn = Me.RTFHeader(2) Else t_warn = t_warn & Me.lineRFT
                t_warn = t_warn & FormatError(err_Type.eWarning, V.WarningText)
            End If
            If V.HasErrors Then
                ErrCount += 1
                E.HasErrors = True
                If ErrCount = 0 Then t_ex = Me.RTFHeader(2) Else t_ex = t_ex & Me.lineRFT
                t_ex = t_ex & FormatError(err_Type.eError, V.ErrorText)
            End If

        Next
        If Not IsNothing(EditWorkFlow.TaskGroups) Then
            'were using this case to handle the General error/warning/Info messages
            'no tasks or task groups created yet.
            E.Error_RTF = t_ex & "}"
            E.Warning_RTF = t_warn & "}"
            E.Info_RTF = t_info & "}"
        Else
            ' there are no task groups or tasks created
            ' and the General Validation Status errors are null.
            E.HasErrors = False
            E.HasInfo = False
            E.HasWarnings = False

            E.Info_RTF = ""
            E.Warning_RTF = ""
            E.Error_RTF = ""
        End If
        Return E
    End Function

    Private Function CreateHeader(ByVal groupindex As Integer, ByVal taskIndex As Integer, ByVal faultHeader As String) As String

        Dim S As String = ""

        S = S & FormatError(err_Type.eHeader, faultHeader)
        Return S
    End Function

    ''' <summary>
    ''' Builds the "Other tasks affected:" list for a source or output fault, wrapped into lines
    ''' that fit the text box. Items are "G:T" position strings; "*:*" and the task itself are
    ''' skipped.
    ''' </summary>
    Private Function CreateSubHeader(ByVal groupIndex As Integer, ByVal taskIndex As Integer, ByVal cause As err_Cause) As String
        Dim tList As New Collections.Generic.List(Of String)
        Dim subHeader As String = ""
        Dim rtfLine As String = ""
        Dim taskID As String = ""
        Dim colCount As Integer = 0
        Dim tTemp As New List(Of String)
        If cause = err_Cause.Source Then
            tTemp = Workflow.wfValidator.Validation_Status(groupIndex)(taskIndex).AffectedTasks_Source
        ElseIf cause = err_Cause.Output Then
            tTemp = Workflow.wfValidator.Validation_Status(groupIndex)(taskIndex).AffectedTasks_Output
        End If
        For Each item As String In tTemp
            If item <> "*:*" Then
                Dim G As Integer = SysTools.GetSplit(0, item, ":", False)
                Dim T As Integer = SysTools.GetSplit(1, item, ":", False)
                If (G = groupIndex) And (T = taskIndex) Then Continue For
                If EditWorkFlow.TaskGroups(G).Tasks.Count = 1 Then
                    ' Group numbers are shown starting from 1. A task in a single-task group at
                    ' group 0 is labelled "1. Name"; in a larger group, the letter from
                    ' GetSequentialTaskLetter follows the number.
                    taskID = String.Format("{0}. {1}  ", G + 1, EditWorkFlow.TaskGroups(G).Tasks(T).Name)
                ElseIf EditWorkFlow.TaskGroups(G).Tasks.Count > 1 Then
                    taskID = String.Format("{0}{1}. {2}  ", G + 1, Helpers.GetSequentialTaskLetter(T), EditWorkFlow.TaskGroups(G).Tasks(T).Name)
                End If

                If colCount = 0 Then
                    rtfLine = "Other tasks affected: " & String.Format("[ {0} ]  ", taskID)
                    colCount = colCount + 1
                Else
                    rtfLine = String.Format("[ {0} ]  ", taskID)
                    colCount = colCount + 1
                End If

                ' Wrapping measures the pending line against mRtfDialog.Width - sn(30), so the
                ' text box must already be sized when the strings are built. A chunk that does not
                ' fit starts a new line, and a chunk wider than the limit still gets a line of its
                ' own.
                If (SysTools.GetTextWidth(subHeader & rtfLine, Me.mRtfDialog, Me.mRtfDialog.Font) > (mRtfDialog.Width - SysTools.sn(30))) Then

                    tList.Add(subHeader)
                    subHeader = rtfLine
                Else
                    subHeader = subHeader & rtfLine
                End If
            End If
        Next
        ' The last partial line is always added. With no other tasks, the list holds one empty
        ' string and an empty indented line is written.
        tList.Add(subHeader)
        If Not IsNothing(tList) Then
            Return FormatSubHeader(tList)
        Else
            Return ""
        End If

    End Function
    Private Function CreateSubHeader_old(ByVal groupIndex As Integer, ByVal taskIndex As Integer, ByVal cause As err_Cause) As String
        Dim tList As String = ""
        For Each item As String In Workflow.wfValidator.Validation_Status(groupIndex)(taskIndex).TasksUsingGroup

            If item <> "*:*" Then
                Dim G As Integer = SysTools.GetSplit(0, item, ":", False)
                Dim T As Integer = SysTools.GetSplit(1, item, ":", False)
                If (G = groupIndex) And (T = taskIndex) Then Continue For
                If cause = err_Cause.Source Then
                    If Workflow.wfValidator.Validation_Status(G)(T).HasSourceErrors = False Then
                        Continue For
                    End If
                ElseIf cause = err_Cause.Output Then
                    If Workflow.wfValidator.Validation_Status(G)(T).HasOutputErrors = False Then
                        Continue For
                    End If
                End If
                If tList = "" Then
                    tList = "Other tasks affected: "
                End If
                If EditWorkFlow.TaskGroups(G).Tasks.Count = 1 Then
                    tList = tList & String.Format("[ {0}. {1} ]  ", G + 1, EditWorkFlow.TaskGroups(G).Tasks(T).Name)
                ElseIf EditWorkFlow.TaskGroups(G).Tasks.Count > 1 Then
                    tList = tList & String.Format("[ {0}{1}. {2} ]  ", G + 1, Helpers.GetSequentialTaskLetter(T), EditWorkFlow.TaskGroups(G).Tasks(T).Name)
                End If
            End If
        Next
        If Not IsNothing(tList) Then

            Return FormatError(err_Type.eSubHeader, tList)
        Else
            Return ""
        End If

    End Function

    Private Function FormatSubHeader(ByVal errtext As Collections.Generic.List(Of String)) As String
        If IsNothing(errtext) Then Return ""
        Dim RFT As String = ""
        mRtfDialog.SettingUp = True
        mRtfDialog.Visible = False
        mRtfDialog.Rtf = ""
        Try
            ' \fs is measured in half-points. Size6 and Size8 hold sn(22) and sn(19); they are not
            ' 6 or 8 point.
            Dim Size6 As String = "\fs" + sn(22).ToString
            Dim Size8 As String = "\fs" + sn(19).ToString


            For Each itm As String In errtext
                ' Only the first line is preceded by \pard\par, which puts one blank paragraph
                ' before the list. Every line is indented by 360 twips (a quarter inch).
                If RFT = "" Then RFT = "\pard\par\tab\li360\cf1\ul0\i0\f3\b0" & Size8 & " " & itm & "\b0\ul0\sl0\slmult0\par" Else RFT = RFT & "\tab\li360\cf1\ul0\i0\f3\b0" & Size8 & " " & itm & "\b0\ul0\sl0\slmult0\par"
            Next
        Catch ex As Exception
        End Try
        Return RFT
    End Function

    Private Function FormatError(ByVal fType As err_Type, ByVal errtext As String, Optional ByVal PrintVersion As Boolean = False) As String
        If IsNothing(errtext) Or errtext = "" Then Return ""
        Dim RFT As String = ""
        ' Every FormatError call sets SettingUp, hides mRtfDialog and wipes its Rtf, so building
        ' the category strings clears whatever the box was showing. ButSelect loads the chosen
        ' string again afterwards.
        mRtfDialog.SettingUp = True
        mRtfDialog.Visible = False
        mRtfDialog.Rtf = ""
        Try
            Dim Size6 As String = "\fs" + sn(22).ToString
            Dim Size8 As String = "\fs" + sn(19).ToString
            Dim splitText() As String
            If fType = err_Type.eHeadSpacer Then
                RFT = "\pard\par\cf1\ul\i0\f3\b" & Size6 & " " & "\b0\ul0\sl200\slmult2\par "
                Return RFT

            ElseIf fType = err_Type.eHeader Then
                ' Task headers are yellow, underlined and bold, with an empty paragraph before
                ' them.
                RFT = "\pard\par\cf1\ul\i0\f3\b" & Size6 & " " & errtext & "\b0\ul0\sl0\slmult0\par"
                Return RFT

            ElseIf fType = err_Type.eSubHeader Then
                splitText = Split(errtext, Chr(2))
                For Each itm As String In splitText
                    If RFT = "" Then RFT = "\pard\par\tab\li360\cf1\ul0\i0\f3\b0" & Size8 & " " & errtext & "\b0\ul0\sl0\slmult0\par" Else RFT = RFT & "\tab\li360\cf1\ul0\i0\f3\b0" & Size8 & " " & errtext & "\b0\ul0\sl0\slmult0\par"
                Next
                Return RFT

            ElseIf fType = err_Type.eError Or fType = err_Type.eWarning Or fType = err_Type.eInfo Then
                ' Lines are separated by Chr(2). A line may start with a prefix (<point>,
                ' <pointindent>, <indent>, <indentvol>, /info/) that chooses its layout. The
                ' prefix is removed, and lines that are blank after trimming are dropped.
                splitText = Split(errtext, Chr(2))
                For Each itm As String In splitText
                    If itm.Length > 0 And itm <> String.Empty Then
                        If itm.Trim.ToLower.StartsWith("<point>") Then
                            itm = Replace(itm, "<point>", "")
                            If itm.Trim > String.Empty Then RFT = RFT & "\pard" & Size6 & "{\pntext\f1\'B7\tab}{\*\pn\pnlvlblt\pnf1\pnindent0{\pntxtb\'B7}}\fi-360\li1288\sb200\sl276\slmult0\cf2 " & itm & "\par"


                        ElseIf itm.Trim.ToLower.StartsWith("<pointindent>") Then
                            itm = Replace(itm, "<pointindent>", "")


                            If itm.Trim > String.Empty Then RFT = RFT & "\pard" & Size6 & "{\pntext\f1\'B7\tab}{\*\pn\pnlvlblt\pnf1\pnindent0{\pntxtb\'B7}}\fi-284\li568\sl276\slmult1\cf2 " & itm & "\par"

                        ElseIf itm.Trim.ToLower.StartsWith("<indent>") Then
                            itm = Replace(itm, "<indent>", "")
                            If itm.Trim > String.Empty Then RFT = RFT & "\pard\f0" & Size6 & "\tab\li360\cf2\i0\b0 " & itm & " \li0\par"


                        ElseIf itm.Trim.ToLower.StartsWith("<indentvol>") Then
                            itm = Replace(itm, "<indentvol>", "")
                            If itm.Trim > String.Empty Then RFT = RFT & "\pard\f0" & Size6 & "\tab\tab\li568\cf2\i0\b0 " & itm & " \li0\par"
                        ElseIf itm.Trim.ToLower.StartsWith("/info/") Then
                            itm = Replace(itm, "/info/", "")
                            ' /info/ lines use colour 3, grey (170,170,170) in RTFHeader(2), in
                            ' italics at size sn(18).
                            If itm.Trim > String.Empty Then RFT = RFT & "\pard\f0\li1288\sl276\slmult0\cf3\i\b0" & "\fs" & sn(18).ToString & " " & itm & " \li0\i0\fs" & Size6 & "\par"
                        Else
                            ' Lines with no prefix have <normal>, <> and ~ removed and use colour
                            ' 2, white in RTFHeader(2).
                            itm = Replace(itm, "<normal>", "")
                            itm = Replace(itm, "<>", "")
                            itm = Replace(itm, "~", "")
                            If itm.Trim > String.Empty Then RFT = RFT & "\pard\f0" & Size6 & "\li360\cf2\i0\b0 " & itm & " \li0\par "

                        End If

                    End If
                Next
            End If

        Catch ex As Exception
            PresentationLayer.Debug.DebugHelper.WriteDebugError(ex)
        End Try
        Return RFT
    End Function

    Private Sub DrawLines()
        mRtfDialog.SettingUp = True
        ' Lines left over from the previous tab are hidden and released before the count restarts
        ' at -1.
        If NoOfLines > -1 Then
            For N As Integer = 0 To NoOfLines
                mLines(N).Visible = False
                mLines(N).Dispose()
                mLines(N) = Nothing
            Next
        End If
        NoOfLines = -1
        Dim testLoc As Integer = -1
        Console.WriteLine(mRtfDialog.Text)

        Dim lineText As String = ":-"

        'Find the markup text in the test.
        Dim testLocation As Point
        Do
            ' Find starts at testLoc + 1, so the first search begins at index 0 and each later one
            ' just after the previous match. A match at index 0 ends the loop the same way as no
            ' match.
            testLoc = mRtfDialog.Find(lineText, testLoc + 1, RichTextBoxFinds.WholeWord)
            If testLoc > 0 Then
                NoOfLines += 1
                testLocation = mRtfDialog.GetPositionFromCharIndex(testLoc)
                ' Find leaves the match selected. Replacing its two characters with two spaces
                ' hides the marker and keeps later character indices unchanged.
                mRtfDialog.SelectedText = "  "
                ReDim Preserve mLines(NoOfLines)
                mLines(NoOfLines) = New RC_Line
                With mLines(NoOfLines)
                    .Parent = mRtfDialog
                    .Color = Color.White
                    .LineWidth = 2
                    ' Each line is placed sn(10) below the top of the marker's character and runs
                    ' the full width of the text box.
                    .Top = testLocation.Y + SysTools.sn(10)
                    .Left = 0
                    .Width = mRtfDialog.Width
                End With
            Else
                Exit Do
            End If

        Loop

        mRtfDialog.SettingUp = True

    End Sub

    Public Sub InsertTextLink()
        mRtfDialog.SettingUp = True
        Dim n As Integer
        Do
            n += 1
            ' Each pass searches from the start of the text, so the loop moves on only once the
            ' markup just found is gone. The cap of 200 passes ends it otherwise, and a "[<" at
            ' index 0 also ends it.
            If Not (n < 200) Then Exit Sub
            'Find the markup text in the test.
            Dim st As Integer = mRtfDialog.Find("[<")
            Dim en As Integer
            If (st > 0 And st <> Len(mRtfDialog.Text)) Then
                en = mRtfDialog.Find(">]")
            Else
                Exit Do
            End If
            'Selected the text in the dialog.
            mRtfDialog.SelectionStart = st
            ' The selection runs from "[<" through the closing ">]". For st = 10 and en = 20 the
            ' length is 12, which covers characters 10 to 21.
            mRtfDialog.SelectionLength = en - st + 2
            'remove the [< & >]
            Dim s As String = mRtfDialog.SelectedText
            s = Replace(s, "[<", "")
            s = Replace(s, ">]", "")
            'Insert the link into the selected text 
            If (st > 0) And (en > 0) Then
                ' The text before "#" is shown as the link and the part after it becomes the
                ' target. Without "#", the target is the start index written as text.
                If InStr(s, "#") > 0 Then
                    'has a link than take the text before the "#" and make it a link to the tag after the "#"
                    Dim sp As String() = Split(s, "#")
                    mRtfDialog.InsertLink(sp(0), sp(1), st, "ERRORS")
                Else
                    mRtfDialog.InsertLink(s, st.ToString, "ERRORS")
                End If
            End If
        Loop
        mRtfDialog.SettingUp = False
    End Sub

    ''' <summary>
    ''' Down is disabled at the start (Top &gt;= 0). Up is disabled once the bottom of the text
    ''' reaches the bottom of the holder.
    ''' </summary>
    Private Sub SetArrows()
        If mRtfDialog.Top >= 0 Then
            TextDwnArrow.Enabled = False
        Else
            TextDwnArrow.Enabled = True
        End If
        If Math.Abs(mRtfDialog.Top) >= (mRtfDialog.Height - ErrorHolder.Height) Then
            TextUpArrow.Enabled = False
        Else
            TextUpArrow.Enabled = True
        End If
    End Sub


    Private Sub Changescroll(ByVal sender As Object, ByVal topvalue As Single)
        SetArrows()
    End Sub
    Private Sub UpTextArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' "Up" shows later lines: Top becomes more negative by a quarter of the holder height and
        ' stops at -(Height - holder height). With a holder 400 high and text 1000 high, each
        ' click moves 100 and stops at -600.
        If Math.Abs(mRtfDialog.Top) < (mRtfDialog.Height - ErrorHolder.Height) Then
            mRtfDialog.Top = CInt(mRtfDialog.Top - (ErrorHolder.Height * 0.25))
            If Math.Abs(mRtfDialog.Top) > (mRtfDialog.Height - ErrorHolder.Height) Then
                mRtfDialog.Top = -1 * (mRtfDialog.Height - ErrorHolder.Height)
            End If
        End If
        SetArrows()
    End Sub

    Private Sub DownTextArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Down moves back toward the start by the same step and stops Top at 0.
        If mRtfDialog.Top < 0 Then
            mRtfDialog.Top = CInt(mRtfDialog.Top + (ErrorHolder.Height * 0.25))
            If mRtfDialog.Top > 0 Then
                mRtfDialog.Top = 0
            End If
        End If
        SetArrows()

    End Sub

#Region " link clicked "
    Private Sub LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs)
        Dim S As String = String.Empty
        Dim LinkType As String = ""
        Dim LinkText As String = e.LinkText
        LinkText = LinkText.Replace("[", "")
        LinkText = LinkText.Replace("]", "")
        ' Square brackets are removed first. "text#TYPE:value" is routed by TYPE, "text#value"
        ' sends value to help, and text with no "#" is itself the help topic.
        If LinkText.Contains("#") Then 'Links only to help file 

            Dim SplitS() As String = Split(LinkText, "#")
            ' With a colon, fields 0 and 1 of the part after "#" give LinkType and S. Without a
            ' colon, LinkType is the part after "#" and S is the part before it.
            If SplitS(1).Contains(":") Then
                S = MyString.GetSplit(1, SplitS(1), ":").Trim
                LinkType = MyString.GetSplit(0, SplitS(1), ":").Trim
            Else
                S = SplitS(0).Trim
                LinkType = SplitS(1).Trim
            End If
            SplitS(1).Replace(":", "")
            ' Types are matched with Contains on upper-cased text, in the order WEB, EMAIL, INST.
            ' A type that holds one of these words anywhere goes to the first one it contains.
            If LinkType.ToUpper.Contains("WEB") Then
                If Not Web.OpenWebPage(S) Then Messages.DispMsg("Could not open your Web browser at this address" & vbCrLf & "Please open your web browser and enter this address.", "OK", Nothing)
                Exit Sub
            End If
            If LinkType.ToUpper.Contains("EMAIL") Then
                If Not Emailer.OpenEmail(S, "daltaRa Support", "") Then Messages.DispMsg("Could not access your email system" & vbCrLf & "Please send the email manually.", "OK", Nothing)
                Exit Sub
            End If

            ' The header panel is hidden while the instructions dialog is open modally, and shown
            ' again once it closes.
            If LinkType.ToUpper.Contains("INST") Then
                Dim this_form As New daltaRa.Viewer_Instructions
                this_form.LoadForm(Me, S)
                HeaderPanel_new.Hide()
                this_form.ShowDialog(Me)
                HeaderPanel_new.Show()
                this_form.Dispose()
                this_form = Nothing
                Exit Sub
            End If
            ' If no type matched, a target containing SEND does nothing. Any other target opens
            ' help on the part after "#", replacing the S taken earlier.
            If SplitS(1).ToUpper.Contains("SEND") Then
                Exit Sub
            Else
                S = SplitS(1).Trim
            End If
        Else
            S = LinkText.Trim
        End If

        Dim HelpForm As frmHelp
        HelpForm = New frmHelp
        HelpForm.LoadForm(S, daltaRa.Declarations.enumHelpType.Normal)
        HelpForm.ShowDialog()
        HelpForm.Dispose()
        HelpForm = Nothing
    End Sub
#End Region


    Private Sub ButErr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.Edit_DependantProperties.ToString, "Errors")
        ButSelect(err_Type.eError)

    End Sub

    Private Sub ButWarn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.Edit_DependantProperties.ToString, "Warnings")
        ButSelect(err_Type.eWarning)
        ' Opening the Warnings tab also clears ExtraErrorList on every task in the workflow; the
        ' other tabs do not.
        For Each gro As Workflow.wfTaskGroup In EditWorkFlow.TaskGroups
            For Each T As Tasks.Common.wfTaskBase In gro.Tasks
                T.ExtraErrorList.Clear()
            Next
        Next
    End Sub

    Private Sub ButNotes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.Edit_DependantProperties.ToString, "Information")
        ButSelect(err_Type.eInfo)
    End Sub

    Private Sub ButSelect(ByVal errType As err_Type)
        Try
            ' The box stays hidden while its text and lines are rebuilt. The Catch logs any error
            ' and shows the box again.
            mRtfDialog.Hide()

            If errType = err_Type.eError Then
                ButSelectWarn(False)
                ButSelectNotes(False)
                ' The selected tab must be set last. Each deselect call puts the panel's
                ' upper-left corner back to the rounded radius, and only selecting Errors sets it
                ' to 0, so that call has to come after the others.
                ButSelectError(True)
                mRtfDialog.Clear()
                mRtfDialog.Rtf = ErrorData.Error_RTF
            ElseIf errType = err_Type.eWarning Then
                ButSelectError(False)
                ButSelectNotes(False)
                ButSelectWarn(True)
                mRtfDialog.Clear()
                mRtfDialog.Rtf = ErrorData.Warning_RTF
            ElseIf errType = err_Type.eInfo Then
                ButSelectWarn(False)
                ButSelectError(False)
                ButSelectNotes(True)
                mRtfDialog.Clear()
                mRtfDialog.Rtf = ErrorData.Info_RTF
            End If
            ' DrawLines runs before InsertTextLink, so separator positions are measured before any
            ' links go in. Top is then reset so each tab opens at the start of its text.
            DrawLines()
            InsertTextLink()
            ErrorScrollHolder.Refresh()
            mRtfDialog.Top = 0
            mRtfDialog.Refresh()
            mRtfDialog.Show()

            SetArrows()
            mRtfDialog.SettingUp = False
        Catch ex As Exception
            PresentationLayer.Debug.DebugHelper.WriteDebugError(ex)
            mRtfDialog.Show()
            mRtfDialog.SettingUp = False
        End Try
    End Sub

    Private Sub ButSelectError(ByVal status As Boolean)
        With ButValidationErrors
            Select Case status
                Case False
                    .HLState = False
                    .BorderShow = True
                    .Corners.LowerLeft = .Corners.UpperLeft
                    .Corners.LowerRight = .Corners.UpperRight
                    .Padding = New Padding(0, 0, 0, SysTools.sn(10))
                    ErrorScrollHolder.Corners.UpperLeft = Skin_1.Skin.Panels.PanelCornerRadius
                Case True
                    .HLState = True
                    .BorderShow = False
                    ' A selected tab drops its lower corners, bottom padding and border so it
                    ' merges with the panel below. Deselecting copies the upper corners back to
                    ' the lower ones and restores the sn(10) padding.
                    .Corners.LowerLeft = 0
                    .Corners.LowerRight = 0
                    .Padding = New Padding(0)
                    .BorderShow = False
                    ' The Errors button sits at Left 0, right above the panel's left edge. When it
                    ' is selected, the panel's upper-left corner is squared so the two join; the
                    ' other tabs leave the corner rounded.
                    ErrorScrollHolder.Corners.UpperLeft = 0
            End Select
        End With

    End Sub

    Private Sub ButSelectWarn(ByVal status As Boolean)
        With ButValidationWarnings
            Select Case status
                Case False
                    .HLState = False
                    .BorderShow = True
                    .Corners.LowerLeft = .Corners.UpperLeft
                    .Corners.LowerRight = .Corners.UpperRight
                    .Padding = New Padding(0, 0, 0, SysTools.sn(10))
                    ErrorScrollHolder.Corners.UpperLeft = Skin_1.Skin.Panels.PanelCornerRadius
                Case True
                    .HLState = True
                    .BorderShow = False
                    .Corners.LowerLeft = 0
                    .Corners.LowerRight = 0
                    .Padding = New Padding(0)
                    .BorderShow = False
                    ErrorScrollHolder.Corners.UpperLeft = Skin_1.Skin.Panels.PanelCornerRadius
            End Select
        End With

    End Sub

    Private Sub ButSelectNotes(ByVal status As Boolean)
        With ButValidationInfo
            Select Case status
                Case False
                    .HLState = False
                    .BorderShow = True
                    .Corners.LowerLeft = .Corners.UpperLeft
                    .Corners.LowerRight = .Corners.UpperRight
                    .Padding = New Padding(0, 0, 0, SysTools.sn(10))
                    ErrorScrollHolder.Corners.UpperLeft = Skin_1.Skin.Panels.PanelCornerRadius
                Case True
                    .HLState = True
                    .BorderShow = False
                    .Corners.LowerLeft = 0
                    .Corners.LowerRight = 0
                    .Padding = New Padding(0)
                    .BorderShow = False
                    ErrorScrollHolder.Corners.UpperLeft = Skin_1.Skin.Panels.PanelCornerRadius
            End Select
        End With

    End Sub

    Private Sub ScrollGesture(ByVal sender As Object, ByVal Val As Single)

        SysTools.DoScrollGestureText(mRtfDialog, ErrorHolder, TextUpArrow, TextDwnArrow, Val)
    End Sub

    Private Sub RTFScrollReleased(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        TopLine = SysTools.DoScrollReleasedText(mRtfDialog)
    End Sub

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        Me.Hide()
        Me.Close()
        Me.Dispose()

    End Sub


    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
    End Sub

End Class
