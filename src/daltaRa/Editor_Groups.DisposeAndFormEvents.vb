Imports daltaRa.Common
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.ApplicationLayer
Imports daltaRa.BusinessLayer
Imports daltaRa.PresentationLayer
Imports daltaRa.Tasks.Common
Imports daltaRa.Accessories
Imports daltaRa.Common.Controls
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Validator
Imports System.ComponentModel

Partial Public Class Editor_Groups
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New, iDS

#Region "enumerations"

    Private Enum enumSetGroupType
        SelectAll
        TubeGroup
        ExtendedGroup
        Reset
    End Enum

    Private Enum enumScanButs
        Selected
        Registered
        Installed
        Scan
        Tubegroups
    End Enum

    Private Enum enumFunc
        DeleteGroup
        Edit
        Undo
        SwitchGroups
        Rename
        Description
        NewGroup
        RackPos
        TubeNo
    End Enum

    Private Enum enumPosDisplay
        RackPos
        GroupPos
    End Enum

    Private Enum enumCheckType
        First
        Add
        Remove
        Edit
        FirstPort
    End Enum

    Public Enum enumDisplayType
        ExistingWFGroups
        NoExistingWFGroups
    End Enum

    Private Enum enumEditMode
        None
        EditNew
        EditGroup
        DisplayOnly
        ExitPage
    End Enum

    Private Enum GroupType
        None
        Rack
        Accessory
        All
    End Enum
    ''' <summary>
    ''' The explicit value makes these Sel = 0, EditRack = 3, Scan = 4 and Prev = 5, so 1 and 2
    ''' belong to no member.
    ''' </summary>
    Public Enum EnumMenuBut
        Sel
        EditRack = 3
        Scan
        Prev
    End Enum

#End Region 'enumerations

#Region "pnls"

#End Region 'pnls


#Region "labels"

#End Region ' labels

#Region "PageBase"

    Private MenuNewHolder As RC_Simple_Button
    Private wash As pnl_SimplePanel
    Private deckindex As TableLayoutPanel

#End Region 'PageBase

    Private originalDataSource As Data_Display

    Private m_installedRacks As String

    Public pnlCommsType As but_Button


    Private AccIndex As TableLayoutPanel

    ''' <summary>
    ''' Releases everything the page built. The timers are stopped first so a Tick, which calls
    ''' HideMsg, cannot run against controls that are being disposed. Each array element is set to
    ''' Nothing after disposal, so running this twice does nothing further.
    ''' </summary>
    Private Sub DisposeResources()
        If timer_scan_ge IsNot Nothing Then
            timer_scan_ge.Stop()
            timer_scan_ge.Dispose()
            timer_scan_ge = Nothing
        End If

        If GenTimer IsNot Nothing Then
            GenTimer.Stop()
            GenTimer.Dispose()
            GenTimer = Nothing
        End If

        If ButFunc IsNot Nothing Then
            ' Handlers are detached before Dispose so the disposed buttons keep no reference back
            ' to this form.
            For i = 0 To ButFunc.Length - 1
                If ButFunc(i) IsNot Nothing Then
                    RemoveHandlers(ButFunc(i))
                    ButFunc(i).Dispose()
                    ButFunc(i) = Nothing
                End If
            Next
        End If

        If but_Menu IsNot Nothing Then
            For i = 0 To but_Menu.Length - 1
                If but_Menu(i) IsNot Nothing Then
                    RemoveHandlers(but_Menu(i))
                    but_Menu(i).Dispose()
                    but_Menu(i) = Nothing
                End If
            Next
        End If

        If RackGroupBut IsNot Nothing Then
            For i = 0 To RackGroupBut.Length - 1
                If RackGroupBut(i) IsNot Nothing Then
                    RemoveHandlers(RackGroupBut(i))
                    RackGroupBut(i).Dispose()
                    RackGroupBut(i) = Nothing
                End If
            Next
        End If

        If InstalledRack IsNot Nothing Then
            For i = 0 To InstalledRack.Length - 1
                If InstalledRack(i) IsNot Nothing Then
                    RemoveHandlers(InstalledRack(i))
                    InstalledRack(i).Dispose()
                    InstalledRack(i) = Nothing
                End If
            Next
        End If

        If AccMarker IsNot Nothing Then
            For i = 0 To AccMarker.Length - 1
                If AccMarker(i) IsNot Nothing Then
                    AccMarker(i).Dispose()
                    AccMarker(i) = Nothing
                End If
            Next
        End If
        If Pos IsNot Nothing Then
            For i = 0 To Pos.Length - 1
                If Pos(i) IsNot Nothing Then
                    Pos(i).Dispose()
                    Pos(i) = Nothing
                End If
            Next
        End If
        If RackPosTag IsNot Nothing Then
            For i = 0 To RackPosTag.Length - 1
                If RackPosTag(i) IsNot Nothing Then
                    RackPosTag(i).Dispose()
                    RackPosTag(i) = Nothing
                End If
            Next
        End If
        If ScanPosTag IsNot Nothing Then
            For i = 0 To ScanPosTag.Length - 1
                If ScanPosTag(i) IsNot Nothing Then
                    ScanPosTag(i).Dispose()
                    ScanPosTag(i) = Nothing
                End If
            Next
        End If
        If GraphicTopViewObj IsNot Nothing Then
            For r = 0 To GraphicTopViewObj.Count - 1
                If GraphicTopViewObj.Item(r) IsNot Nothing Then
                    For c = 0 To GraphicTopViewObj.Item(r).Count - 1
                        If GraphicTopViewObj.Item(r).Item(c) IsNot Nothing Then
                            RemoveHandlers(GraphicTopViewObj.Item(r).Item(c))
                            GraphicTopViewObj.Item(r).Item(c).Dispose()
                            GraphicTopViewObj.Item(r).Item(c) = Nothing
                        End If
                    Next
                    ' Each inner list is emptied and dropped once its buttons are disposed, and
                    ' then the outer list is too.
                    GraphicTopViewObj.Item(r).Clear()
                    GraphicTopViewObj.Item(r) = Nothing
                End If
            Next
            GraphicTopViewObj.Clear()
            GraphicTopViewObj = Nothing
        End If

        DisposeControlWithHandlers(Me.but_back_new)
        DisposeControlWithHandlers(Me.but_help_new)
        DisposeControlWithHandlers(Me.but_user_new)
        DisposeControlWithHandlers(Me.but_bat_new)
        DisposeControlWithHandlers(Me.but_settings_new)
        DisposeControlWithHandlers(Me.pnl_Menu)
        DisposeControlWithHandlers(Me.pnlNumbering)
        DisposeControlWithHandlers(Me.pnlNote)
        DisposeControlWithHandlers(Me.lblDesc)
        DisposeControlWithHandlers(Me.RackDescActive)
        DisposeControlWithHandlers(Me.Header_new)
        DisposeControlWithHandlers(Me.Logo_new)
        DisposeControlWithHandlers(Me.pnlPage)
        DisposeControlWithHandlers(Me.MenuNewHolder)
        DisposeControlWithHandlers(Me.GroupDisplayHolder)
        DisposeControlWithHandlers(Me.GroupHolder)
        DisposeControlWithHandlers(Me.SkipGroup)
        DisposeControlWithHandlers(Me.GroupScroller)
        DisposeControlWithHandlers(Me.ScrollLeftArrow)
        DisposeControlWithHandlers(Me.ScrollRightArrow)
        DisposeControlWithHandlers(Me.DeckHolder)
        DisposeControlWithHandlers(Me.Deckframe)
        DisposeControlWithHandlers(Me.AccDeck)
        DisposeControlWithHandlers(Me.Deck)
        DisposeControlWithHandlers(Me.wash)
        DisposeControlWithHandlers(Me.deckindex)
        DisposeControlWithHandlers(Me.pnlDescription)
        DisposeControlWithHandlers(Me.pnlCommsType)
        DisposeControlWithHandlers(Me.EditMenuHolder)
        DisposeControlWithHandlers(Me.AccDisplayHolder)
        DisposeControlWithHandlers(Me.AccHolder)
        DisposeControlWithHandlers(Me.AccScroller)
        DisposeControlWithHandlers(Me.AccIndex)
        DisposeControlWithHandlers(Me.ScrollAccUpArrow)
        DisposeControlWithHandlers(Me.ScrollAccDwnArrow)

        ' These arrays hold no controls, so their entries are only set to Nothing, not disposed.
        If But_func IsNot Nothing Then
            For index = 0 To Me.But_func.Length - 1
                Me.But_func(index) = Nothing
            Next
            Me.But_func = Nothing
        End If

        If Me.MultiRackGroup IsNot Nothing Then
            For index = 0 To Me.MultiRackGroup.Length - 1
                Me.MultiRackGroup(index) = Nothing
            Next
            Me.MultiRackGroup = Nothing
        End If

        If MenuArray IsNot Nothing Then
            Array.Clear(MenuArray, 0, MenuArray.Length)
            MenuArray = Nothing
        End If

        If RackSelected IsNot Nothing Then
            Array.Clear(RackSelected, 0, RackSelected.Length)
            RackSelected = Nothing
        End If

        If Groups IsNot Nothing Then
            Array.Clear(Groups, 0, Groups.Length)
            Groups = Nothing
        End If

        MyOwner = Nothing
        MyPageBase = Nothing

        TaskData = Nothing
        originalDataSource = Nothing
        group_data = Nothing
        DeckGroupCopy = Nothing

        m_installedRacks = Nothing
        accessoriesToConfirmOnWFLoadMisMatch = Nothing

    End Sub

    ''' <summary>
    ''' ByRef lets the caller's field become Nothing. VB copies the value back even when the field
    ''' is declared with a type derived from Control.
    ''' </summary>
    Private Sub DisposeControlWithHandlers(ByRef control As Control)
        If control IsNot Nothing Then
            RemoveHandlers(control)
            control.Dispose()
            control = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Detaches every handler this page may have attached for the control's type. Removing a
    ''' delegate that was never added does nothing, so all candidates can be removed safely. Only
    ''' the first matching TypeOf branch runs, so a control that matches several branches loses only
    ''' that branch's handlers.
    ''' </summary>
    Private Sub RemoveHandlers(ByVal control As Control)
        If control Is Nothing Then Return

        Try

            If TypeOf (control) Is but_SimpleButton Then
                With DirectCast(control, but_SimpleButton)
                    RemoveHandler .ButMouseUp, AddressOf Me.ButFunc_Click
                End With

            ElseIf TypeOf (control) Is but_ListButton Then
                With DirectCast(control, but_ListButton)
                    RemoveHandler .ButCLick, AddressOf Me.butSelectGroup_Click
                End With

            ElseIf TypeOf (control) Is but_IndentedRound Then
                With DirectCast(control, but_IndentedRound)
                    RemoveHandler .ButCLick, AddressOf Me.ScrollLeftArrow_Click
                    RemoveHandler .ButCLick, AddressOf Me.ScrollRightArrow_Click
                    RemoveHandler .ButCLick, AddressOf Me.ScrollAccUpArrow_Click
                    RemoveHandler .ButCLick, AddressOf Me.ScrollAccDwnArrow_Click
                End With

            ElseIf TypeOf (control) Is but_TubeButton Then
                With DirectCast(control, but_TubeButton)
                    RemoveHandler .ButCLick, AddressOf Me.TubeSelect_Click
                    RemoveHandler .ButDoubleCLick, AddressOf Me.TubeSelect_DoubleClick
                    RemoveHandler .ButCLick, AddressOf Me.AccTargetSelect_Click
                    RemoveHandler .ButDoubleCLick, AddressOf Me.AccTargetSelect_DoubleClick
                End With

            ElseIf TypeOf (control) Is pnl_SimplePanel Then
                With DirectCast(control, pnl_SimplePanel)
                    RemoveHandler .ButCLick, AddressOf Me.RackSelect_Click
                    RemoveHandler .ButCLick, AddressOf Me.Description_Click
                    RemoveHandler .GestureMove, AddressOf Me.ScrollGroups
                    RemoveHandler .GestureMove, AddressOf Me.ScrollAcc
                    RemoveHandler .GestureStop, AddressOf Me.ScrollGroupsReleased
                    RemoveHandler .GestureStop, AddressOf Me.ScrollAccReleased
                End With
            End If

        Catch ex As System.Exception

            Debug.DebugHelper.WriteDebugError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Runs DisposeResources and then clears the main references again, so they are Nothing even if
    ''' DisposeResources stopped partway through.
    ''' </summary>
    Public Sub Editor_Groups_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        DisposeResources()
        Try
            MyOwner = Nothing
            MenuArray = Nothing
            InstalledRack = Nothing
            RackGroupBut = Nothing
            RackSelected = Nothing
            ButFunc = Nothing
            But_func = Nothing
            but_Menu = Nothing
            pnl_Menu = Nothing
            MultiRackGroup = Nothing
            originalDataSource = Nothing
            group_data = Nothing
            TaskData = Nothing
            ' GetTotalMemory(False) reads the current figure without collecting. A full collection
            ' and finalizer wait are forced only when more than 100,000,000 bytes are reported.
            If GC.GetTotalMemory(False) > 100000000L Then
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
        Catch ex As System.Exception
            Debug.DebugHelper.WriteDebugError(ex)
        Finally
            Try
                Me.Finalize()
            Catch finalizeEx As System.Exception
            End Try
        End Try
    End Sub

    Private Sub Editor_Groups_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        ' The page is repositioned every time it becomes visible, not only on first load.
        If Me.Visible Then SysTools.SetPos(Me)
        ' Hidden while a dialog (Back, Select): a dialog result ends the dialog as on Windows, so
        ' that Mono enables again the pages it disabled (Hide alone left them disabled).
        If Not Me.Visible AndAlso Me.Modal Then Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub Timer_Groups_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer_Groups.Tick
    End Sub

    ''' <summary>
    ''' The timer is one-shot: it is disabled after hiding the message, so each start hides it once.
    ''' </summary>
    Private Sub GenTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles GenTimer.Tick
        HideMsg()
        GenTimer.Enabled = False
    End Sub

    Private Sub Editor_Groups_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
    End Sub

    Private Sub Editor_Groups_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            ' An empty string means no mismatch to report. If the field is Nothing, .Length
            ' throws, the empty Catch swallows it and the Finally still sets it to "", so no
            ' dialog is shown.
            If accessoriesToConfirmOnWFLoadMisMatch.Length = 0 Then Return
            Dim newLine As Object = Environment.NewLine
            Dim message As String = EditWorkFlow.GetConfigurationMisMatchMessage(accessoriesToConfirmOnWFLoadMisMatch)
            ' The message must have at least three comma-separated fields, none containing a comma
            ' of its own. Field 0 becomes the heading, followed by two line breaks.
            Dim header As String = CStr(message.Split(","c)(0) & newLine & newLine)
            ' FrmDialog is the shared default instance, so its start position and location are
            ' saved here and restored after each display.
            Dim startPosition As FormStartPosition = My.Forms.FrmDialog.StartPosition
            Dim dialogLocation As Point = My.Forms.FrmDialog.Location
            Do
                ' Both shared reply fields are cleared before each display. The wait loop below
                ' ends as soon as either is set, so a stale value would let it pass at once.
                Msg.dialogMessage = String.Empty
                Msg.dialogReply = DialogResult.None
                ' Field 1 goes where the later calls pass their pipe-separated button captions,
                ' and field 2 follows the owner argument.
                My.Forms.FrmDialog.DisplayMessage(header, message.Split(","c)(1), Me, message.Split(","c)(2), -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                My.Forms.FrmDialog.StartPosition = FormStartPosition.Manual
                ' The dialog is placed at 34.5% of the page width and 11.2% of the page height. On
                ' a 1024 x 768 page that is (353, 86).
                My.Forms.FrmDialog.Location = New Point(CInt(SystemSettings.frmPageWidth * 0.345F), CInt(SystemSettings.frmPageHeight * 0.112F))
                My.Forms.FrmDialog.ShowDialog(Me)
                My.Forms.FrmDialog.StartPosition = startPosition
                My.Forms.FrmDialog.Location = dialogLocation
                ' Execution continues only once the dialog has set either a message or a reply.
                Do While Msg.dialogMessage = String.Empty And Msg.dialogReply = DialogResult.None
                Loop
                ' The reply text is compared in upper case. Any other choice leaves the outer loop
                ' through the Else branch.
                If Msg.dialogMessage = "Configure Accessories".ToUpper() Then
                    Msg.dialogMessage = String.Empty
                    Msg.dialogReply = DialogResult.None
                    ' Only users with the ConfigureAccessories permission get the confirmation
                    ' step. Others see the not-authorised message, and the outer loop then shows
                    ' the mismatch dialog again.
                    If Authority.IsAuthorised(EnumPermission.ConfigureAccessories) Then
                        My.Forms.FrmDialog.DisplayMessage("If you want to configure the accessories positions the current workflow will automatically close and needs to be manually re-opened. " & Environment.NewLine & "Do you want to continue to Configure the Accessories?", "Yes|Cancel", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                        My.Forms.FrmDialog.ShowDialog()
                        Do While Msg.dialogMessage = String.Empty And Msg.dialogReply = DialogResult.None
                        Loop
                        If Msg.dialogReply = DialogResult.Yes Then
                            ' The loop exits with the mixed-case text, not the upper-case form
                            ' tested above.
                            Msg.dialogMessage = "Configure Accessories"
                            Exit Do
                        End If
                        ' Cancel clears the reply, and the outer loop shows the mismatch dialog
                        ' again.
                        If Msg.dialogReply = DialogResult.Cancel Then Msg.dialogReply = DialogResult.None
                    Else
                        My.Forms.FrmDialog.DisplayMessage(Authority.GetNotAuthorisedMessage("configure accessories"), "OK", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                        My.Forms.FrmDialog.ShowDialog()
                        Do While Msg.dialogMessage = String.Empty And Msg.dialogReply = DialogResult.None
                        Loop
                    End If
                Else
                    Exit Do
                End If
            Loop
            ' Both ways out of the loop mark the workflow as needing a save and return to the
            ' previous page as if Back were pressed.
            Editor_Workflow.needToSave = True
            Back_Click(but_back_new, Nothing)
        Catch ex As System.Exception
        Finally
            ' This runs even after an exception, so a later Shown event returns early at the
            ' length check.
            accessoriesToConfirmOnWFLoadMisMatch = ""
        End Try
    End Sub

End Class
