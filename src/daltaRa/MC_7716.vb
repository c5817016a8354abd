Imports daltaRa.Common
Imports daltaRa.Commands
Imports daltaRa.Data

''' <summary>
''' Manual control panel for the probe dispenser. Buttons and values are module-level, so they
''' persist between calls to ManualControls.
''' </summary>
Public Module MC_7716

  'XT Probe Dispenser
  'ACC 7716

  'Function Buttons
  Private but_7716_Init As but_ListButton
  Private but_7716_AspSpeed As but_ListButton
  Private but_7716_AspPause As but_ListButton
  Private but_7716_DispSpeed As but_ListButton
  Private but_7716_DispPause As but_ListButton
  Private but_7716_SetPort As but_ListButton
  Private but_7716_SetVol As but_ListButton
  Private but_7716_Asp As but_SimpleButton
  Private but_7716_Disp As but_SimpleButton
  Private but_7716_Purge As but_SimpleButton

  Private lft As Integer
  Private wdth As Integer
  Private hght As Integer
  Private myParent As Object
  Private myParentForm As Form
  ''' <summary>
  ''' Holds every button created here; EnableManualControl walks this list to lock or release the
  ''' whole panel.
  ''' </summary>
  Private TheControls As New List(Of System.Windows.Forms.Control)
  ''' <summary>
  ''' Result of CheckInit, or True after INIT. Setting and action buttons are enabled only while
  ''' this is True.
  ''' </summary>
  Private init As Boolean = False

  ''' <summary>
  ''' These values are passed to the pump commands and mirror the AuxText of their buttons after
  ''' setup or an edit.
  ''' </summary>
  Private aspSpeed As Single
  Private aspPause As Single
  Private dispSpeed As Single
  Private dispPause As Single
  ''' <summary>
  ''' 1 selects the side port, 0 the top port.
  ''' </summary>
  Private port As Integer
  Private vol As Single


  ''' <summary>
  ''' Render the buttons for the probe dispenser
  ''' </summary>
  ''' <param name="owner">The object that contains the controls</param>
  ''' <param name="parentForm">the parent form that houses the control objects</param>
  ''' <remarks></remarks>
  Public Sub ManualControls(ByVal owner As Object, ByVal parentForm As Form)
    myParent = owner
    myParentForm = parentForm
    ' Runs before layout because every button's Enabled state depends on it.
    init = CheckInit()

    lft = sn(30)
    ' Buttons span the owner width less the left margin on both sides, e.g. owner width 400 with
    ' lft 30 gives 340.
    wdth = CInt(owner.width - (lft * 2))
    hght = sn(45)

    'Init Probe Dispenser
    If IsNothing(but_7716_Init) Then
      but_7716_Init = New but_ListButton
      TheControls.Add(but_7716_Init)
    End If
    With but_7716_Init
      .Parent = owner
      .Height = hght
      set_AccButton_New(but_7716_Init)
      .Top = sn(30)
      .Left = lft
      .Width = wdth
      .Text = "Initialize"
      .TextAlign = ContentAlignment.MiddleCenter
      .Tag = "INIT"
      .Visible = True
      RemoveHandler .ButCLick, AddressOf ButClick
      AddHandler .ButCLick, AddressOf ButClick
    End With

    'Aspirate Speed
    If but_7716_AspSpeed Is Nothing Then
      but_7716_AspSpeed = New but_ListButton
      TheControls.Add(but_7716_AspSpeed)
    End If
    With but_7716_AspSpeed
      .Parent = owner
      .Height = hght
      set_AccButton_New(but_7716_AspSpeed)
      ' Each row sits below the previous one; paired buttons share Top and each take half the
      ' width.
      .Top = but_7716_Init.Top + but_7716_Init.Height + sn(20)
      .Left = lft
      .Width = CInt(wdth * 0.5)
      .AuxSpacePercent = 31
      .Text = "Aspirate µL/sec"
      .Tag = "ASPSPEED"
      ' The default comes from tool class 0150. ButClick reads the same parameter's Low and High
      ' for the entry range.
      .AuxText = SysData.UofW.ToolClasses.GetSingle("0150").GetParameter("DefaultAspirateFlowrate").Value.ToString()
      ' CSng throws if AuxText is not numeric.
      aspSpeed = CSng(.AuxText)
      .Visible = True
      .Enabled = init
      RemoveHandler .ButCLick, AddressOf ButClick
      AddHandler .ButCLick, AddressOf ButClick
    End With

    'Aspirate Pause
    If but_7716_AspPause Is Nothing Then
      but_7716_AspPause = New but_ListButton
      TheControls.Add(but_7716_AspPause)
    End If
    With but_7716_AspPause
      .Parent = owner
      .Height = hght
      set_AccButton_New(but_7716_AspPause)
      .Top = but_7716_AspSpeed.Top
      .Left = but_7716_AspSpeed.Left + but_7716_AspSpeed.Width
      .Width = CInt(wdth * 0.5)
      .AuxSpacePercent = 20
      .Text = "Asp Pause (sec)"
      ' Pauses start at zero seconds each time the panel is built.
      .AuxText = "0"
      aspPause = CSng(.AuxText)
      .Tag = "ASPPAUSE"
      .Visible = True
      .Enabled = init
      RemoveHandler .ButCLick, AddressOf ButClick
      AddHandler .ButCLick, AddressOf ButClick
    End With

    'Dispense Speed
    If but_7716_DispSpeed Is Nothing Then
      but_7716_DispSpeed = New but_ListButton
      TheControls.Add(but_7716_DispSpeed)
    End If
    With but_7716_DispSpeed
      .Parent = owner
      .Height = hght
      set_AccButton_New(but_7716_DispSpeed)
      .Top = but_7716_AspSpeed.Top + but_7716_AspSpeed.Height + sn(10)
      .Left = lft
      .Width = CInt(wdth * 0.5)
      .AuxSpacePercent = 31
      .Text = "Dispense µL/sec"
      .AuxText = SysData.UofW.ToolClasses.GetSingle("0150").GetParameter("DefaultDispenseFlowrate").Value.ToString()
      dispSpeed = CSng(.AuxText)
      .Tag = "DISPSPEED"
      .Visible = True
      .Enabled = init
      RemoveHandler .ButCLick, AddressOf ButClick
      AddHandler .ButCLick, AddressOf ButClick
    End With

    'Dispense Pause
    If but_7716_DispPause Is Nothing Then
      but_7716_DispPause = New but_ListButton
      TheControls.Add(but_7716_DispPause)
    End If
    With but_7716_DispPause
      .Parent = owner
      .Height = hght
      set_AccButton_New(but_7716_DispPause)
      .Top = but_7716_DispSpeed.Top
      .Left = but_7716_DispSpeed.Left + but_7716_DispSpeed.Width
      .Width = CInt(wdth * 0.5)
      .AuxSpacePercent = 20
      .Text = "Disp Pause (sec)"
      .AuxText = "0"
      dispPause = CSng(.AuxText)
      .Tag = "DISPPAUSE"
      .Visible = True
      .Enabled = init
      RemoveHandler .ButCLick, AddressOf ButClick
      AddHandler .ButCLick, AddressOf ButClick
    End With

    If but_7716_SetPort Is Nothing Then
      but_7716_SetPort = New but_ListButton
      TheControls.Add(but_7716_SetPort)
    End If
    With but_7716_SetPort
      .Parent = owner
      .Height = hght
      set_AccButton_New(but_7716_SetPort)
      .Top = but_7716_DispSpeed.Top + but_7716_DispSpeed.Height + sn(10)
      .Left = lft
      .Width = CInt(wdth * 0.5)
      .AuxSpacePercent = 60
      .Text = "Port:"
      .AuxText = "Side Port"
      ' Port is derived from the shown text, so this must match the list items used in SETPORT.
      If .AuxText = "Side Port" Then port = 1 Else port = 0
      .Tag = "SETPORT"
      .Visible = True
      .Enabled = init
      RemoveHandler .ButCLick, AddressOf ButClick
      AddHandler .ButCLick, AddressOf ButClick
    End With

    If but_7716_SetVol Is Nothing Then
      but_7716_SetVol = New but_ListButton
      TheControls.Add(but_7716_SetVol)
    End If
    With but_7716_SetVol
      .Parent = owner
      .Height = hght
      set_AccButton_New(but_7716_SetVol)
      .Top = but_7716_SetPort.Top
      .Left = but_7716_SetPort.Left + but_7716_SetPort.Width
      .Width = CInt(wdth * 0.5)
      .AuxSpacePercent = 31
      .Text = "Volume (µL)"
      ' Default volume; the edit dialog allows 1 - 5000 µL.
      .AuxText = "3000"
      vol = CSng(.AuxText)
      .Tag = "SETVOL"
      .Visible = True
      .Enabled = init
      RemoveHandler .ButCLick, AddressOf ButClick
      AddHandler .ButCLick, AddressOf ButClick
    End With


    'Aspirate
    If but_7716_Asp Is Nothing Then
      but_7716_Asp = New but_SimpleButton
      TheControls.Add(but_7716_Asp)
    End If
    With but_7716_Asp
      .Parent = owner
      .Height = hght
      set_FunctionButton_New(but_7716_Asp)
      .Padding = New System.Windows.Forms.Padding(sn(2), 0, sn(2), 0)
      .Top = but_7716_SetPort.Top + but_7716_SetPort.Height + sn(10)
      .Left = lft
      ' Three buttons at 33% each leave about 1% unused, e.g. wdth 340 gives 112 each, 336 in
      ' total.
      .Width = CInt(wdth * 0.33)
      .Text = "Aspirate"
      .Tag = "ASP"
      .Visible = True
      .Enabled = init
      ' Function buttons go to ButClick_Func, which asks for the reservoir, then sends the command
      ' without locking the other controls.
      RemoveHandler .ButCLick, AddressOf ButClick_Func
      AddHandler .ButCLick, AddressOf ButClick_Func
    End With

    'Dispense
    If but_7716_Disp Is Nothing Then
      but_7716_Disp = New but_SimpleButton
      TheControls.Add(but_7716_Disp)
    End If
    With but_7716_Disp
      .Parent = owner
      .Height = hght
      set_FunctionButton_New(but_7716_Disp)
      .Padding = New System.Windows.Forms.Padding(sn(2), 0, sn(2), 0)
      .Top = but_7716_Asp.Top
      .Left = but_7716_Asp.Left + but_7716_Asp.Width
      .Width = CInt(wdth * 0.33)
      .AuxSpacePercent = 0
      .Text = "Dispense"
      .Tag = "DISP"
      .Visible = True
      .Enabled = init
      RemoveHandler .ButCLick, AddressOf ButClick_Func
      AddHandler .ButCLick, AddressOf ButClick_Func
    End With

    'Purge
    If but_7716_Purge Is Nothing Then
      but_7716_Purge = New but_SimpleButton
      TheControls.Add(but_7716_Purge)
    End If
    With but_7716_Purge
      .Parent = owner
      .Height = hght
      set_FunctionButton_New(but_7716_Purge)
      .Padding = New System.Windows.Forms.Padding(sn(2), 0, sn(2), 0)
      .Top = but_7716_Asp.Top
      .Left = but_7716_Disp.Left + but_7716_Disp.Width
      .Width = CInt(wdth * 0.33)
      .AuxSpacePercent = 0
      .Text = "Purge"
      .Tag = "PURGE"
      .Visible = True
      .Enabled = init
      RemoveHandler .ButCLick, AddressOf ButClick_Func
      AddHandler .ButCLick, AddressOf ButClick_Func
    End With

  End Sub

  'Check the initialisation status of the XT Probe Dispenser
  Private Function CheckInit()
    ' Shown in the owner's text while the status query runs.
    myParent.Text = "Checking Status of Probe Dispenser"
    ' Demo mode reports the pump as initialised so the panel is usable without hardware.
    If Mode.IsDemo Then Return True
    ' Only the active probe dispenser is queried.
    Return XT_Dispenser.Instance.ACCs(XT_Dispenser.ActivePDIndex).IsInit
  End Function

  Public Sub CloseManualControl()
    For Each c In TheControls
      c.Hide()
      c = Nothing
      TheControls.Remove(c)
    Next
  End Sub
  ''' <summary>
  ''' With status False every control except sender is disabled; with no sender nothing changes.
  ''' With status True all controls are enabled only if init is True.
  ''' </summary>
  Sub EnableManualControl(ByVal status As Boolean, Optional ByVal sender As Object = Nothing)
    'When a control is clicked disable the rest so no other command can be executed at the same time
    For Each c In TheControls
      If status = False Then
        If Not IsNothing(sender) Then
          If c IsNot sender Then c.Enabled = status And init
        End If
      Else
        c.Enabled = status And init
      End If
    Next
  End Sub

  ''' <summary>
  ''' Each command uses the volume, flowrates, pauses and port currently held in the module fields.
  ''' </summary>
  Private Sub ButClick_Func(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs)
    'Volume Guard
    FrmDialog.DisplayMessage("Carefully remove the probe dispenser from its holder and place/hold it in a suitable reservoir with sufficient available volume", "Cancel|OK")
    FrmDialog.ShowDialog()
    If Msg.dialogReply = Windows.Forms.DialogResult.Cancel Then Exit Sub

    Select Case CStr(sender.Tag)
      Case "ASP"
        Dim tempAspType As TaskData.AspDispType = TaskData.AspDispType.XT_PrimeRoute
        AspirateCommands.Instance.Aspirate(tempAspType, Nothing, vol, 0, aspSpeed, aspPause, 0, True, True, 0, port, False)

      Case "DISP"
        Dim tempDispType As TaskData.AspDispType = TaskData.AspDispType.XT_DispenseRoute
        DispenseCommands.Instance.Dispense(tempDispType, Nothing, vol, dispSpeed, dispPause, 1, True, True, False, 0, False, True)

      Case "PURGE"
        ' Purge passes both the aspirate and the dispense settings in one call.
        XT_Dispenser.Instance.AspirateDispense(TaskData.AspDispType.XT_PrimeRoute, Nothing, Nothing, vol, aspSpeed, aspPause, dispSpeed, dispPause, False)
    End Select
  End Sub

  ''' <summary>
  ''' Handles the list buttons. Other controls stay disabled while a dialog is open and are
  ''' re-enabled at the end.
  ''' </summary>
  Private Sub ButClick(ByVal sender As but_ListButton, ByVal e As EventArgs)
    'Disable the rest of the controls
    EnableManualControl(False, sender)

    ' Tool #0150 becomes both task and active tool before any command runs.
    CommandBase.TaskTool = SysData.UofW.Tools.GetSingle("#0150")
    CommandBase.ActiveTool = CommandBase.TaskTool

    'Volume Guard
    If (CStr(sender.Tag) = "ASP" Or CStr(sender.Tag) = "DISP" Or CStr(sender.Tag) = "PURGE") Then
      FrmDialog.DisplayMessage("Carefully remove the probe dispenser from its holder and place/hold it in a suitable reservoir with sufficient available volume", "Cancel|OK")
      FrmDialog.ShowDialog()
      If Msg.dialogReply = Windows.Forms.DialogResult.Cancel Then Exit Sub
    End If

    Select Case CStr(sender.Tag)
      Case "INIT"
        'Probe Dispensers Initilisation and get status
        XT_Dispenser.Instance.InitialisePump()
        ' Set after InitialisePump returns, so the final EnableManualControl(True) unlocks the
        ' rest of the panel.
        init = True

      Case "ASPSPEED"
        Dim oldVal As Integer = 0
        Try
          ' ToInt16 drops any fraction, so the dialog shows a whole number as the old value.
          oldVal = New eVal(but_7716_AspSpeed.AuxText).ToInt16()
        Catch ex As Exception
          SysDebug.WriteException("ButClick() Exception A:\n" & ex.Message)
          oldVal = New eVal(but_7716_AspSpeed.AuxText).ToInt16()
        End Try

        Dim lowVal As Single = SysData.UofW.ToolClasses.GetSingle("0150").GetParameter("DefaultAspirateFlowrate").Low
        Dim highVal As Single = SysData.UofW.ToolClasses.GetSingle("0150").GetParameter("DefaultAspirateFlowrate").High
        Dim defVal As Single = SysData.UofW.ToolClasses.GetSingle("0150").GetParameter("DefaultAspirateFlowrate").Value

        ' The range and default come from the same tool parameter used at setup. The keyboard
        ' writes the entry into the button's AuxText.
        KB_Numeric.Display(AppGlobals.ActiveForm, but_7716_AspSpeed, True, "Enter Aspirate Flowrate", oldVal.ToString, String.Format("{0} - {1}", lowVal, highVal), "µL/sec", EnumDataType.IntegerNum, eEntryMode.FromBottom, False, CStr(defVal))
        KB_Numeric.ShowDialog(AppGlobals.ActiveForm)
        ' CInt rounds the entry, so the speed is held as a whole number.
        aspSpeed = CInt(but_7716_AspSpeed.AuxText)

      Case "ASPPAUSE"
        Dim oldVal As Integer = 0
        Try
          oldVal = New eVal(but_7716_AspPause.AuxText).ToInt16()
        Catch ex As Exception
          SysDebug.WriteException("ButClick() Exception B:\n" & ex.Message)
          oldVal = New eVal(but_7716_AspPause.AuxText).ToInt16()
        End Try

        ' Pauses are limited to 0 - 360 seconds.
        KB_Numeric.Display(AppGlobals.ActiveForm, but_7716_AspPause, True, "Enter Aspirate Pause", oldVal.ToString, "0 - 360", "sec")
        KB_Numeric.ShowDialog(AppGlobals.ActiveForm)
        aspPause = CInt(but_7716_AspPause.AuxText)

      Case "DISPSPEED"
        Dim oldVal As Integer = 0
        Try
          oldVal = New eVal(but_7716_DispSpeed.AuxText).ToInt16()
        Catch ex As Exception
          SysDebug.WriteException("ButClick() Exception C:\n" & ex.Message)
          oldVal = New eVal(but_7716_DispSpeed.AuxText).ToInt16()
        End Try

        Dim lowVal As Single = SysData.UofW.ToolClasses.GetSingle("0150").GetParameter("DefaultDispenseFlowrate").Low
        Dim highVal As Single = SysData.UofW.ToolClasses.GetSingle("0150").GetParameter("DefaultDispenseFlowrate").High
        Dim defVal As Single = SysData.UofW.ToolClasses.GetSingle("0150").GetParameter("DefaultDispenseFlowrate").Value

        KB_Numeric.Display(AppGlobals.ActiveForm, but_7716_DispSpeed, True, "Enter Dispense Flowrate", oldVal.ToString, String.Format("{0} - {1}", lowVal, highVal), "µL/sec", EnumDataType.IntegerNum, eEntryMode.FromBottom, False, CStr(defVal))
        KB_Numeric.ShowDialog(AppGlobals.ActiveForm)
        dispSpeed = CInt(but_7716_DispSpeed.AuxText)

      Case "DISPPAUSE"
        Dim oldVal As Integer = 0
        Try
          oldVal = New eVal(but_7716_DispPause.AuxText).ToInt16()
        Catch ex As Exception
          SysDebug.WriteException("ButClick() Exception D:\n" & ex.Message)
          oldVal = New eVal(but_7716_DispPause.AuxText).ToInt16()
        End Try

        KB_Numeric.Display(AppGlobals.ActiveForm, but_7716_DispPause, True, "Enter Dispense Pause", oldVal.ToString, "0 - 360", "sec")
        KB_Numeric.ShowDialog(AppGlobals.ActiveForm)
        dispPause = CInt(but_7716_DispPause.AuxText)

      Case "SETPORT"
        sender.HLState = True 'Hightlite the list button to indicate it has been selected
        Try
          Dim ReturnVal As String = String.Empty
          Dim OldVal As String = sender.Text
          Dim HeaderVal As String = sender.AuxText

          ' Item text must match the AuxText strings that set port.
          Dim N As List(Of String) = Split("Top Port,Side Port", ",").ToList
          Dim L As New DropDownList
          With L
            .ListItems = N
            .Selection = HeaderVal
            .VisibleButtons = 2
            .ButHeight = sn(40)
            .HeaderText = String.Empty
            .ExitButtons = "Exit"
            .FuncButWidthPercent = 40
            .SelectType = DropDownList.SelectionType.SelectAndExit
            .ExitButtonsPos = ButtonDirection.Right
            .ExitButtonsTopGutter = sn(15)
            .LoadForm(myParentForm, CInt(sender.Width * 0.7), sender, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right, "", False)
            ' Cleared before showing so an earlier dialog's reply is not read as a selection.
            Msg.dialogMessage = String.Empty
            .ShowDialog(myParentForm)
            sender.HLState = False
            ' The reply's first part must be Select and its second the chosen item. Exiting or
            ' picking the current port leaves AuxText unchanged.
            If Msg.dialogMessage <> String.Empty And Msg.dialogMessage <> HeaderVal Then
              If SysTools.GetSplit(0, Msg.dialogMessage) = "Select" Then
                ReturnVal = SysTools.GetSplit(1, Msg.dialogMessage)
                but_7716_SetPort.AuxText = ReturnVal
              End If
            End If
          End With
          'Set the port variable aspirate or dispense
          If but_7716_SetPort.AuxText = "Side Port" Then port = 1 Else port = 0
        Catch
        End Try

      Case "SETVOL"
        Dim oldVal As Integer = 0
        Try
          oldVal = New eVal(but_7716_SetVol.AuxText).ToInt16()
        Catch ex As Exception
          SysDebug.WriteException("ButClick() Exception E:\n" & ex.Message)
          oldVal = New eVal(but_7716_SetVol.AuxText).ToInt16()
        End Try

        KB_Numeric.Display(AppGlobals.ActiveForm, but_7716_SetVol, True, "Enter Volume", oldVal.ToString, "1 - 5000", "µL")
        KB_Numeric.ShowDialog(AppGlobals.ActiveForm)
        vol = CSng(but_7716_SetVol.AuxText)

    End Select
    EnableManualControl(True)
  End Sub

End Module
