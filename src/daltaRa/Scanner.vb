Imports daltaRa.Common
Imports daltaRa.Workflow
Imports daltaRa.Commands
Imports daltaRa.Database
Imports daltaRa.Data
Imports daltaRa.Sampler
Imports daltaRa.Common.Rack_Info
Imports daltaRa.Common.ToolData
Imports daltaRa.Tasks.Common

Module Scanner
  Public Sub CreateRacks(ByRef racks As DbRack(), data As String)

    'split data according to Racks
    Dim RackInfo() As String
    Dim pos As Integer = 0
    Dim RackMatspan As Integer
    Dim cluster As Integer
    Dim newCluster As Boolean = True
    Dim LastID As String = ""


    On Error Resume Next
    ' racks is ByRef, so the caller's array is emptied and rebuilt with one entry per
    ' comma-separated slot.
    If Not IsNothing(racks) Then ReDim racks(-1)
    On Error GoTo 0

    RackInfo = Split(data, ",")

    For i As Integer = 0 To RackInfo.Length - 1
      If Trim(RackInfo(i)) = "null" Then
        newCluster = True
      Else
        ' LastID keeps the last rack ID across "null" slots, so a cluster starts at every "null"
        ' and at every change of ID: "R1,R1,null,R2" gives clusters 1, 1, 2, 3.
        If LastID <> Trim(RackInfo(i)) Then newCluster = True
        LastID = Trim(RackInfo(i))
      End If
      If newCluster = True Then
        cluster += 1
        newCluster = False
        RackMatspan = 0
      End If
      RackMatspan += 1
      pos += 1
      ReDim Preserve racks(i)
      racks(i) = New DbRack
      With racks(i)
        ' Every slot gets a DbRack, but "null", "0000" and "#" slots keep the default ClassID,
        ' Position and ClusterNo.
        If Trim(RackInfo(i)) <> "null" And Trim(RackInfo(i)) <> "0000" And Trim(RackInfo(i)) <> "#" Then

          .ClassID = RackInfo(i)
          .Position = i
          .ClusterNo = cluster
          SetRackClass(.ClassID, racks(i))

        End If
      End With
    Next

  End Sub
  'set rack attributes
  Public Sub SetRackClass(rackID As String, ByRef Rack As DbRack)

    Dim dbReckRepo As DbRackClassRepository = SysData.UofW.RackClasses
    Dim rc As DbRackClass = Nothing

    ' An unknown class ID leaves RackClass unchanged.
    If dbReckRepo.Contains(rackID) Then
      rc = dbReckRepo.GetSingle(rackID)
      Rack.RackClass = rc
    End If
  End Sub
  Public Sub UpdateWFRacks(Data As String)

    'split data according to Racks
    Dim RackInfo() As String
    Dim pos As Integer = 0
    Dim LastID As String = ""
    Dim newCluster As Boolean = True
    Dim RackMatspan As Integer
    Dim cluster As Integer

    On Error Resume Next
    Dim racks() As DbRack = Nothing
    DeckData.gWFRacks = New List(Of DbRack)()
    On Error GoTo 0

    RackInfo = Split(Data, ",")
    ' Reads exactly 16 slots. Data needs 16 entries unless a "#" comes first, and slots after a
    ' "#" get no DbRack.
    For i As Integer = 0 To 15
      DeckData.gWFRacks.Add(New DbRack())
      If Trim(RackInfo(i)) = "null" Then ' this should be 'null' for installed racks in string param
        newCluster = True
      ElseIf Trim(RackInfo(i)) = "#" Then
        Exit For
      Else
        ' A cluster starts only at the first rack or after a "null", so neighbouring racks with
        ' different IDs share one: "A,B,null,C" gives clusters 1, 1, 2.
        If newCluster = True Then
          cluster += 1
          newCluster = False
          RackMatspan = 0
        End If
        RackMatspan += 1
        pos = i
        DeckData.gWFRacks(pos).ClassID = RackInfo(i)
        DeckData.gWFRacks(pos).Position = i
        DeckData.gWFRacks(pos).ClusterNo = cluster
        SetRackClass(DeckData.gWFRacks(pos).ClassID, DeckData.gWFRacks(pos))
      End If
    Next
  End Sub
  Public Function FindDeckRackbyPos(index As Integer, RackCls() As DbRack) As Integer

    If Not IsNothing(RackCls) Then
      ' Returns the array index of the match rather than its position, or -1 when nothing matches
      ' or the array is Nothing. The search starts at element 1.
      For i As Integer = 1 To UBound(RackCls)
        If RackCls(i).Position = index Then Return i
      Next
    End If
    Return -1
  End Function
  Private Function ConvertToDeckFormat(data As String) As String

    Dim deckpos(15) As String
    Dim RackInfo() As String
    Dim index As Integer
    Dim RackID As String
    Dim Pos As Integer
    Dim span As Integer
    Dim RackError As Boolean

    ' "X" marks a slot free for installation. CheckPosAndSpan accepts only spans lying wholly on
    ' "X" slots.
    For i As Integer = 0 To 15
      If DeckDisplay.RackExists(i) Then deckpos(i) = "X"
    Next
    ' Records are "|"-separated "index,rackID,pos" triples.
    RackInfo = Split(data, "|")
    For i As Integer = 0 To UBound(RackInfo)
      index = Split(RackInfo(i), ",")(0)
      RackID = Split(RackInfo(i), ",")(1)
      Pos = Split(RackInfo(i), ",")(2)
      span = 0
      If SysData.UofW.RackClasses.Contains(RackID) Then span = SysData.UofW.RackClasses.GetSingle(RackID).MatSpan
      If span = 0 Then
        RackError = True
      ElseIf CheckPosAndSpan(deckpos, Pos, span) = False Then
        RackError = True
      Else
        ' A rack puts its ID on its first slot and "#" on the other slots of its span: pos 2 with
        ' span 3 fills slot 2 with the ID and slots 3 and 4 with "#".
        deckpos(Pos) = RackID
        For p As Integer = Pos + 1 To Pos + span - 1
          deckpos(p) = "#"
        Next
      End If
    Next
    If RackError = True Then Messages.DispMsg("An error occured with the installation of one or more Racks. Rack will not be intstalled", "Ok")
    ConvertToDeckFormat = ""
    For i As Integer = 0 To 15
      ' Free slots become "null", the empty-slot token that CreateRacks and UpdateWFRacks read.
      If deckpos(i) = "X" Then deckpos(i) = "null"
      If i = 0 Then ConvertToDeckFormat = deckpos(i) Else ConvertToDeckFormat = ConvertToDeckFormat & "," & deckpos(i)
    Next

  End Function


  Private Function CheckPosAndSpan(deckpos() As String, Pos As Integer, Span As Integer) As Boolean

    ' Pos + Span - 1 must stay within 0 to 15. A span of 0 returns True.
    For i As Integer = Pos To Pos + Span - 1
      If deckpos(i) <> "X" Then Return (False)
    Next
    Return (True)

  End Function

  Public Sub CreateTooldata(datasource As Data_Display)

    Dim Data As String = String.Empty

    Select Case datasource
      Case Data_Display.Scanned
        If (IsNothing(WF_Tools)) Then Exit Sub
        Dim tools() As String = Split(Data, ",")
        For i As Integer = 0 To UBound(tools)
          For t As Integer = 0 To WF_Tools.Count - 1
            ' ParkPosition is 1-based: the serial at index 0 parks at 1.
            If WF_Tools(t).SerialNo = tools(i) Then WF_Tools(t).ParkPosition = i + 1
          Next
        Next
      Case Data_Display.Registered
        Dim index As Integer = 0
        Dim tools As List(Of DbTool) = SysData.UofW.Tools.SelectAll().ToList()
        For Each tool As daltaRa.Database.DbTool In tools
          Try
            ' WF_Tools is added to and never cleared, so each call appends the registered tools
            ' again.
            If tool.IsRegistered Then
              WF_Tools.Add(tool)
            End If
          Catch ex As Exception
            Messages.ShowMsg(String.Format("Error '{0}'{1},loading tool: {2} (Tool Class: {3})",
                                           ex.Message, vbCrLf, tool.Name_SafeGet(),
                                           tool.ToolClassID))
          End Try

        Next


    End Select
  End Sub
  Public Sub CreateSubTooldata()

    Dim index As Integer = 0
    Dim scRepo As DbSubToolClassRepository = SysData.UofW.SubToolClasses
    Dim subTools As List(Of DbSubToolClass) = scRepo.SelectAll().ToList()
    For Each st As daltaRa.Database.DbSubToolClass In subTools
      Try
        ReDim Preserve RegSubToolClasses(index)
        RegSubToolClasses(index) = New DbSubToolClass
        RegSubToolClasses(index) = st
        ' index advances only after a class is stored, so it counts the classes copied.
        index = index + 1
      Catch ex As Exception
        Messages.ShowMsg(String.Format("Error '{0}'{1},loading subtool class: {2}",
                                       ex.Message, vbCrLf, RegSubToolClasses(index).SubToolClassID))
      End Try

    Next
  End Sub

  Function CreateInstalledRackdata(Optional racks As List(Of DbRack) = Nothing, Optional includeHeight As Boolean = False) As List(Of DbRack)

    'Get rack info from DB
    If IsNothing(racks) Then racks = SysData.UofW.Racks.GetAll().ToList()
    Dim Rackdata As Rack_Data
    For i As Integer = 0 To racks.Count - 1
      Rackdata = New Rack_Data

      ' Racks with Position -1 get a Rack_Data with Index -1 to mark them as not installed.
      If Not IsNothing(racks(i)) AndAlso racks(i).Position <> -1 Then
        Dim rc As DbRackClass = racks(i).RackClass
        With Rackdata
          .ClassID = rc.ClassID
          .Index = i
          .Deck_pos = i 'dbrack.position includes all rackpos in cluster, the rack.index is the rackinstallation order
          .Mat_Span = rc.MatSpan
          .LeftMargin = rc.Outer_Margin(DbRackClass.pos.left, True)
          .RightMargin = rc.Outer_Margin(DbRackClass.pos.right, True)
          .LeftOverlap = rc.Outer_Overlap(DbRackClass.pos.left)
          .RightOverlap = rc.Outer_Overlap(DbRackClass.pos.right)
          ' The heights keep their defaults unless includeHeight is set.
          If includeHeight Then
            .MinObjHeight = rc.ObjHeight_Min
            .MaxObjHeight = rc.ObjHeight_Max
          End If
          .ClassName = rc.Name
        End With
        racks(i).RackData = Rackdata
        Rackdata = Nothing
      Else
        Rackdata.Index = -1
        racks(i).RackData = Rackdata
        Rackdata = Nothing
      End If
    Next

    ' The same list is returned, with its items updated in place.
    Return racks
  End Function
  Public Sub AddMissingRackData(ByRef racks As List(Of DbRack))
    'We need here to add rackdata to the racks. This is because there are no racks installed in workflow racks
    Dim Rackdata As Rack_Data
    Dim allracks = SysData.UofW.Racks.GetAll().ToList()
    Dim NeedUpdate As Boolean = True
    For i As Integer = 0 To 15
      ' Both lists must hold at least 16 racks indexed by deck slot. A rack installed in the
      ' database but not in the workflow list is replaced by the database rack.
      If allracks(i).Position <> -1 And racks(i).Position = -1 Then
        Rackdata = New Rack_Data
        With Rackdata
          .ClassID = allracks(i).RackClass.ClassID
          .Index = i
          .Deck_pos = allracks(i).Position
          .Mat_Span = allracks(i).RackClass.MatSpan
          .LeftMargin = allracks(i).RackClass.Outer_Margin(DbRackClass.pos.left, True)
          .RightMargin = allracks(i).RackClass.Outer_Margin(DbRackClass.pos.right, True)
          .LeftOverlap = allracks(i).RackClass.Outer_Overlap(DbRackClass.pos.left)
          .RightOverlap = allracks(i).RackClass.Outer_Overlap(DbRackClass.pos.right)
          ' A zero object height counts as unset, so the class height is used instead: Height 85
          ' with ObjHeight_Min 0 gives MinObjHeight 85.
          If allracks(i).RackClass.ObjHeight_Min = 0.0 Then .MinObjHeight = allracks(i).RackClass.Height _
            Else .MinObjHeight = allracks(i).RackClass.ObjHeight_Min
          If allracks(i).RackClass.ObjHeight_Max = 0.0 Then .MaxObjHeight = allracks(i).RackClass.Height _
           Else .MaxObjHeight = allracks(i).RackClass.ObjHeight_Max
          .ClassName = allracks(i).RackClass.Name
        End With
        racks(i) = allracks(i)
        racks(i).RackData = Rackdata
        Rackdata = Nothing
      End If
    Next
  End Sub

  Public Sub CreateRackClassData()

    gRackClasses = SysData.UofW.RackClasses.GetAll().ToList()

  End Sub

  Public Sub ScanDeckTools(sender As Object, Optional wf As wfWorkflow = Nothing, Optional toolsToLock As List(Of ToolInfo) = Nothing)

    Dim DeviceStatus As CalibLoad

    DeviceStatus = RunCommands.ConnectToDaltara(True, True, False, True, True, True)
    If DeviceStatus = CalibLoad.Fault Then Exit Sub
    If Not daltaRaSampler.Instance.IsConnected Then Exit Sub

    If IsNothing(dscan) Then dscan = New Deck_Scan()
    ' The handler is attached only around instrument calls, and dscan must exist first because
    ' OnGraphicCommand routes graphics to it.
    AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
    If Not RunCommands.DoInit(Nothing, daltaRaSampler.AxisInit.Default, False, True) Then
      Messages.DispMsg("daltaRa could not initialise", "OK", sender)
      ' On a failed init the form and handler are dropped, so no later graphic command reaches a
      ' disposed form.
      If Not IsNothing(dscan) Then
        dscan.Dispose()
        dscan = Nothing
      End If
      RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
      Exit Sub
    End If
    RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand

    ' Declared before Try so the bumper-fault path can restore it.
    Dim PreviousMode As EnumProcessMode = Nothing
    Try
      PreviousMode = CommandBase.ProcessMode
      ' ProcessMode is Scanning only while the dialog runs, and the saved mode is restored after
      ' it.
      CommandBase.ProcessMode = EnumProcessMode.Scanning
      Graphics_Interpreter.scanning = True
      'OnlyFromDb is set true, so that scan form does not load in the same way as e.g. a workflow, 
      'handling can be done in this function from past on
      dscan.Loadform(sender, RegType.Tools, wf, Deck_Scan.Checking.NoChecking, True, toolsToLock, False)
      ' ShowDialog blocks until the scan form closes.
      dscan.ShowDialog()
      AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
      LockCommands.Instance.LockSystem()
      RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand

      dscan.Hide()
      dscan.Close()
      dscan.Dispose()
      dscan = Nothing
      CommandBase.ProcessMode = PreviousMode
    Catch ex As Exception
      If ex.Message.Contains("BUMPER fault which caused INVALID_STATE") Then
        If dscan IsNot Nothing Then
          AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
          daltaRaSampler.Instance.HandleBumperFault()
          RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
          dscan.Hide()
          dscan.Close()
          dscan.Dispose()
          dscan = Nothing
          AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
          LockCommands.Instance.LockSystem()
          RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
          CommandBase.ProcessMode = PreviousMode
        End If
      Else
        WriteDebug(ex.ToString())
        If dscan IsNot Nothing Then
          dscan.Hide()
          dscan.Close()
          dscan.Dispose()
          dscan = Nothing
        End If
        AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
        LockCommands.Instance.LockSystem()
        RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
        CommandBase.ProcessMode = PreviousMode
      End If
    End Try
  End Sub

#Region "EventHandler"
  Private Sub OnGraphicCommand(ByVal sender As Object, ByVal args As Common.wfGraphicEventArgs)

    Active_Form = dscan
    If showOnGraphics Then Console.WriteLine("OnGraphics = " & Active_Form.Name & ": " & args.GraphicMessageID.ToString())
    Try
      ' Graphic commands can arrive off the UI thread. Invoke runs Graphic_Handler on the form's thread and
      ' waits for it.
      If dscan.InvokeRequired Then 'and the helpform here is added here explicitly
        Dim d As New wfGraphicEventDelegate(AddressOf Graphic_Handler)
        dscan.Invoke(d, New Object() {args})
      Else
        Graphic_Handler(args)
      End If
    Catch ex As Exception
      ' Errors are logged and not rethrown, so one failed graphic update does not stop the caller.
      WriteDebug(ex.ToString())
    End Try
  End Sub

#End Region

End Module
