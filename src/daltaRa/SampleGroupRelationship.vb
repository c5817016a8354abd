''' <summary>
''' One row of the relationship list: a numbered container with an input group button, an output
''' group button and an arrow between them. A group index of -1 marks a side as unset.
''' </summary>
Class SampleGroupRelationship


    ' varible strings to store text
    Public Const NEW_BUTTON_TEXT As String = "Select"
    Public Const NEW_BUTTON_AUX_TEXT_IN As String = "Input Tubes"
    Public Const NEW_BUTTON_AUX_TEXT_OUT As String = "Output Tubes"
    ''' <summary>
    ''' Followed by the group index, e.g. index 2 shows "Group 2".
    ''' </summary>
    Public Const NEW_BUTTON_AUX_TEXT_GROUP_SELECTED_LABEL As String = "Group "

    ' local variables used for control 
    Private esg As Editor_SampleGroups = Nothing

    ' the observable list item
    Public container As but_ListButton = Nothing

    ' the define button (one for input and one for output)
    Public inputGroupButton As but_ListButton = Nothing
    Public outputGroupButton As but_ListButton = Nothing

    ' the relationship arrow symbol to show the input and output relationship
    Public arrowImageButton As but_ListButton = Nothing

    ' this is the back color and the name of the structure
    Public mainBackColor As Color = Color.Gray         ' this will be an specific color

    ' sample group relationship properites
    Public list_index As Integer = -1

    ' members that are equal to the workflow groups deifinitions
    Private wfGroupIndexIn As Integer = -1
    ''' <summary>
    ''' -1 means no group chosen for that side. The completion checks look only at these two
    ''' indexes, never at the names.
    ''' </summary>
    Private wfGroupIndexOut As Integer = -1
    Private wfGroupNameIn As String = ""
    Private wfGroupNameOut As String = ""

    ' make the container height variable so it can be scaled
    ' depending on the screen size
    Public containerHeight = SysTools.sn(55)

    ' get the kit data members
    Public Function Get_wfGroupIndexIn() As Integer
        Return wfGroupIndexIn
    End Function

    Public Function Get_wfGroupIndexOut() As Integer
        Return wfGroupIndexOut
    End Function

    Public Function Get_wfGroupNameIn() As String
        Return wfGroupNameIn
    End Function

    Public Function Get_wfGroupNameOut() As String
        Return wfGroupNameOut
    End Function


    ''' <summary>
    ''' Requires Setup to have run; before that the button is Nothing. The color lives only on the
    ''' button, not in this class.
    ''' </summary>
    Public Function Get_Input_FlagColor() As Color
        Dim inputColor As Color = inputGroupButton.FlagColor
        Return inputColor
    End Function

    Public Function Get_Output_FlagColor() As Color
        Dim ouputColor As Color = outputGroupButton.FlagColor
        Return ouputColor
    End Function

    ''' <summary>
    ''' setup the relationship button in the list
    ''' </summary>
    ''' <param name="index"></param>
    Public Sub Setup(index As Integer, _esg As Editor_SampleGroups)

        ' set the local veriable
        esg = _esg

        ' Existing controls and their handlers are released only by CleanUp. Run it first if this
        ' row is set up again, or the old controls stay on the scroller.
        container = Nothing
        inputGroupButton = Nothing
        outputGroupButton = Nothing
        arrowImageButton = Nothing

        ' setup the buttons
        SetupButtons(index)

        ' note that currently the button listBUtton events for gestures and clicks are setup and handled in the 
        ' editor_samplegroups.view file containing the partial class.

    End Sub


    ''' <summary>
    ''' setups the buttons for the management and groups buttons
    ''' </summary>
    ''' <param name="_index"></param>
    Private Sub SetupButtons(ByVal _index As Integer)

        list_index = _index

        container = New but_ListButton
        With container
            .Parent = esg.scroller
            .Height = containerHeight
            Skin_1.Set_ListButton_New(container, but_ListButton.eStyle.Task)
            .Style = but_ListButton.eStyle.Button
            .HLStyle = but_ListButton.eHLStyle.List
            ' Uses the height assigned above, so Height must be set first. Rows stack with no gap,
            ' e.g. row 3 sits at 3 * sn(55).
            .Top = (list_index * .Height)
            .Left = 0
            .BorderWidth = 0
            .ColorFillSolid = mainBackColor
            .BorderShow = False
            .Tag = False

            ' set the text to the index in the list.
            .Text = (list_index + 1).ToString

            ' All four controls of this row carry list_index in TagEx, and their Top values derive
            ' from it.
            .TagEx = list_index

            ' set the padding so it does not clip the standard prepared for without a symbol
            .Padding = New Padding(0, SysTools.sn(1), 0, SysTools.sn(1))

            ' make the button wide as the buttoms for add and remove
            .Width = esg.scrollHolder.Width - SysTools.sn(24)

            ' the the text alighn to the left
            .TextMargin = New System.Windows.Forms.Padding(SysTools.sn(5), SysTools.sn(2), SysTools.sn(0), SysTools.sn(2))
            .TextAlign = ContentAlignment.MiddleLeft

            ' set the permissions 
            .AuthTask = Common.EnumPermission.EditWorkFlow

            ' the button event handling for the input and output buttons are handled in esg.view
            ' since it is a partial class, we need to attach the native events handlers here.
            AddHandler .GestureMove, AddressOf esg.ScrollGesture
            AddHandler .GestureStop, AddressOf esg.ScrollReleased
            AddHandler .ButCLick, AddressOf esg.Container_Click
        End With

        ' create the selection button for the input
        inputGroupButton = New but_ListButton()
        With inputGroupButton
            .Parent = esg.scroller
            Skin_1.Set_WFButton_New(inputGroupButton, Common.EnumGroupType.Input, False)
            .BackColor = mainBackColor
            .ColorFillSolid = Color.White
            .Top = container.Top + SysTools.sn(5)
            .Left = SysTools.sn(100)
            .Text = NEW_BUTTON_TEXT        ' text tag that is displayed on the button
            .TagEx = list_index
            .AuxText = NEW_BUTTON_AUX_TEXT_IN
            .Visible = True
            .HLColorClickSolid = Color.White
            .HLStyle = but_ListButton.eHLStyle.Normal
            .TextAlign = ContentAlignment.BottomCenter
            .Font = eFont.Font("Arial Narrow", SysTools.sn(10), FontStyle.Bold)
            .FontRange = "4-" & SysTools.sn(10).ToString
            .AuxSpacePercent = 50
            .AuxTextMargin = New Padding(SysTools.sn(1), SysTools.sn(1), SysTools.sn(1), 0)
            .AuxTextAlign = ContentAlignment.TopCenter
            .AuxFont = eFont.Font("Arial Narrow", SysTools.sn(8), FontStyle.Regular)
            .AuxFontRange = "4-" & SysTools.sn(8).ToString
            .AuthTask = Common.EnumPermission.EditWorkFlow
            AddHandler .GestureMove, AddressOf esg.ScrollGesture
            AddHandler .GestureStop, AddressOf esg.ScrollReleased
            AddHandler .ButMouseUp, AddressOf esg.InputGroupButton_Click
            ' This button lies over the full-width container created before it, so it is brought
            ' to the front to receive touches. The arrow button does the same.
            .BringToFront()
        End With

        ' create the selection button for the output
        outputGroupButton = New but_ListButton
        With outputGroupButton
            .Parent = esg.scroller
            Skin_1.Set_WFButton_New(outputGroupButton, Common.EnumGroupType.Output, False)
            .BackColor = mainBackColor
            .ColorFillSolid = Color.White
            .Top = container.Top + SysTools.sn(5)
            .Left = SysTools.sn(300)
            .Text = NEW_BUTTON_TEXT        ' text tag that is displayed on the button
            .TagEx = list_index
            .AuxText = NEW_BUTTON_AUX_TEXT_OUT
            .Visible = True
            .HLColorClickSolid = Color.White
            .HLStyle = but_ListButton.eHLStyle.Normal
            .TextAlign = ContentAlignment.BottomCenter
            .Font = eFont.Font("Arial Narrow", SysTools.sn(10), FontStyle.Bold)
            .FontRange = "4-" & SysTools.sn(10).ToString
            .AuxSpacePercent = 50
            .AuxTextMargin = New Padding(SysTools.sn(1), SysTools.sn(1), SysTools.sn(1), 0)
            .AuxTextAlign = ContentAlignment.TopCenter
            .AuxFont = eFont.Font("Arial Narrow", SysTools.sn(8), FontStyle.Regular)
            .AuxFontRange = "4-" & SysTools.sn(8).ToString
            .AuthTask = Common.EnumPermission.EditWorkFlow
            AddHandler .GestureMove, AddressOf esg.ScrollGesture
            AddHandler .GestureStop, AddressOf esg.ScrollReleased
            AddHandler .ButMouseUp, AddressOf esg.OutputGroupButton_Click
            .BringToFront()
        End With

        ' create the image button for the arrow of the output
        arrowImageButton = New but_ListButton
        With arrowImageButton
            .Parent = esg.scroller
            ' The faded arrow marks an unset row. Only UpdateRelationshipArrow swaps it for the
            ' solid one.
            .BackgroundImage = Images.SetBitmap(My.Resources.RightArrowFaded, 1, 1)
            .BackgroundImageLayout = ImageLayout.Center
            .BackColor = mainBackColor
            .BorderWidth = 0
            .TagEx = list_index
            ' Input starts at sn(100), the arrow spans sn(252) to sn(297), and output starts at
            ' sn(300). Moving one of these means checking the other two.
            .SetBounds(SysTools.sn(252), container.Top + SysTools.sn(10), SysTools.sn(45), SysTools.sn(35))
            .Visible = True
            .Enabled = True
            .AuthTask = Common.EnumPermission.EditWorkFlow
            AddHandler .GestureMove, AddressOf esg.ScrollGesture
            AddHandler .GestureStop, AddressOf esg.ScrollReleased
            AddHandler .ButCLick, AddressOf esg.Container_Click
            .BringToFront()
        End With


    End Sub

    ''' <summary>
    ''' set the data for the input of the relationship
    ''' </summary>
    ''' <param name="groupName"></param>
    ''' <param name="groupIndex"></param>
    ''' <param name="groupColor"></param>
    Public Sub Set_Input_Data(groupName As String, groupIndex As Integer, groupColor As Color)

        ' set the member values MUST be first since these values are used in 
        ' arrow update function
        wfGroupIndexIn = groupIndex
        wfGroupNameIn = groupName

        ' set the button data
        inputGroupButton.Text = groupName
        inputGroupButton.AuxText = NEW_BUTTON_AUX_TEXT_GROUP_SELECTED_LABEL & wfGroupIndexIn.ToString
        inputGroupButton.FlagColor = groupColor
        ' ShowFlagColor stays True from here on; the reset methods only set the color to
        ' Transparent.
        inputGroupButton.ShowFlagColor = True

        ' determine if an arrow update for the completion of the relatioship
        UpdateRelationshipArrow()

    End Sub

    ''' <summary>
    ''' set the data for the output of the relationship
    ''' </summary>
    ''' <param name="groupName"></param>
    ''' <param name="groupIndex"></param>
    ''' <param name="groupColor"></param>
    Public Sub Set_Output_Data(groupName As String, groupIndex As Integer, groupColor As Color)

        ' set the member values MUST be first since these values are used in 
        ' arrow update function
        wfGroupIndexOut = groupIndex
        wfGroupNameOut = groupName

        ' set the button data
        outputGroupButton.Text = groupName
        outputGroupButton.AuxText = NEW_BUTTON_AUX_TEXT_GROUP_SELECTED_LABEL & wfGroupIndexOut.ToString
        outputGroupButton.FlagColor = groupColor
        outputGroupButton.ShowFlagColor = True

        ' determine if an arrow update for the completion of the relatioship
        UpdateRelationshipArrow()

    End Sub

    ''' <summary>
    ''' reset input button
    ''' </summary>
    Public Sub Reset_InputButton()
        ' The name becomes "Select", matching what SetRelationshipData shows for an unset side.
        ' The flag stays shown with a Transparent color, and the arrow and accept-changes button
        ' are left as they are.
        inputGroupButton.Text = NEW_BUTTON_TEXT
        inputGroupButton.AuxText = NEW_BUTTON_AUX_TEXT_IN
        inputGroupButton.FlagColor = Color.Transparent
        wfGroupIndexIn = -1
        wfGroupNameIn = NEW_BUTTON_TEXT

    End Sub

    ''' <summary>
    ''' reset output button
    ''' </summary>
    Public Sub Reset_OutputButton()
        outputGroupButton.Text = NEW_BUTTON_TEXT
        outputGroupButton.AuxText = NEW_BUTTON_AUX_TEXT_OUT
        outputGroupButton.FlagColor = Color.Transparent
        wfGroupIndexOut = -1
        wfGroupNameOut = NEW_BUTTON_TEXT
    End Sub

    ''' <summary>
    ''' update the input button group name
    ''' </summary>
    ''' <param name="newName"></param>
    Public Sub Update_InputButton_GroupName(newName As String)
        ' The button text and wfGroupNameIn both change, so GetRelationshipData returns the new name.
        inputGroupButton.Text = newName
        wfGroupNameIn = newName
    End Sub

    ''' <summary>
    ''' update the output butto group name
    ''' </summary>
    ''' <param name="newName"></param>
    Public Sub Update_OutputButton_GroupName(newName As String)
        outputGroupButton.Text = newName
        wfGroupNameOut = newName
    End Sub

    ''' <summary>
    ''' update the arrow used to indicate the relationship
    ''' </summary>
    Private Sub UpdateRelationshipArrow()
        ' The partial check is true whenever the complete one is, so the arrow turns solid and
        ' accept-changes is enabled as soon as either side is set. Nothing here turns the arrow
        ' back to faded or disables the button.
        If (HaveCompletedRelationship() Or HavePartiallyCompletedRelationship()) Then
            arrowImageButton.BackgroundImage = Images.SetBitmap(My.Resources.RightArrow, 1, 1)
            esg.GetAcceptChangesMenuButton().Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' determine if this group is defined for input and output
    ''' </summary>
    ''' <returns></returns>
    Public Function HaveCompletedRelationship() As Boolean
        ' Both sides must be set. A row with only an output group counts as partial.
        If (wfGroupIndexIn <> -1) And (wfGroupIndexOut <> -1) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' determine if the relationshipo is partailly defined
    ''' </summary>
    ''' <returns></returns>
    Public Function HavePartiallyCompletedRelationship() As Boolean
        If (wfGroupIndexIn <> -1) Or (wfGroupIndexOut <> -1) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' populate a relationship data object from the member values
    ''' </summary>
    ''' <returns></returns>
    Public Function GetRelationshipData() As Editor_SampleGroups.RelationshipData

        Dim rd As New Editor_SampleGroups.RelationshipData()
        ' Colors come from the buttons, so a reset side is returned as index -1, name "Select" and
        ' color Transparent.
        rd.Populate(wfGroupNameIn, wfGroupIndexIn, inputGroupButton.FlagColor, wfGroupNameOut, wfGroupIndexOut, outputGroupButton.FlagColor)
        Return rd

    End Function

    ''' <summary>
    ''' set the member values based on the relationship data
    ''' </summary>
    ''' <param name="relData"></param>
    Public Sub SetRelationshipData(ByRef relData As Editor_SampleGroups.RelationshipData)
        wfGroupIndexIn = relData.m_groupIndex_in
        wfGroupNameIn = relData.m_groupName_in
        ' An unset side shows "Select" whatever name is stored, e.g. the empty name left by
        ' SavedRelationships.RemoveGroupsWithGroupIndex.
        If (wfGroupIndexIn = -1) Then
            ' set defaults
            wfGroupNameIn = NEW_BUTTON_TEXT
            inputGroupButton.AuxText = NEW_BUTTON_AUX_TEXT_IN
        Else
            inputGroupButton.AuxText = NEW_BUTTON_AUX_TEXT_GROUP_SELECTED_LABEL & wfGroupIndexIn.ToString
        End If

        inputGroupButton.Text = wfGroupNameIn
        inputGroupButton.FlagColor = relData.m_groupColor_in
        inputGroupButton.ShowFlagColor = True
        inputGroupButton.Update()


        wfGroupIndexOut = relData.m_groupIndex_out
        wfGroupNameOut = relData.m_groupName_out
        If (wfGroupIndexOut = -1) Then
            ' set defaults
            wfGroupNameOut = NEW_BUTTON_TEXT
            outputGroupButton.AuxText = NEW_BUTTON_AUX_TEXT_OUT

        Else
            outputGroupButton.AuxText = NEW_BUTTON_AUX_TEXT_GROUP_SELECTED_LABEL & wfGroupIndexOut.ToString
        End If
        outputGroupButton.Text = wfGroupNameOut
        outputGroupButton.FlagColor = relData.m_groupColor_out
        outputGroupButton.ShowFlagColor = True
        outputGroupButton.Update()

        ' A restored row with either side set shows the solid arrow.
        UpdateRelationshipArrow()

    End Sub

    ''' <summary>
    ''' determine if the relationship has been selected
    ''' </summary>
    ''' <returns></returns>
    Public Function IsSelected() As Boolean
        ' Selection is not stored anywhere. A row counts as selected only while its container fill
        ' equals the skin's list highlight color, so changing either color changes this result.
        Return IIf(container.ColorFillSolid = Skin_1.Skin.List.HLColor, True, False)
    End Function

    Public Sub CleanUp()

        ' Handlers must be removed before the controls are disposed. esg is cleared last because
        ' each RemoveHandler builds its delegate from esg. Each control is checked on its own, so
        ' a partly built row can still be cleaned up.
        If Not IsNothing(container) Then

            RemoveHandler container.GestureMove, AddressOf esg.ScrollGesture
            RemoveHandler container.GestureStop, AddressOf esg.ScrollReleased
            RemoveHandler container.ButCLick, AddressOf esg.Container_Click
        End If
        ' remove the events handlers
        If Not IsNothing(outputGroupButton) Then
            RemoveHandler outputGroupButton.GestureMove, AddressOf esg.ScrollGesture
            RemoveHandler outputGroupButton.GestureStop, AddressOf esg.ScrollReleased
            RemoveHandler outputGroupButton.ButMouseUp, AddressOf esg.OutputGroupButton_Click
        End If

        If Not IsNothing(inputGroupButton) Then
            RemoveHandler inputGroupButton.GestureMove, AddressOf esg.ScrollGesture
            RemoveHandler inputGroupButton.GestureStop, AddressOf esg.ScrollReleased
            RemoveHandler inputGroupButton.ButMouseUp, AddressOf esg.InputGroupButton_Click
        End If

        If Not IsNothing(arrowImageButton) Then
            RemoveHandler arrowImageButton.GestureMove, AddressOf esg.ScrollGesture
            RemoveHandler arrowImageButton.GestureStop, AddressOf esg.ScrollReleased
            RemoveHandler arrowImageButton.ButCLick, AddressOf esg.Container_Click
        End If
        ' dispose of the buttons
        Helpers.SafeDispose(container)
        Helpers.SafeDispose(outputGroupButton)
        Helpers.SafeDispose(inputGroupButton)
        Helpers.SafeDispose(arrowImageButton)

        ' set this to nothing
        esg = Nothing

    End Sub


End Class
