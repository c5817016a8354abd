Imports daltaRa.Common
Imports daltaRa.Common.ToolData
Imports daltaRa.Commands
Imports daltaRa.Data
Imports daltaRa.Database

''' <summary>
''' The tool pages' shared parts (Deck_Tools and Deck_Register): the tool list on the left
''' (pnlEditor with its scroll holder and arrows), the tool data panel on the right (picture,
''' name and information rows), registration of a scanned tool, and whether a task's tool can be
''' locked to the workflow. The owner is the page; its public fields of the same names receive
''' the panels.
''' </summary>
Public Module ToolEditor

    ''' <summary>
    ''' Registers the scanned tool: an unknown serial number becomes a new tool of the class, a
    ''' known one takes the name and class. The tool is parked at position. False when the class is
    ''' unknown or the name empty.
    ''' </summary>
    Public Function RegisterTool(ByVal serialNo As String, ByVal toolName As String, ByVal classID As String, ByVal position As Integer) As Boolean
        Dim toolClass As DbToolClass = SysData.UofW.ToolClasses.GetSingle(classID)
        If toolClass Is Nothing OrElse String.IsNullOrEmpty(serialNo) OrElse String.IsNullOrEmpty(toolName) Then Return False
        Try
            Dim tool As DbTool = SysData.UofW.Tools.GetSingle(serialNo)
            If tool Is Nothing Then
                tool = DbTool.Create(serialNo, toolClass.Description)
                tool.ToolID = serialNo
                tool.SerialNo = serialNo
                tool.LockedTo = "-"
                tool.Version = toolClass.Version.ToString()
                SysData.UofW.Tools.Add(tool)
            End If
            tool.ToolClass = toolClass
            tool.ToolClassID = toolClass.ToolClassID
            tool.Name = toolName
            tool.ParkPosition = position
            tool.IsRegistered = True
            tool.RegisteredBy = ActiveSession.User.Username
            tool.RegisteredDate = DateTime.Now.Ticks
            SysData.UofW.Tools.SaveChanges()
            Return True
        Catch ex As Exception
            Debug.WriteDebugError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The generic (serial-less) tool of the class, registered and parked at position.
    ''' </summary>
    Public Sub RegisterGenericTool(ByVal classID As String, ByVal position As String)
        CommandBase.CreateGenericTool(classID, True, True)
        Dim tool As DbTool = SysData.UofW.Tools.GetSingle("#" & classID)
        If tool Is Nothing Then Exit Sub
        tool.IsRegistered = True
        tool.ParkPosition = CInt(Val(position))
        SysData.UofW.Tools.SaveChanges()
    End Sub

    ''' <summary>
    ''' The tool list: pnlEditor (its Text is the list title), pnlEditorScrollHolder clipping
    ''' pnlEditorScroll, the up and down arrows and pnlEditorFunc below for the page's buttons.
    ''' Rows are owner.butheight high, owner.spacer apart, owner.NumberOfVisibleButtons visible.
    ''' </summary>
    Public Sub DrawEditor(ByVal owner As Object, ByVal tool As Object)
        Dim rows As Integer = owner.NumberOfVisibleButtons
        Dim rowHeight As Integer = owner.butheight + owner.spacer

        Dim editor As New pnl_SimplePanel
        With editor
            .Parent = owner
            Set_Panel_New(editor)
            .Left = Skin.Background.FramePos_left + sn(30)
            .Top = Skin.Background.FramePos_top + sn(110)
            .Width = CInt(Skin.Background.FrameSize_Width * 0.45)
            .Height = rows * rowHeight + sn(110)
            .TextAlign = ContentAlignment.TopLeft
            .TextMargin = New Padding(sn(20), sn(8), 0, 0)
            .Font = eFont.Font("Arial", sn(12), FontStyle.Bold)
            .Text = "Tools"
        End With
        owner.pnlEditor = editor

        Dim holder As New pnl_SimplePanel
        With holder
            .Parent = editor
            Set_SimplePanel_New(holder)
            .Left = sn(10)
            .Top = sn(40)
            .Width = editor.Width - .Left - sn(60)
            .Height = rows * rowHeight
        End With
        owner.pnlEditorScrollHolder = holder

        Dim scroll As New pnl_SimplePanel
        With scroll
            .Parent = holder
            Set_SimplePanel_New(scroll)
            .Left = 0
            .Top = 0
            .Width = holder.Width
            .Height = holder.Height
        End With
        owner.pnlEditorScroll = scroll

        Dim up As New but_IndentedRound
        With up
            .Parent = editor
            Set_ArrowButton_New(up, ButtonDirection.Up)
            .Width = sn(40)
            .Height = sn(40)
            .Left = editor.Width - .Width - sn(10)
            .Top = holder.Top + holder.Height \ 2 - .Height - sn(10)
            .Enabled = False
        End With
        owner.ListUpArrow = up

        Dim down As New but_IndentedRound
        With down
            .Parent = editor
            Set_ArrowButton_New(down, ButtonDirection.Down)
            .Width = sn(40)
            .Height = sn(40)
            .Left = up.Left
            .Top = holder.Top + holder.Height \ 2 + sn(10)
            .Enabled = False
        End With
        owner.ListDwnArrow = down

        Dim func As New pnl_SimplePanel
        With func
            .Parent = editor
            Set_SimplePanel_New(func)
            .Left = holder.Left
            .Top = holder.Top + holder.Height + sn(10)
            .Width = holder.Width
            .Height = editor.Height - .Top - sn(10)
        End With
        owner.pnlEditorFunc = func
    End Sub

    ''' <summary>
    ''' The tool data panel right of the list: PnlToolInfoHolder holding PnlToolInfo with the
    ''' picture (pnlPicHolder, PicPanel), the name (Toolname), the information rows (ToolInfo)
    ''' and the tool's conformance (OptionInfo, shown by ManageToolConformanceVisibility). It stays
    ''' hidden until a tool is shown unless show is set.
    ''' </summary>
    Public Sub DrawToolDataPanel(ByVal owner As Object, ByVal show As Boolean)
        Dim editor As pnl_SimplePanel = owner.pnlEditor

        Dim holder As New pnl_SimplePanel
        With holder
            .Parent = owner
            Set_Panel_New(holder)
            .Left = editor.Left + editor.Width + sn(20)
            .Top = editor.Top
            .Width = Skin.Background.FramePos_left + Skin.Background.FrameSize_Width - .Left - sn(30)
            .Height = editor.Height
            .Visible = show
        End With
        owner.PnlToolInfoHolder = holder

        Dim info As New pnl_SimplePanel
        With info
            .Parent = holder
            Set_SimplePanel_New(info)
            .Left = sn(10)
            .Top = sn(10)
            .Width = holder.Width - sn(20)
            .Height = holder.Height - sn(20)
        End With
        owner.PnlToolInfo = info

        Dim picHolder As New pnl_SimplePanel
        With picHolder
            .Parent = info
            Set_SimplePanel_New(picHolder)
            .Left = 0
            .Top = 0
            .Width = CInt(info.Width * 0.25)
            .Height = CInt(info.Height * 0.6)
        End With
        owner.pnlPicHolder = picHolder

        Dim pic As New pnl_SimplePanel
        With pic
            .Parent = picHolder
            Set_SimplePanel_New(pic)
            .Dock = DockStyle.Fill
            .BackgroundImageLayout = ImageLayout.Zoom
        End With
        owner.PicPanel = pic

        Dim name As New pnl_SimpleText
        With name
            .Parent = info
            .Left = picHolder.Width + sn(10)
            .Top = 0
            .Width = info.Width - .Left
            .Height = sn(40)
            .Font = eFont.Font("Arial", sn(14), FontStyle.Bold)
            .ForeColor = Color.White
            .ColorFillSolid = Color.Transparent
            .TextAlign = ContentAlignment.MiddleLeft
            .Text = ""
        End With
        owner.Toolname = name

        Dim rows As New pnl_SimplePanel
        With rows
            .Parent = info
            Set_SimplePanel_New(rows)
            .Left = name.Left
            .Top = name.Top + name.Height + sn(5)
            .Width = name.Width
            .Height = info.Height - .Top
        End With
        owner.ToolInfo = rows

        Dim conformance As New pnl_SimplePanel
        With conformance
            .Parent = info
            Set_SimplePanel_New(conformance)
            .Left = 0
            .Top = picHolder.Top + picHolder.Height + sn(5)
            .Width = picHolder.Width
            .Height = sn(40)
            .ForeColor = Color.White
            .Font = eFont.Font("Arial", sn(8), FontStyle.Regular)
            .Visible = False
        End With
        owner.OptionInfo = conformance
    End Sub

    ''' <summary>
    ''' Shows the data panel with the name of owner.SelectedTool (red while it has none).
    ''' </summary>
    Public Sub DisplayToolInfoPanel(ByVal owner As Object)
        Dim tool As DbTool = owner.SelectedTool
        Dim name As pnl_SimpleText = owner.Toolname
        If tool IsNot Nothing AndAlso Not String.IsNullOrEmpty(tool.Name) Then
            name.Text = tool.Name
            name.ForeColor = Color.White
        Else
            name.Text = "Unnamed Tool"
            name.ForeColor = Color.Red
        End If
        owner.PnlToolInfoHolder.Visible = True
    End Sub

    ''' <summary>
    ''' One row in owner.ToolInfo per fact of owner.SelectedTool (owner.Info holds them).
    ''' </summary>
    Public Sub DisplayToolInfo(ByVal owner As Object, ByVal editable As Boolean)
        Dim tool As DbTool = owner.SelectedTool
        Dim panel As pnl_SimplePanel = owner.ToolInfo
        panel.Controls.Clear()
        If tool Is Nothing Then Exit Sub

        Dim facts As New List(Of String)
        Dim toolClass As DbToolClass = tool.ToolClass
        If toolClass IsNot Nothing Then
            facts.Add(String.Format("Tool Class: {0} - {1}", toolClass.ToolClassID, toolClass.Description))
            facts.Add(String.Format("Tool Type: {0}", toolClass.ToolType))
            facts.Add(String.Format("Maximum Volume: {0} µL", toolClass.MaxVolume))
        End If
        facts.Add(String.Format("Serial No: {0}", tool.SerialNo))
        If tool.IsRegistered Then
            facts.Add(String.Format("Registered: {0} {1}", tool.RegisteredBy, If(tool.RegisteredDate > 0, New DateTime(tool.RegisteredDate).ToString("dd MMM yyyy"), "")))
        Else
            facts.Add("Registered: No")
        End If
        facts.Add(String.Format("Park Position: {0}", If(tool.ParkPosition > 0, tool.ParkPosition.ToString(), "Not on the deck")))
        facts.Add(String.Format("Plunger Cycles: {0}   Exchange Cycles: {1}", tool.PlungerCycles, tool.ExchangeCycles))

        Dim rows(facts.Count - 1) As pnl_SimpleText
        For i As Integer = 0 To facts.Count - 1
            rows(i) = New pnl_SimpleText
            With rows(i)
                .Parent = panel
                .Left = 0
                .Top = i * sn(30)
                .Width = panel.Width
                .Height = sn(28)
                .Font = eFont.Font("Arial", sn(10), FontStyle.Regular)
                .ForeColor = Color.White
                .ColorFillSolid = Color.Transparent
                .TextAlign = ContentAlignment.MiddleLeft
                .Text = facts(i)
                .Enabled = editable
            End With
        Next
        owner.Info = rows
    End Sub

    ''' <summary>
    ''' The picture of the tool's class (its Icon in the tool images), or none.
    ''' </summary>
    Public Sub DisplayToolPicture(ByVal tool As Object, ByVal owner As Object)
        Dim pic As pnl_SimplePanel = owner.PicPanel
        pic.BackgroundImage = Nothing
        If tool Is Nothing OrElse tool.ToolClass Is Nothing Then Exit Sub
        Try
            pic.BackgroundImage = Images.GetToolImage(tool.ToolClass.Icon)
        Catch ex As Exception
            Debug.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Whether the task's tool can be locked to the workflow: a missing, generic or unregistered
    ''' tool cannot; a tool locked to this workflow keeps its lock (ToolCanLockAndLock); one locked
    ''' to another workflow is Locked; any other can be locked.
    ''' </summary>
    Public Function CheckToolCanLock(ByVal tool As Object, ByVal workflowID As String, ByVal groupIndex As Integer, ByVal taskIndex As Integer) As LockStatus
        Dim t As DbTool = TryCast(tool, DbTool)
        If t Is Nothing OrElse t.isGeneric OrElse Not t.IsRegistered Then Return LockStatus.Cannot_Lock
        If t.Locked_Exclusive_To_WFID(workflowID) Then Return LockStatus.ToolCanLockAndLock
        If t.isLocked Then Return LockStatus.Locked
        Return LockStatus.Can_Lock
    End Function

End Module
