Imports System.IO

''' <summary>
''' Shows an instruction document: the rich-text file (.rtf) of the instruction's folder in
''' daltaRaSpecialFolders.InstructionsFolder, one folder per instruction as Selector_Instructions
''' lists them. Opened from the selector, from an "INST" link of the workflow faults page and, at
''' start, for the "Installation Procedure". LoadForm must be called before the form is shown; Back
''' closes it.
''' </summary>
Public Class Viewer_Instructions
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

    Private MyOwner As Form
    Private m_instructionName As String = ""

    Private pnlHeader_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

    Private BackPanel As pnl_SimplePanel
    Private rtbDocument As RichTextBox

    Public Sub New()
        Me.Name = "Viewer_Instructions"
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ControlBox = False
    End Sub

    Public Sub LoadForm(ByVal owner As Form, ByVal instructionName As String)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        MyOwner = owner
        m_instructionName = instructionName
        Me.Opacity = 0
        Header_New.SetSize_New(Me, False, True, True, True)
        Me.Visible = False
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader_new, "Instructions Viewer//" & instructionName)
    End Sub

    Private Sub Viewer_Instructions_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Active_Form = Me
    End Sub

    Private Sub Viewer_Instructions_Load(sender As Object, e As EventArgs) Handles Me.Load
        SetPos(Me)
        Me.Show()
        Me.BringToFront()
        Transition.fade_in(Me, 5)
        PageMenu = "Instructions Viewer"
        Header_New.ShowPageHelp(PageMenu, False)
        DrawDocument()
    End Sub

    Private Sub DrawDocument()
        BackPanel = New pnl_SimplePanel
        With BackPanel
            .Parent = Me
            Set_Panel_New(BackPanel)
            .ColorFillSolid = Skin.Panels.PanelColor
            .BorderShow = False
            .Left = Skin.Background.FramePos_left + SysTools.sn(50)
            .Top = Skin.Background.FramePos_top + SysTools.sn(30)
            .Width = Skin.Background.FrameSize_Width - 2 * SysTools.sn(50)
            .Height = Skin.Background.FrameSize_Height - SysTools.sn(60)
        End With

        rtbDocument = New RichTextBox
        With rtbDocument
            .Parent = BackPanel
            .Left = SysTools.sn(15)
            .Top = SysTools.sn(15)
            .Width = BackPanel.Width - 2 * .Left
            .Height = BackPanel.Height - 2 * .Top
            .BorderStyle = BorderStyle.None
            .BackColor = Color.WhiteSmoke
            .ForeColor = Color.Black
            .ReadOnly = True
            .ScrollBars = RichTextBoxScrollBars.Vertical
        End With

        ' The first .rtf of the folder, by name, is the document.
        Dim folder As String = Path.Combine(daltaRaSpecialFolders.InstructionsFolder, m_instructionName)
        Dim document As String = Nothing
        If Directory.Exists(folder) Then document = Directory.GetFiles(folder, "*.rtf").OrderBy(Function(f) f).FirstOrDefault()
        If document Is Nothing Then
            rtbDocument.Text = "The instructions '" & m_instructionName & "' are not available."
        Else
            rtbDocument.LoadFile(document, RichTextBoxStreamType.RichText)
        End If
    End Sub

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        sender.HLState = False
        Me.Close()
        Me.Dispose()
    End Sub

    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
    End Sub

End Class
