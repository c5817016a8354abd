Imports System.Windows.Forms

Imports daltaRa.Tasks.Common

Imports TelroLix.Controls
Imports TelroLix.Controls.ListView

Imports TelroLix.Extensions

Imports daltaRa.Common
Imports Operation_Status = daltaRa.Common.enumTypes.Operation_Status
Imports LogType = daltaRa.Common.DeckLog.enumTypes.LogType

Imports daltaRa.Common.Options
Imports daltaRa.Workflow
Imports daltaRa.Database
Imports daltaRa.Data
Imports daltaRa.Presentation
Imports daltaRa.Presentation.Constants
Imports daltaRa.Presentation.RC_Progress_Bar

Imports daltaRa.Accessories

Imports System.Linq
Imports daltaRa.PresentationLayer
Imports daltaRa.BusinessLayer
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Common.Interfaces_VB
Imports daltaRa.Common.DeckLog
Imports daltaRa.Common.Repositories
Imports TelroLix.Controls.Grids
Imports TelroLix.Devices.DeviceFramework
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Editor_Groups
    Inherits System.Windows.Forms.Form
    Implements iDS
    Implements iFormDisplay_New

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' InitializeComponent sets the interval to 10000 ms, which is ten seconds.
    ''' </summary>
    Friend WithEvents Timer_Groups As System.Windows.Forms.Timer

    Private _fromDescriptionLink As Boolean = False
    Private _fromWorkFlowGroupButton As Boolean = False
    Public _fromWFEditorDeckDisplayButton As Boolean = False
    Public _fromSampleTableScreen As Boolean = False

    ''' <summary>
    ''' Slot 0 is the skip selector, and deck groups use their DeckGroups index from 1 up.
    ''' </summary>
    Private RackGroupBut(0) As but_ListButton

    Private mInstalledRacks() As DbRack

    Private NoOfEditButs As Integer = 5

    Private ButFunc(8) As but_SimpleButton
    Private pnl_Menu As New pnl_SimplePanel
    Private MaxTubes As Integer

    Private FirstRackGroups As Integer = -1
    Private MultiRackGroup(20) As MultiRack_Group      'Array to store multigroup display button information

    Private min As Integer
    Private max As Integer

    Private RackPosTag(16) As Label
    Private ScanPosTag(16) As Label

    Private m_CompatibleAccessoryExist As Boolean
    Private AuditPadding As Integer = 20
    Private showAccessories As Boolean = False

    Private HeaderPanel As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Private pnlPage As New pnl_SimplePanel

    ''' <summary>
    ''' 23 slots: 0-15 for deck positions, 16-22 for accessories. RackSelected uses the same
    ''' indexes.
    ''' </summary>
    Private InstalledRack(22) As pnl_SimplePanel
    Private AccMarker(7) As pnl_SimplePanel
    Private ThisCluster As Integer
    Private lastIndex As Integer = -1

    Private NumbofVisGroups As Integer = 5

    Private Pos(15) As pnl_SimplePanel              ' one for each deck
    Private Groups(15) As Integer                        ' one for each deck
    Private nextPos As Integer = 0

    Private But_func(8) As ButtonProperties

    Private mDispGroup As Integer                         ' sample screen status
    Private TaskType As EnumTaskType

    Private ShowRackMsg As Boolean                        ' That's a message to display on screen
    ' Program actually displaying a message. Used so that
    ' program does not return to the screen it got the
    ' message from.

    Private CancelScan As Boolean

    Public RackSelected(22) As Boolean
    Public MenuArray(8) As String
    Public but_Menu(8) As but_SimpleButton

    Public GraphicTopViewObj As New List(Of List(Of Tubes.but_TubeButton))

    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

    Public accessoriesToConfirmOnWFLoadMisMatch As String = ""

    Private NumbofVisAcc As Integer = 4
    Private NumberofAccButs As Integer = 0

    Private counterToKillTimer As Integer = 0

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer_Groups = New System.Windows.Forms.Timer(Me.components)
        Me.GenTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Timer_Groups
        '
        Me.Timer_Groups.Interval = 10000
        '
        'Deck_Racks
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Deck_Racks"
        Me.Text = "Deck_Racks"
        Me.ResumeLayout(False)

    End Sub

    Private Sub Editor_Groups_Click(sender As Object, e As System.EventArgs) Handles Me.Click

    End Sub

    Private Sub Editor_Groups_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        PageMenu = "Tube Group Editor"
        Global.daltaRa.Header_New.ShowPageHelp(PageMenu, False)

        SetPos(Me)
        Me.Show()

        BringToFront()
        Transition.fade_in(Me, 10)

        Editor_Group_Loaded = True

        WaitDisplay(Me)
    End Sub

    Public Property FromWorkFlowGroupButton As Boolean
        Get
            Return _fromWorkFlowGroupButton
        End Get
        Set(value As Boolean)
            _fromWorkFlowGroupButton = value
        End Set
    End Property

    Private Sub DrawHeader_New(ByVal header_Text As String)
        Global.daltaRa.Header_New.DrawPageHeader_New_3(Me, HeaderPanel, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Global.daltaRa.Header_New.HeaderText(HeaderPanel, header_Text)
    End Sub

    Public Sub Loadform(sender As Form, data As Deck_Data, Optional ByVal DispGroup As Integer = -1, _
                          Optional ByVal forceShowSelectButton As Boolean = False, _
                          Optional ByVal selectButton_Case_Override_String As String = "Select", _
                          Optional ByVal sampleListIndex As Integer = -1)

        ' Double buffering with all painting in WM_PAINT reduces flicker while the many custom
        ' panels redraw.
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        Me.Visible = False
        Me.MyOwner = sender

        Global.daltaRa.Header_New.SetSize_New(Me)

        Dim subHeaderText As String = ""

        MyPageBase = Me
        group_data = data

        selectedGroupType = data.GroupType
        refGroup = data.GroupIndex                         'in sysgroupdata
        refTask = data.TaskIndex                                'in sysgroupdata

        ' Last Group has no task, so every object type, accessory and rack function is accepted
        ' ("ALL"). TaskData stays Nothing, so the task-based lookups in the other branch must not
        ' run here.
        If selectedGroupType = EnumGroupType.LastGroup Then 'Last Group
            TaskType = EnumTaskType.None
            TaskData = Nothing
            mDispGroup = -1
            compatibleObjectType = "ALL"
            compatibleAccessories = "ALL"
            compatibleRackFunc = "ALL"
            selectedGroupID = ""
            subHeaderText = "Deck Group Editor"
        Else                                    'group or barcode group
            TaskType = SysGroupData(refGroup).TaskGroupType
            TaskData = EditWorkFlow.TaskGroups(refGroup).Tasks(refTask)
            mDispGroup = DispGroup
            compatibleObjectType = Editor.GetGroupRackTypeAsString(refGroup, refTask, selectedGroupType)
            compatibleAccessories = Editor.GetGroupAccTypeAsString(refGroup, refTask, selectedGroupType)
            compatibleRackFunc = GetRackFunction(TaskData, selectedGroupType)
            selectedGroupID = Editor.GetGroupID(selectedGroupType, TaskData)
            selectedTaskBaseName = EditWorkFlow.TaskGroups(refGroup).Tasks(refTask).BaseName

            canSkipGroup = Can_SkipGroups(refGroup, refTask, selectedGroupType)   'returns T/F
            groupIsSkipped = Group_IsSkipped(refGroup, refTask, selectedGroupType)  'returns T/F
            SelectedGroupIsPort = False

            ' The first part is GroupIndex + 1, so GroupIndex 2 shows as 3. Underscores are
            ' removed from the group ID.
            subHeaderText = $"{group_data.GroupIndex + 1}{GetSequentialTaskLetter(group_data.TaskIndex)} {EditWorkFlow.TaskGroups(group_data.GroupIndex).Tasks(group_data.TaskIndex).Name} - {selectedGroupID.Replace("_", "")}"
        End If

        'Set data
        If Not Editor_Group_Loaded Then

            ' The form starts fully transparent, and Editor_Groups_Load fades it in.
            Opacity = 0
            DrawHeader_New("Workflow Deck//" & subHeaderText)
            DisplayPageMenu(selectButton_Case_Override_String)
            ' Scale maps the deck's 1370-unit drawing width onto the frame width less sn(50), then
            ' enlarges it by 5%. For example, if that difference is 1370 the scale is 1.05, and if
            ' it is 685 the scale is 0.525.
            DeckScaling = CDbl((Skin.Background.FrameSize_Width - sn(50)) / 1370) * 1.05
            DrawDeck(Me, DeckHolder, Deckframe, AccDeck, Deck, wash, deckindex, Pos, DeckPage.Editor_Groups, DeckScaling)

            Set_ShowAccessoriesFlag()

            SetDeckposition()
            DrawGroupButtons()
            ShowAccGroupButtons()
            DrawNotes()
            DisplayObjNumberingOption()

            CreateRackList(Nothing)
            ' Scanned racks are loaded only when the workflow holds no racks. Clustering and
            ' installing come after this, so they always see the final rack list.
            If IsEmptyList(DeckData.gWFRacks) Then LoadScannedRacks()
            SetRackClusters(DeckData.gWFRacks)

            InstallWFRacks(False, False)
            InstallWFAccessories(DeckData.gWFRacks)

            CreateGroupButtons(SelectedGroup)

            ' DeckGroups index 0 is never painted as a deck group. Slot 0 is the skip selector
            ' that ConfigGroupSelector enables through RackGroupBut(0).
            For cnt = 1 To EditWorkFlow.DeckGroups.Count - 1
                If Not IsNothing(EditWorkFlow.DeckGroups(cnt)) Then
                    DeckDisplay.PaintRange(Me, -1, GraphicTopViewObj, EditWorkFlow.DeckGroups(cnt).StartRack, EditWorkFlow.DeckGroups(cnt).EndRack)
                End If
            Next
        End If

        ' Any failure below resets Editor_Group_Loaded so the next call rebuilds everything, then
        ' closes and disposes this form. The receiver connection after the Try still runs.
        Try

            but_Menu(0).Visible = True
            If selectedGroupType = EnumGroupType.LastGroup Then
                ' With Last Group the Select button is hidden unless the caller forces it.
                If Not forceShowSelectButton Then but_Menu(0).Visible = False
            End If

            ' On a reused form the menu is redrawn here because the first-load branch did not run,
            ' so a new Select caption still takes effect.
            If Editor_Group_Loaded Then DisplayPageMenu(selectButton_Case_Override_String)

            HeaderPanel.Show()
            Global.daltaRa.Header_New.SubHeaderText(HeaderPanel, subHeaderText)
            Dim grp As Integer = -1
            ' An explicit DispGroup takes priority over the group found from the group type.
            If mDispGroup <> -1 Then
                grp = mDispGroup
            Else
                grp = GetGroupFromType(refGroup, refTask, selectedGroupType)
            End If
            SelectGroup(grp)

            If SelectedGroup > -1 Then
                EditMode = enumEditMode.EditGroup
            Else
                EditMode = enumEditMode.None
            End If

            SetAccArrows()
            SetGroupArrows()

            m_CompatibleRacksExist = CheckForCompatibleRacks()
            ReSetDeckGroupUsed()
            SetTubeNumbering(Obj_Numbering.ObjPos)
            SetGroupArrows()
            UpdateButtons()

        Catch ex As Exception
            Editor_Group_Loaded = False
            Me.Close()
            Me.Dispose()
        End Try

        ' Enable Receivers
        RunCommands.ConnectToDaltara()
    End Sub

    Private Sub DisplayPageMenu(Optional ByVal selectBtnOverride As String = "Select")
        If selectBtnOverride = "Select" Then
            MenuArray(0) = "1,Select,Select,Blue," & (16).ToString()
        Else
            MenuArray(0) = "1," & selectBtnOverride & "," & selectBtnOverride & ",Blue," & (16).ToString()
        End If
        MenuArray(3) = "1,Configure Racks,Configure,Blue," & (16).ToString()
        MenuArray(4) = "1,Scan Racks,Scan,Blue," & (16).ToString()
        MenuArray(5) = "1,Pre-Scanned Racks,Scanned,Blue," & (16).ToString()

        Page_Menus_New.DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)
        ' Pre-Scanned Racks is enabled only when at least one stored rack has a Position other
        ' than -1. The rack store is read again every time the menu is drawn.
        but_Menu(5).Enabled = Scannedracksexist()
    End Sub

    Private Function Scannedracksexist() As Boolean
        Dim racks As List(Of DbRack) = SysData.UofW.Racks.GetAll().ToList()
        For rackIndex As Integer = 0 To racks.Count - 1
            If racks(rackIndex).Position <> -1 Then Return True
        Next
        Return False
    End Function

    Private Function GroupsExist() As Boolean
        Dim exists As Boolean = False
        Try
            If EditWorkFlow.DeckGroups.Count > 0 Then
                For groupIndex As Integer = 0 To EditWorkFlow.DeckGroups.Count - 1
                    ' Only groups whose current rack sits at a deck position (below 16) count.
                    ' Index 0 is included here, unlike the other group loops. Any exception gives
                    ' False.
                    If Not IsNothing(EditWorkFlow.DeckGroups(groupIndex)) AndAlso EditWorkFlow.DeckGroups(groupIndex).CurrentRack.Position < 16 Then Return True
                Next
            End If
            exists = False
        Catch ex As Exception
        End Try
        Return exists
    End Function

    Private Function CheckForCompatibleRacks() As Boolean
        Dim compatibleFound As Boolean = False
        Dim taskLetter As String = Mid(Unify(TaskType.ToString()), 1, 1)
        Dim rackCompatible() As Boolean
        Dim accessoryList As List(Of String)
        Dim accessoryIndex As Integer

        ' Clears the highlight on all 16 deck positions first, so racks that are no longer
        ' compatible lose their old colour.
        For posIndex As Integer = 0 To 15
            Pos(posIndex).ColorFillSolid = Color.Transparent
        Next

        rackCompatible = New Boolean(22) {}
        accessoryList = compatibleAccessories.Split(","c).ToList()
        accessoryIndex = -1

        ' Indexes 0-15 are deck positions and 16-22 are accessories, placed through AccPosition.
        If Not IsEmpty(InstalledRack) Then
            For rackIndex As Integer = 0 To 22
                If DeckDisplay.RackExistsOnDeck(rackIndex, Nothing) Then
                    ' The capped state is reset to Uncapped for every rack on the deck, whether or
                    ' not it proves compatible.
                    DeckData.gWFRacks(rackIndex).CappedObjects = EnumCapped.Uncapped

                    Dim imagePath As String
                    Dim showDeckImage, showAccImage As Boolean

                    ' Last Group skips the object type test, but the rack must still pass
                    ' IsCompatibleRack for the task base name and group type.
                    If (DeckData.gWFRacks(rackIndex).IsType(compatibleObjectType, -1, True) Or selectedGroupType = EnumGroupType.LastGroup) AndAlso DeckData.gWFRacks(rackIndex).IsCompatibleRack(selectedTaskBaseName, selectedGroupType) Then
                        InstalledRack(rackIndex).Enabled = True
                        compatibleFound = True
                        rackCompatible(rackIndex) = True
                        If rackIndex < 16 Then
                            ' A rack covers MatSpan positions from its own index. For example,
                            ' rackIndex 3 with MatSpan 2 fills Pos(3) and Pos(4), with rounded
                            ' left corners on 3 and rounded right corners on 4. MatSpan 1 rounds
                            ' all four corners of one position.
                            For matPos As Integer = rackIndex To rackIndex + DeckData.gWFRacks(rackIndex).RackClass.MatSpan - 1
                                Dim cornerRadius As Integer = sn(Pos(0).Height / 2)
                                Pos(matPos).Corners.All = 0
                                If matPos = rackIndex Then
                                    Pos(matPos).Corners.UpperLeft = cornerRadius
                                    Pos(matPos).Corners.LowerLeft = cornerRadius
                                End If
                                If matPos = rackIndex + DeckData.gWFRacks(rackIndex).RackClass.MatSpan - 1 Then
                                    Pos(matPos).Corners.UpperRight = cornerRadius
                                    Pos(matPos).Corners.LowerRight = cornerRadius
                                End If
                                Pos(matPos).ColorFillSolid = Color.Green
                            Next
                        Else
                            AccMarker(AccPosition(rackIndex)).Visible = True
                            AccMarker(AccPosition(rackIndex)).ColorFillSolid = Color.Green
                            DeckDisplay.ReDrawDeckObjects(Me, GraphicTopViewObj, DeckData.gWFRacks(rackIndex))
                        End If
                    Else
                        InstalledRack(rackIndex).Enabled = False
                        rackCompatible(rackIndex) = False
                        If rackIndex >= 16 Then
                            AccMarker(AccPosition(rackIndex)).Visible = False
                            AccMarker(AccPosition(rackIndex)).ColorFillSolid = Color.Transparent
                        End If
                    End If

                    imagePath = ""
                    showDeckImage = False
                    showAccImage = True
                    ' And binds tighter than Or. With showDeckImage False and showAccImage True,
                    ' only accessories (indexes above 15) get a new image, normal when compatible
                    ' and dimmed otherwise.
                    If rackIndex <= 15 And showDeckImage Or rackIndex > 15 And showAccImage Then
                        imagePath = Images.Acc_Image(DeckData.gWFRacks(rackIndex), Images.Rack_View.Top)
                        If rackCompatible(rackIndex) Then
                            imagePath = Images.Acc_Image(DeckData.gWFRacks(rackIndex), Images.Rack_View.Top)
                            InstalledRack(rackIndex)(0) = ImageInfo.enumGraphicDimmed.Normal
                        ElseIf Not rackCompatible(rackIndex) Then
                            imagePath = Images.Acc_Image(DeckData.gWFRacks(rackIndex), Images.Rack_View.Dimmed)
                            InstalledRack(rackIndex)(0) = ImageInfo.enumGraphicDimmed.Dimmed
                        End If
                        InstalledRack(rackIndex).BackgroundImage = Images.SetBitmap(Image.FromFile(imagePath), rackColorTransparent)
                    End If

                    ' This runs after the green fill, so interference on a deck position always shows red.
                    If rackIndex < 16 AndAlso DeckData.gWFRacks(rackIndex).IsInterference Then Pos(rackIndex).ColorFillSolid = Color.Red
                End If
            Next
        End If

        If Not IsEmptyList(EditWorkFlow.DeckGroups) Then
            For groupIndex As Integer = 1 To EditWorkFlow.DeckGroups.Count - 1
                If Not IsNothing(EditWorkFlow.DeckGroups(groupIndex)) Then
                    ' A group button is enabled only when its start rack passed the test above and
                    ' its current rack matches the object type at the group's StartPos. Groups
                    ' whose rack was not on the deck stay disabled.
                    If rackCompatible(EditWorkFlow.DeckGroups(groupIndex).StartRack) AndAlso EditWorkFlow.DeckGroups(groupIndex).CurrentRack.IsType(compatibleObjectType, EditWorkFlow.DeckGroups(groupIndex).StartPos, True) Then
                        If Not IsNothing(RackGroupBut(groupIndex)) Then RackGroupBut(groupIndex).Enabled = True
                    Else
                        If Not IsNothing(RackGroupBut(groupIndex)) Then RackGroupBut(groupIndex).Enabled = False
                    End If
                End If
            Next
        End If

        Return compatibleFound
    End Function

    Private Sub InstallWFRacks(Optional ByVal ForceDisplay As Boolean = False, Optional ByVal newOnly As Boolean = False)
        ' ForceDisplay draws the racks even when no workflow racks are loaded.
        If Not IsNothing(DeckData.gWFRacks) Or ForceDisplay Then
            DisplayRacks(newOnly)
            UpdateButtons()
        End If
    End Sub

    Private Sub CreateGroupButtons(ByVal selectedGroupIndex As Integer)
        For groupIndex As Integer = 1 To EditWorkFlow.DeckGroups.Count - 1
            ' A failure on one group is logged and does not stop the other buttons from being
            ' created.
            Try
                If Not IsNothing(EditWorkFlow.DeckGroups(groupIndex)) Then CreateGroupButton(groupIndex, groupIndex = selectedGroupIndex, EditWorkFlow.DeckGroups(groupIndex).StartRack)
            Catch ex As Exception
                PresentationLayer.Debug.DebugHelper.WriteDebugError(ex)
            End Try
        Next
        RedrawGroupsButs(GroupType.All, -1)
    End Sub

    Private Function GetRackFunction(ByVal TaskData As wfTaskBase, ByVal rackGroupType As EnumGroupType) As String
        Dim rackFunction As String = ""
        Select Case rackGroupType
            ' Barcode groups, like any type not listed, have no rack function and get an empty
            ' string.
            Case EnumGroupType.Barcode
            Case EnumGroupType.Input
                rackFunction = TaskData.InputRackFunction
            Case EnumGroupType.Aux
                rackFunction = TaskData.AuxRackFunction
            Case EnumGroupType.Output
                rackFunction = TaskData.OutputRackFunction
        End Select
        Return rackFunction
    End Function

    Private Sub ConfigGroupSelector()
        ' The skip selector is offered only for Transfer tasks whose group may be skipped.
        If TaskType = EnumTaskType.Transfer And canSkipGroup Then
            RackGroupBut(0).Enabled = True
        Else
            RackGroupBut(0).Enabled = False
        End If

        If SelectedGroup = -1 Then
            SelectGroup(-1)
        ElseIf SelectedGroup < -100 Or groupIsSkipped Then
            SelectGroup(0)
        ElseIf SelectedGroup > -1 Then
            SelectGroup(SelectedGroup)
        End If
    End Sub

    Private Sub ChangeTubegroup(ByVal initGroup As Integer, ByVal newGroup As Integer)
        Dim repaintRack(22) As Boolean
        For rackIndex As Integer = 0 To 22
            repaintRack(rackIndex) = False
        Next

        ' -1 means no previous group, so every existing rack is repainted. Otherwise only the old
        ' and new group ranges are repainted, and group 0 adds none.
        If initGroup = -1 Then
            For rackIndex As Integer = 0 To 22
                If DeckDisplay.RackExists(rackIndex, Nothing) Then repaintRack(rackIndex) = True
            Next
        Else
            If initGroup > 0 Then
                For rackIndex As Integer = EditWorkFlow.DeckGroups(initGroup).StartRack To EditWorkFlow.DeckGroups(initGroup).EndRack
                    repaintRack(rackIndex) = True
                Next
            End If
            If newGroup > 0 Then
                For rackIndex As Integer = EditWorkFlow.DeckGroups(newGroup).GroupStartRack To EditWorkFlow.DeckGroups(newGroup).GroupEndRack
                    repaintRack(rackIndex) = True
                Next
            End If
        End If

        For rackIndex As Integer = 0 To 22
            ' Painting uses SelectedGroup, not newGroup, so SelectedGroup must already hold the
            ' new group before this is called.
            If repaintRack(rackIndex) Then DeckDisplay.PaintRange(Me, SelectedGroup, GraphicTopViewObj, rackIndex, rackIndex, False, Nothing)
        Next
    End Sub
End Class
