Imports System.IO
Imports daltaRa.Common
Imports TelroLix.Technology
Imports System.Linq

''' <summary>
''' Lists one button per subfolder of the instructions folder and opens the chosen one in
''' Viewer_Instructions. LoadForm must be called before the form is shown, since it draws the header
''' and hides the form for the fade-in.
''' </summary>
Public Class Selector_Instructions
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New
    Dim MyOwner As Form
    Dim InstructionDetails As String
    Dim InstrIndex As Integer = 0
#Region "InterFace stuff"
    Private pnlHeader_new As pnl_SimplePanel = New pnl_SimplePanel
    Private Logo_new As pnl_SimplePanel = New pnl_SimplePanel
    Public but_back_new As but_IndentedRound = New but_IndentedRound
    Public but_help_new As but_SimpleButton = New but_SimpleButton
    Public but_user_new As but_SimpleButton = New but_SimpleButton
    Public but_bat_new As but_SimpleButton = New but_SimpleButton
    Public but_settings_new As but_SimpleButton = New but_SimpleButton
#End Region
    Public BackPanel As pnl_SimplePanel
    Private scrollholder As pnl_SimplePanel
    Private butFunc As but_SimpleButton
    Dim pnlDescHolder As pnl_SimplePanel
    Dim pnlDesc As but_SimpleButton
    Dim m_descriptionFont As Font = eFont.Font("Arial Narrow", SysTools.sn(13))
    Public ListUpArrow As but_IndentedRound
    Public ListDownArrow As but_IndentedRound
    ''' <summary>
    ''' Holds the highest button index, not the count; callers add 1 where a count is needed.
    ''' </summary>
    Private m_numberOfButtons As Integer = 0
    Private m_numberOfVisibleButs As Integer = 5
    Dim pnlListScroll, pnlListHeader As pnl_SimplePanel
    Dim gutter As Integer
    Dim listTopBut As Integer
    Dim pnlListFunc As pnl_SimplePanel
    Dim ButList As New List(Of but_ListButton)
    Dim butHeight As Integer = SysTools.sn(50)
    Private m_instructionsListDataView As IQueryable(Of FileList.WorkflowRunListItem)
    Dim m_fileData As List(Of DirectoryInfo) = Nothing
    ''' <summary>
    ''' -1 means no row is highlighted.
    ''' </summary>
    Dim m_selectedItemIndex As Integer = -1

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Instructions_Activated _
        (sender As System.Object, _
        e As System.EventArgs) _
        Handles Me.Activated
        ' Re-registered on every activation so both globals point here again, for example after
        ' the viewer dialog closes.
        AppGlobals.ActiveForm = Me
        Active_Form = Me
    End Sub

    Private Sub Instructions_Load _
        (sender As System.Object, _
         e As System.EventArgs) _
        Handles Me.Load
        SetPos(Me)
        ' Opacity is still 0 from LoadForm; the form is shown first so fade_in can bring it up.
        Me.Show()
        Me.BringToFront()
        Transition.fade_in(Me, 5)
        PageMenu = "Instructions Selector"
        Header_New.ShowPageHelp(PageMenu, False)
        ' Paints the header before the folder scan and button build below.
        Me.Update()
        DrawInstructionsLister()
    End Sub

    Public Sub LoadForm(ByVal parent As Form, ByVal InstructionsName As String)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, False)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        MyOwner = parent
        Me.InstructionDetails = InstructionsName
        ' Kept invisible and at the back until the Load handler fades it in.
        Me.Opacity = 0
        Me.SendToBack()
        Header_New.SetSize_New(Me, False, True, True, True)
        Me.Visible = False
        DrawHeader_New(InstructionsName)
    End Sub

    Private Sub DrawHeader_New(ByVal header_Text As String)
        Header_New.DrawPageHeader_New_3(Me,
                    pnlHeader_new,
                    but_back_new,
                    but_help_new,
                    but_user_new,
                    but_bat_new,
                    but_settings_new,
                    Nothing)

        SetHeaderText(header_Text)

    End Sub

    Private Sub SetHeaderText(ByRef instr As String)
        Header_New.HeaderText(pnlHeader_new, "Instructions Selector//" & instr)
    End Sub

    Public Sub Back_Click(ByVal sender As wyt_Pages_New.but_IndentedRound, _
                          ByVal e As System.EventArgs) _
                          Implements Interfaces_VB.iFormDisplay_New.Back_Click
        Me.Close()
        Me.Dispose()
        sender.HLState = False
    End Sub

    Public Sub PageMenu_Click_New(ByVal sender As wyt_Pages_New.but_SimpleButton,
                                  ByVal e As System.EventArgs) _
                                  Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
    End Sub

    Private Sub DrawInstructionsLister()
        Dim PanelLeft As Integer = Skin.Background.FramePos_left + SysTools.sn(150)
        Dim PanelWidth As Integer = Skin.Background.FrameSize_Width - (2 * PanelLeft) - SysTools.sn(20)
        Dim topFunc As Integer = SysTools.sn(492)
        Dim PanelTop As Integer = Skin.Background.FramePos_top + SysTools.sn(50)
        Dim MidWidth As Integer = SysTools.sn(30)
        m_numberOfVisibleButs = 8

        BackPanel = New pnl_SimplePanel
        With BackPanel
            .Parent = Me
            Set_Panel_New(BackPanel)
            .ColorFillSolid = Skin.Panels.PanelColor
            .BorderWidth = 0
            .BorderShow = False
            .Top = PanelTop
            .Left = PanelLeft
            .Width = PanelWidth
            Dim maxHeight As Integer = Skin.Background.FrameSize_Height - BackPanel.Top - SysTools.sn(3)
            ' Rounds down after taking off the list header and function button space, so the list
            ' and the function button stay inside the frame.
            m_numberOfVisibleButs = CInt(Math.Floor((maxHeight - SysTools.sn(5) - SysTools.sn(30) - SysTools.sn(8) - SysTools.sn(20) - SysTools.sn(40) - SysTools.sn(10)) / (butHeight + SysTools.sn(5))))
            .Height = (m_numberOfVisibleButs * butHeight) + (SysTools.sn(96))
            .Font = eFont.Font("Arial", SysTools.sn(24), FontStyle.Bold)
            .Name = "BackPanel"
        End With

        pnlListHeader = New pnl_SimplePanel
        With pnlListHeader
            .Parent = BackPanel
            .Top = SysTools.sn(5)
            .Left = SysTools.sn(15)
            .Width = BackPanel.Width - .Left - SysTools.sn(80)
            .Height = SysTools.sn(30)
            .BackColor = System.Drawing.Color.Transparent
            .Name = "List Header"
            .Text = "Available Instructions"
        End With

        scrollholder = New pnl_SimplePanel
        With scrollholder
            .Parent = BackPanel
            Set_SimplePanel_New(scrollholder)
            .Corners.All = SysTools.sn(10)
            .ColorFillSolid = Skin.Panels.PanelColor
            .BorderWidth = SysTools.sn(0)
            .BorderShow = False
            .Top = pnlListHeader.Top + pnlListHeader.Height + SysTools.sn(8)
            .Left = pnlListHeader.Left
            .Width = pnlListHeader.Width
            ' Exactly the visible rows tall, so it clips the taller scrolling panel inside it.
            .Height = m_numberOfVisibleButs * butHeight
        End With

        butFunc = New but_SimpleButton()
        With butFunc
            .Parent = BackPanel
            .Height = SysTools.sn(40)
            Set_FunctionButton_New(butFunc, -1)
            .Top = scrollholder.Top + scrollholder.Height + SysTools.sn(20)
            .Width = SysTools.sn(300)
            .Left = scrollholder.Left + scrollholder.Width - .Width
            .Text = "View Instructions"
            ' Enabled only while a row is highlighted; see ListItem_Click.
            .Enabled = False
        End With
        AddHandler butFunc.ButCLick, AddressOf ShowInstructions
        ' Final height, replacing the one set above, now that the function button sits below the
        ' list.
        BackPanel.Height = butFunc.Top + butFunc.Height + SysTools.sn(10)

        pnlListScroll = New pnl_SimplePanel
        With pnlListScroll
            .Parent = scrollholder
            .TransPortion = 0
            Set_SimplePanel_New(pnlListScroll)
            .ColorFillSolid = Skin.Panels.PanelColor
            ' Rest position of the scrolling panel. Scrolling moves its Top negative, and
            ' DrawListButtons puts it back here.
            .Top = -3
            .Left = 1
            .Name = "Scrolling Panel"
            .Width = scrollholder.Width - (.Left * 2)
            .BringToFront()
        End With

        ListUpArrow = New but_IndentedRound
        With ListUpArrow
            .Parent = BackPanel
            .UserTransparency = 0
            Set_ArrowButton_New(ListUpArrow, ButtonDirection.Up)
            .Enabled = False
            .Tag = "List"
            .Width = SysTools.sn(40)
            .Height = SysTools.sn(40)
            .Left = BackPanel.Width - .Width - SysTools.sn(7)
            .Top = scrollholder.Top + (scrollholder.Height / 2) - (.Height) - SysTools.sn(10)
            .BringToFront()
        End With
        AddHandler ListUpArrow.ButCLick, AddressOf UpListArrow_Click

        ListDownArrow = New but_IndentedRound
        With ListDownArrow
            .Parent = BackPanel
            .UserTransparency = 0
            Set_ArrowButton_New(ListDownArrow, ButtonDirection.Down)
            .Enabled = False
            .Tag = "List"
            .Width = SysTools.sn(40)
            .Height = SysTools.sn(40)
            .Left = BackPanel.Width - .Width - SysTools.sn(7)
            .Top = scrollholder.Top + (scrollholder.Height / 2) + SysTools.sn(10)
            .BringToFront()
        End With
        AddHandler ListDownArrow.ButCLick, AddressOf DWNListArrow_Click
        ' Must run last, because it fills pnlListScroll and sets the arrow states, both created
        ' above.
        DisplayInstructionsListView()
    End Sub

    Private Sub DisplayInstructionsListView()
        WaitDisplay(Me, True, "Sorting...")

        ' The folder list is read once per form instance, so folders added later appear only after
        ' the screen is reopened.
        If IsNothing(m_fileData) Then
            m_fileData = New List(Of DirectoryInfo)
            m_fileData = GetFileList()
        End If

        ' Passes the highest index. An empty folder passes -1, and no buttons are built.
        DrawListButtons(m_fileData.Count - 1)

        For x = 0 To m_fileData.Count - 1
            Dim directoryinfomation = m_fileData(x)
            ' Button x shows folder x, and ShowInstructions passes this Text on as the
            ' instructions name.
            ButList(x).TagEx = m_fileData(x).Name
            ButList(x).Text = m_fileData(x).Name
        Next

        WaitDisplay(Me, False)
        ' Enabled only when there are more rows than fit in the visible area.
        ListDownArrow.Enabled = m_fileData.Count > m_numberOfVisibleButs
        BackPanel.Update()
    End Sub

    ''' <summary>
    ''' Only direct subfolders count, one per instruction set, in the order GetDirectories returns
    ''' them, which is not sorted. A missing folder throws DirectoryNotFoundException to the caller.
    ''' </summary>
    Private Function GetFileList() As List(Of DirectoryInfo)
        Dim returnService As List(Of DirectoryInfo) = New List(Of DirectoryInfo)
        Dim startPointDirectory As DirectoryInfo = New DirectoryInfo(daltaRaSpecialFolders.InstructionsFolder)
        For Each folder As DirectoryInfo In startPointDirectory.GetDirectories()
            returnService.Add(folder)
        Next
        Return returnService
    End Function

    ''' <summary>
    ''' Rebuilds buttons 0 to Noofbuts inclusive. Old buttons are hidden and dropped from ButList,
    ''' but they stay on pnlListScroll.
    ''' </summary>
    Private Sub DrawListButtons(Noofbuts As Integer)
        Dim ButWidth As Integer = SysTools.sn(8)
        ButWidth = spacer
        If IsNothing(ButList) = False Then
            For a = 0 To ButList.Count - 1
                ButList(a).Visible = False
            Next
            ButList.Clear()
        End If
        For a = 0 To Noofbuts
            m_numberOfButtons = a
            ' Always true after the Clear above, so every call creates fresh buttons.
            If a > ButList.Count - 1 Then
                ButList.Add(New but_ListButton())
                With ButList(a)
                    .Parent = pnlListScroll
                    .Height = butHeight
                    Set_FileListButton_New(ButList(a))
                    .Enabled = True
                    .Visible = True
                    .BringToFront()
                    ' Row index, read back by ListItem_Click to track the selection.
                    .Tag = a
                    .Left = SysTools.sn(1)
                    .Padding = New Padding(0, SysTools.sn(5), 0, SysTools.sn(5))
                    .Width = pnlListScroll.Width - .Left - SysTools.sn(1)
                    If a = 0 Then
                        .Top = 0
                    Else
                        ' Rows are stacked with no gap, and the panel grows to end at the last
                        ' one.
                        .Top = ButList(a - 1).Top + ButList(a - 1).Height
                    End If
                    pnlListScroll.Height = .Top + .Height
                    AddHandler .GestureMove, AddressOf ScrollGesture
                    AddHandler ButList(a).ButCLick, AddressOf ListItem_Click
                    AddHandler ButList(a).ButDoubleCLick, AddressOf ShowInstructions
                    AddHandler ButList(a).GestureStop, AddressOf Scrollreleased

                End With
            End If
        Next
        pnlListScroll.Top = -3
    End Sub

    ''' <summary>
    ''' Single selection. Clicking the highlighted row clears it, and clicking another row moves the
    ''' highlight there.
    ''' </summary>
    Public Sub ListItem_Click(sender As but_ListButton, e As EventArgs)
        With sender
            Dim index = CInt(.Tag)
            If index = m_selectedItemIndex Then
                ' Only clears the selection if the row still shows as highlighted.
                If sender.HLState Then
                    sender.HLState = False
                    m_selectedItemIndex = -1
                End If
            Else
                If m_selectedItemIndex > -1 Then
                    ButList(m_selectedItemIndex).HLState = False
                End If
                sender.HLState = True
                m_selectedItemIndex = index
            End If
        End With

        If m_selectedItemIndex = -1 Then
            butFunc.Enabled = False
        Else
            butFunc.Enabled = True
        End If
    End Sub

    Private Sub ScrollGesture(ByVal sender As but_ListButton, ByVal XVal As Single, ByVal YVal As Single)
        ' Passes the button count, which is the highest index plus one.
        DoScrollGesture(sender, m_numberOfButtons + 1, m_numberOfVisibleButs, pnlListScroll, scrollholder, _
                        ListUpArrow, ListDownArrow, YVal)
    End Sub

    Private Sub ScrollMouse(ByVal sender As Object, ByVal e As MouseEventArgs) _
       Handles Me.MouseWheel
        ' One standard wheel notch of 120 becomes a 60-unit move. The handler is on the form, so
        ' sender is the form rather than a row.
        Dim delt As Integer = CInt(e.Delta / 2)
        DoScrollGesture(sender, m_numberOfButtons + 1, m_numberOfVisibleButs, pnlListScroll, scrollholder, _
                        ListUpArrow, ListDownArrow, delt)
    End Sub

    Private Sub Scrollreleased(sender As but_ListButton, e As MouseEventArgs)
        Dim scrolltol As Integer = 30
        listTopBut = DoScrollReleasedFile(ButList,
                      pnlListScroll,
                      m_numberOfButtons,
                      6)
        ' The arrows follow the top row the release settled on, so arrow clicks continue from
        ' there.
        SetListArrows(listTopBut, m_numberOfVisibleButs, m_numberOfButtons)
    End Sub

    ''' <summary>
    ''' Totalbuts is the highest index. With 10 rows (Totalbuts 9) and 8 visible, top 1 shows rows 1
    ''' to 8 and keeps Down on; top 2 reaches row 9 and turns it off.
    ''' </summary>
    Private Sub SetListArrows(ByVal topbut As Integer, ByVal NoOfVisibleButs As Integer, ByVal Totalbuts As Integer)
        If topbut > 0 Then
            ListUpArrow.Enabled = True
        Else : ListUpArrow.Enabled = False
        End If
        If topbut + NoOfVisibleButs - 1 < Totalbuts Then
            ListDownArrow.Enabled = True
        Else : ListDownArrow.Enabled = False
        End If
    End Sub

    Private Sub DWNListArrow_Click _
        (ByVal sender As wyt_Pages_New.but_IndentedRound, _
         ByVal e As System.EventArgs)
        ' Stops one short of the highest index, independently of the arrow state set below.
        If listTopBut + 1 < m_numberOfButtons Then
            listTopBut = listTopBut + 1

            ' Aligns the panel so row listTopBut sits at the top, with the same small offset each
            ' step.
            pnlListScroll.Top = (-1 * ButList(listTopBut).Top) + SysTools.sn(6)
            pnlListScroll.Update()
        End If
        SetListArrows(listTopBut, m_numberOfVisibleButs, m_numberOfButtons)
    End Sub

    Private Sub UpListArrow_Click _
        (ByVal sender As wyt_Pages_New.but_IndentedRound, _
         ByVal e As System.EventArgs)
        If listTopBut - 1 >= 0 Then
            listTopBut = listTopBut - 1
            pnlListScroll.Top = (-1 * ButList(listTopBut).Top) + SysTools.sn(6)
            pnlListScroll.Update()
        End If
        SetListArrows(listTopBut, m_numberOfVisibleButs, m_numberOfButtons)
    End Sub

    Private Sub ShowInstructions(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim instrname As String = ""
        If TypeOf sender Is but_ListButton Then
            instrname = DirectCast(sender, but_ListButton).Text
        Else
            ' With no highlighted row, nothing opens.
            If m_selectedItemIndex > -1 Then
                instrname = ButList(m_selectedItemIndex).Text
            Else
                Return
            End If
        End If

        Dim Instructions As New Viewer_Instructions()
        Instructions.LoadForm(Me, instrname)
        ' The header is hidden while the modal viewer is open and restored after it closes.
        pnlHeader_new.Hide()
        Instructions.ShowDialog(Me)
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        Instructions.Dispose()
        pnlHeader_new.Show()
    End Sub
End Class
