Imports daltaRa.PresentationLayer
Imports daltaRa.Common

#Region "Exporter"
Public Class Exporter
    Inherits Form
    Implements iFormDisplay_New
    Dim MyOwner As Form
    Dim MyPageBase As Control
    Private headerPanel As New pnl_SimplePanel

    Public but_back_new As New but_IndentedRound()
    Public but_help_new As New but_SimpleButton()
    Public but_user_new As New but_SimpleButton()
    Public but_bat_new As New but_SimpleButton()
    Public but_settings_new As New but_SimpleButton()
    Public MenuArray(8) As String
    Public but_Menu(8) As but_SimpleButton
    Dim pnl_Menu As pnl_SimplePanel

    Private Enum EnumMenu
        Export = 0
    End Enum

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub Exporter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call SetPos(Me)
        Me.Show()
        Me.BringToFront()
        fade_in(Me, 5)
        PageMenu = "Exporter"
        Header_New.ShowPageHelp(PageMenu, False)
        Me.Update()
    End Sub
    Dim frmExport As daltaRa.Export.ExportForm = Nothing

    ''' <summary>
    ''' The page is built while invisible and hidden again at the end. The Load handler is what
    ''' shows it and fades it in.
    ''' </summary>
    Sub Loadform(sender As Form)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Me.Visible = False
        MyOwner = sender
        Header_New.SetSize_New(Me, False, True, True, True)
        MyPageBase = Me
        Try
            DrawHeader_New("Export Service")
            headerPanel.Show()
            DisplayPage()
            frmExport = Nothing
            frmExport = New daltaRa.Export.ExportForm
            frmExport.Parent = Me
            frmExport.Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
            ' The panel sits slightly below true centre because only 0.45 of its height is taken
            ' off the midpoint. For example, with a page height of 600 and a panel height of 400,
            ' the top is 300 - 180 = 120 instead of 100.
            frmExport.Top = (Me.ClientSize.Height * 0.5F - frmExport.Height * 0.45F)
            frmExport.Left = (Me.ClientSize.Width * 0.5F - frmExport.Width * 0.5F)
            frmExport.SetDateButtonsFontSizeAndBorder(eFont.Font("Calibri", sn(14), FontStyle.Regular), Skin.Orange, sn(1))
            frmExport.SetExportButtonFontSizeAndBorder(eFont.Font("Calibri", sn(16), FontStyle.Regular), Skin.Orange, sn(1))
            frmExport.SetDateBoxesSize(sn(285), sn(26))
            frmExport.SetCheckBoxFont(eFont.Font("Calibri", sn(13), FontStyle.Regular))
            frmExport.Show()
        Catch
            Me.Close()
            Me.Dispose()
        End Try
        Me.Hide()
    End Sub

    Private Sub DisplayPage()

        Dim blockColour As Color = Skin.Panels.PanelColor

    End Sub

#Region " Headers and Menus "
    Private Sub DrawHeader_New(ByVal header_Text As String)
        Header_New.DrawPageHeader_New_3(Me, headerPanel, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(headerPanel, header_Text)
    End Sub

    Private Sub DisplayPageMenu()
        ' The entry holds comma-separated fields, here "0,Export,,Blue," followed by the
        ' permission number.
        MenuArray(EnumMenu.Export) = EnumMenu.Export & "," & EnumMenu.Export.ToString & ",," & "Blue" & "," & CInt(daltaRa.Common.EnumPermission.None).ToString
        DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)
    End Sub
#End Region

#Region " Buttons "
    ''' <summary>
    ''' Hide, Close and Dispose the export panel, then drop the reference so the next Loadform
    ''' builds a fresh one. This needs Loadform to have created frmExport first.
    ''' </summary>
    Public Sub Back_Click(sender As but_IndentedRound, e As EventArgs) Implements iFormDisplay_New.Back_Click
        frmExport.Hide()
        frmExport.Close()
        frmExport.Dispose()
        frmExport = Nothing
        sender.HLState = False
        fade_out(Me, 2)
        ' Closed rather than hidden: Mono's ShowDialog gives the pages it disabled back only when
        ' the dialog closes.
        Me.Close()
    End Sub

    Private Sub Exporter_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Graphics_Interpreter.Active_Form = Me
    End Sub

    Private Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements iFormDisplay_New.PageMenu_Click_New

        Dim menuTag As String = sender.Tag.ToString
        Select Case menuTag
            Case EnumMenu.Export.ToString
                Me.Close()
                Me.Dispose()
        End Select
    End Sub
#End Region


End Class

#End Region


Public Class GridList
    Inherits DataGridView
    Sub New()
    End Sub

    ''' <summary>
    ''' Raised with the row index for the Insert key (current row) and for a row-header
    ''' double-click.
    ''' </summary>
    Public Event insertRow(ByVal sender As Object, ByVal rowIndex As Integer)
    Private Sub GridList_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Insert AndAlso Me.CurrentRow IsNot Nothing Then
            RaiseEvent insertRow(sender, Me.CurrentRow.Index)
        End If
    End Sub

    Private Sub GridList_RowHeaderMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles Me.RowHeaderMouseDoubleClick
        RaiseEvent insertRow(sender, e.RowIndex)
    End Sub

End Class
