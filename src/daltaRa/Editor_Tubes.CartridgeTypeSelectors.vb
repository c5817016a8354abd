Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Common.Interfaces_VB

Partial Public Class Editor_Tubes
    Inherits System.Windows.Forms.Form
    Implements iDS, iFormDisplay_New

#Region "Enum: EditWorkflowState"
    Public Enum SetState
        None
        StartObj
        EndObj
        SelectAll
        SetObj
    End Enum
#End Region

    Private Enum EnumMenu
        AcceptChanges
    End Enum
    Private Enum Func
        SetStart
        Setend
        SelectAll
        SelectPort
        ShowRackPos
        ShowTubeNo
        ZoomPlus
        ZoomReset
        ZoomMinus
        ShowBCYes
        ShowBCNo
        ShowCapYes
        ShowCapNo
        MatchYes
        MatchNo
        ShowLayersYes
        ShowLayersNo
        ShowEnableVolumeValidationYes
        ShowEnableVolumeValidationNo
    End Enum
    Public Enum UIEditor
        Tube
        Filter
        SPEED
    End Enum

    Private Enum ChangeType
        None
        StartPos
        EndPos
        SelectAll
        SelectPort
        Capped
        Barcode
        Matched
        AllVolume
        Volume
        SetVolume
        InstalledSubTool
        FilterLength
        CartridgeType
        TubeType
        NeedleBaseOffset
        All
        EnableVolumeValidation
    End Enum

#Region "CartridgeTypeSelector"
    ''' <summary>
    ''' Row with a caption and a drop-down button for choosing the cartridge type, plus a warning
    ''' panel that shows when the chosen type may not use the wash station.
    ''' </summary>
    Private Class CartridgeTypeSelector
        Private m_panel As pnl_SimplePanel = Nothing
        Private m_DropDownListButton As but_ListButton = Nothing
        Private m_DropDownList As DropDownList = Nothing
        Private m_cartridgeTypes As CartridgeTypes = Nothing
        Private m_grandParentPanel As Editor_Tubes = Nothing
        Private m_CartridgeTypeLengthWarning As pnl_SimpleText
        Private m_EdDeckGroup As wfDeckGroup = Nothing

        ''' <summary>
        ''' The initial text and warning come from DeckObjects(0) of dg. Later clicks read and write
        ''' CurrentDeckObj instead.
        ''' </summary>
        Public Sub New(ByRef parentPanel As pnl_SimplePanel, ByRef grandParentPanel As Editor_Tubes, ByVal dg As wfDeckGroup, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer, ByVal height As Integer)
            m_EdDeckGroup = dg
            m_grandParentPanel = grandParentPanel

            m_panel = New pnl_SimplePanel
            With m_panel
                .Parent = parentPanel
                ' The assignments after this skin call come later, so they win over any value it
                ' sets for the same properties.
                Skin_New.Set_SimplePanel_New(m_panel)
                .ColorFillSolid = Color.Transparent
                .BorderShow = False
                .TextMargin = New Padding(0)
                .TextAlign = ContentAlignment.TopCenter
                .Height = height
                .Top = top
                .Left = left
                .Width = parentPanel.Width
                .Enabled = True
                .Visible = True
                .Tag = "Cartridge Select"
                .Text = "spSPE Cartridge Type"
                .Font = eFont.Font(eFont.eFonts.eArialNarrow, 11)
            End With

            m_DropDownListButton = New but_ListButton
            Dim cartridgeTypes As New CartridgeTypes
            With m_DropDownListButton
                .Parent = m_panel
                .Top = 20
                ' The button fills the panel below the 20 px caption: a 60 px panel gives a 40 px
                ' button.
                .Height = m_panel.Height - .Top
                Skin_New.Set_SimpleListButton_New(m_DropDownListButton, but_ListButton.eStyle.Task)
                .AuxSpacePercent = 0
                .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.FuncButtons.Border, Skin.FuncButtons.Border}, New Single() {0.0F, 1.0F})
                .ColorFillSolid = Skin.FuncButtons.BackColor
                .ForeColor = Skin.FuncButtons.ForeColor
                .BorderShow = True
                .BorderWidth = 1
                .Left = 0
                .Width = m_panel.Width
                .Enabled = True
                .Tag = m_panel.Tag
                .Visible = True
                .Font = eFont.Font(eFont.eFonts.eArialNarrow, 11)
                ' -1 means no type has been chosen yet. The button then shows the prompt and
                ' flashes orange until it is clicked.
                If dg.DeckObjects(0).CartridgeTypeId <> -1 Then
                    .Text = cartridgeTypes.GetDescriptionByID(dg.DeckObjects(0).CartridgeTypeId)
                Else
                    .Text = cartridgeTypes.USER_NEEDS_TO_SELECT_TYPE
                    Button_Flash.FlashText(m_DropDownListButton, 500, Color.White, Color.Orange)
                End If
                AddHandler .ButCLick, AddressOf DropDownListButton_Click
            End With

            m_CartridgeTypeLengthWarning = New pnl_SimpleText
            ' This text is fixed and does not come from the check in IsAllowedToUseWashStation, so
            ' it has to be edited by hand if those limits change. The Single values convert
            ' without decimals, giving "> 79mm" and "Maximum length is 96".
            Dim warning As String = "WARNING: " & vbCrLf & _
                "Cartridge/Needle lengths > " & 79.0F & "mm" & _
                " may interfere with some deck objects." & vbCrLf & _
                "(Maximum length is " & 96.0F & ")" & vbCrLf & _
                "Also the Wash-Station cannot be used."
            With m_CartridgeTypeLengthWarning
                ' The parent is the outer panel, not m_panel, so the warning sits 10 px under the
                ' selector's bottom edge: a top of 40 and a height of 60 give 110.
                .Parent = parentPanel
                Button_Settings.Set_Info(m_CartridgeTypeLengthWarning)
                .Font = eFont.Font(eFont.eFonts.eCalibri, 11, FontStyle.Bold)
                .ColorFillSolid = Color.Transparent
                .ForeColor = Color.Black
                .TextStyle = pnl_SimpleText.eTextStyle.leftRight
                .TextAlign = ContentAlignment.MiddleCenter
                .Top = m_panel.Top + m_panel.Height + 10
                .Left = 0
                .Width = m_panel.Width
                .Height = 124
                .Text = warning
                ' It starts hidden. The call at the end of the constructor decides whether it
                ' shows.
                .Visible = False
                .BringToFront()
            End With

            UpdateVisibilityOfCartridgeTypeWarning(dg.DeckObjects(0).CartridgeTypeId)
        End Sub

        Private Sub DropDownListButton_Click(ByVal sender As but_ListButton, ByVal e As System.EventArgs)
            m_DropDownList = New DropDownList
            m_cartridgeTypes = New CartridgeTypes
            ' The current id is read fresh from the workflow for the selected group, so the list
            ' preselects the value stored now.
            Dim cartridgeTypeId As Integer = EditWorkFlow.DeckGroups(m_grandParentPanel.Selected_Group).CurrentDeckObj.CartridgeTypeId
            Dim CartridgeType As String = m_cartridgeTypes.GetDescriptionByID(cartridgeTypeId)

            ' Stops the orange prompt flash started in the constructor. The highlight set here is
            ' undone at the end of this handler.
            Button_Flash.FlashText(sender, 0)                 'remove flashing
            sender.HLState = True
            sender.BorderShow = False
            sender.BorderWidth = 0

            With m_DropDownList
                .ListItems = m_cartridgeTypes.GetListOfAllCartridgeDescriptions
                .FuncButWidthPercent = 80
                .Selection = CartridgeType
                .VisibleButtons = 4
                .HeaderText = String.Empty
                .ExitButtonsPos = ButtonDirection.Right
                .ButtonBorderColor = sender.HLColorClickSolid
                .SelectType = DropDownList.SelectionType.SelectAndExit

                ' The list is 10 % wider than the button: a 200 px button gives a 220 px list.
                Const WIDTH_PERCENT As Double = 1.1
                .LoadForm(m_grandParentPanel, CInt(sender.Width * WIDTH_PERCENT), sender, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right, CartridgeType, False)
                ' Cleared right before the modal list opens, so only a result written during this
                ' dialog is read below.
                Msg.dialogMessage = String.Empty
                .ShowDialog(m_grandParentPanel)

                ' A new list is built on every click and disposed here once the modal call
                ' returns.
                .Close()
                .Dispose()
            End With

            ' The expected result is "Select|<description>". An empty or any other result leaves
            ' the type unchanged.
            If (Msg.dialogMessage <> String.Empty And GetSplit(0, Msg.dialogMessage, "|") = "Select") Then
                Dim newText As String = GetSplit(1, Msg.dialogMessage, "|")
                ' Picking the type that is already stored does not raise a change.
                If (newText <> CartridgeType) Then
                    sender.Text = newText
                    m_EdDeckGroup.CurrentDeckObj.CartridgeTypeId = m_cartridgeTypes.GetIDFromDescription(newText)

                    ' The editor is told only after the new id is stored on the deck object.
                    m_grandParentPanel.UpdateChanges(ChangeType.CartridgeType, True)
                End If
            End If

            ' Runs even when nothing was selected, so the warning always matches the stored id.
            UpdateVisibilityOfCartridgeTypeWarning(m_EdDeckGroup.CurrentDeckObj.CartridgeTypeId)

            sender.HLState = False
            sender.BorderShow = True
            sender.BorderWidth = 1
        End Sub


        ''' <summary>
        ''' Shows the warning and flashes it black/red every 500 when the type may not use the wash
        ''' station. Otherwise it hides it.
        ''' </summary>
        Public Sub UpdateVisibilityOfCartridgeTypeWarning(ByVal id As Integer)
            Dim cartridgeTypes As New CartridgeTypes
            Dim good As Boolean = cartridgeTypes.IsAllowedToUseWashStation(id)
            If Not good Then
                m_CartridgeTypeLengthWarning.Visible = True
                ' Brought to the front so it draws above sibling controls of the outer panel.
                m_CartridgeTypeLengthWarning.BringToFront()
                Button_Flash.FlashText(m_CartridgeTypeLengthWarning, 500, Color.Black, Color.Red)
            Else
                m_CartridgeTypeLengthWarning.Visible = False
            End If
        End Sub

    End Class
#End Region

#Region "SPEmxCartridgeTypeSelector"
    ''' <summary>
    ''' Line for line the same as CartridgeTypeSelector apart from the caption. A change to one
    ''' needs the same change in the other.
    ''' </summary>
    Private Class SPEmxCartridgeTypeSelector
        Private m_panel As pnl_SimplePanel = Nothing
        Private m_DropDownListButton As but_ListButton = Nothing
        Private m_DropDownList As DropDownList = Nothing
        Private m_cartridgeTypes As CartridgeTypes = Nothing
        Private m_grandParentPanel As Editor_Tubes = Nothing
        Private m_CartridgeTypeLengthWarning As pnl_SimpleText
        Private m_EdDeckGroup As wfDeckGroup = Nothing

        Public Sub New(ByRef parentPanel As pnl_SimplePanel, ByRef grandParentPanel As Editor_Tubes, ByVal dg As wfDeckGroup, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer, ByVal height As Integer)
            m_EdDeckGroup = dg
            m_grandParentPanel = grandParentPanel

            m_panel = New pnl_SimplePanel
            With m_panel
                .Parent = parentPanel
                Skin_New.Set_SimplePanel_New(m_panel)
                .ColorFillSolid = Color.Transparent
                .BorderShow = False
                .TextMargin = New Padding(0)
                .TextAlign = ContentAlignment.TopCenter
                .Height = height
                .Top = top
                .Left = left
                .Width = parentPanel.Width
                .Enabled = True
                .Visible = True
                .Tag = "Cartridge Select"
                .Text = "SPEmx Cartridge Type"
                .Font = eFont.Font(eFont.eFonts.eArialNarrow, 11)
            End With

            m_DropDownListButton = New but_ListButton
            Dim cartridgeTypes As New CartridgeTypes
            With m_DropDownListButton
                .Parent = m_panel
                .Top = 20
                .Height = m_panel.Height - .Top
                Skin_New.Set_SimpleListButton_New(m_DropDownListButton, but_ListButton.eStyle.Task)
                .AuxSpacePercent = 0
                .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.FuncButtons.Border, Skin.FuncButtons.Border}, New Single() {0.0F, 1.0F})
                .ColorFillSolid = Skin.FuncButtons.BackColor
                .ForeColor = Skin.FuncButtons.ForeColor
                .BorderShow = True
                .BorderWidth = 1
                .Left = 0
                .Width = m_panel.Width
                .Enabled = True
                .Tag = m_panel.Tag
                .Visible = True
                .Font = eFont.Font(eFont.eFonts.eArialNarrow, 11)
                ' As in CartridgeTypeSelector, -1 shows the prompt and flashes orange until the
                ' button is clicked.
                If dg.DeckObjects(0).CartridgeTypeId <> -1 Then
                    .Text = cartridgeTypes.GetDescriptionByID(dg.DeckObjects(0).CartridgeTypeId)
                Else
                    .Text = cartridgeTypes.USER_NEEDS_TO_SELECT_TYPE
                    Button_Flash.FlashText(m_DropDownListButton, 500, Color.White, Color.Orange)
                End If
                AddHandler .ButCLick, AddressOf DropDownListButton_Click
            End With

            m_CartridgeTypeLengthWarning = New pnl_SimpleText
            Dim warning As String = "WARNING: " & vbCrLf & _
                "Cartridge/Needle lengths > " & 79.0F & "mm" & _
                " may interfere with some deck objects." & vbCrLf & _
                "(Maximum length is " & 96.0F & ")" & vbCrLf & _
                "Also the Wash-Station cannot be used."
            With m_CartridgeTypeLengthWarning
                .Parent = parentPanel
                Button_Settings.Set_Info(m_CartridgeTypeLengthWarning)
                .Font = eFont.Font(eFont.eFonts.eCalibri, 11, FontStyle.Bold)
                .ColorFillSolid = Color.Transparent
                .ForeColor = Color.Black
                .TextStyle = pnl_SimpleText.eTextStyle.leftRight
                .TextAlign = ContentAlignment.MiddleCenter
                .Top = m_panel.Top + m_panel.Height + 10
                .Left = 0
                .Width = m_panel.Width
                .Height = 124
                .Text = warning
                .Visible = False
                .BringToFront()
            End With

            UpdateVisibilityOfCartridgeTypeWarning(dg.DeckObjects(0).CartridgeTypeId)
        End Sub

        Private Sub DropDownListButton_Click(ByVal sender As but_ListButton, ByVal e As System.EventArgs)
            m_DropDownList = New DropDownList
            m_cartridgeTypes = New CartridgeTypes
            Dim cartridgeTypeId As Integer = EditWorkFlow.DeckGroups(m_grandParentPanel.Selected_Group).CurrentDeckObj.CartridgeTypeId
            Dim CartridgeType As String = m_cartridgeTypes.GetDescriptionByID(cartridgeTypeId)

            Button_Flash.FlashText(sender, 0)                 'remove flashing
            sender.HLState = True
            sender.BorderShow = False
            sender.BorderWidth = 0

            With m_DropDownList
                .ListItems = m_cartridgeTypes.GetListOfAllCartridgeDescriptions
                .FuncButWidthPercent = 80
                .Selection = CartridgeType
                .VisibleButtons = 4
                .HeaderText = String.Empty
                .ExitButtonsPos = ButtonDirection.Right
                .ButtonBorderColor = sender.HLColorClickSolid
                .SelectType = DropDownList.SelectionType.SelectAndExit

                Const WIDTH_PERCENT As Double = 1.1
                .LoadForm(m_grandParentPanel, CInt(sender.Width * WIDTH_PERCENT), sender, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right, CartridgeType, False)
                ' Cleared right before the modal list opens, so a stale result is not taken as a
                ' selection.
                Msg.dialogMessage = String.Empty
                .ShowDialog(m_grandParentPanel)

                .Close()
                .Dispose()
            End With

            ' Only a "Select|<description>" result changes the stored type.
            If (Msg.dialogMessage <> String.Empty And GetSplit(0, Msg.dialogMessage, "|") = "Select") Then
                Dim newText As String = GetSplit(1, Msg.dialogMessage, "|")
                If (newText <> CartridgeType) Then
                    sender.Text = newText
                    m_EdDeckGroup.CurrentDeckObj.CartridgeTypeId = m_cartridgeTypes.GetIDFromDescription(newText)

                    m_grandParentPanel.UpdateChanges(ChangeType.CartridgeType, True)
                End If
            End If

            ' Refreshed even when nothing was selected.
            UpdateVisibilityOfCartridgeTypeWarning(m_EdDeckGroup.CurrentDeckObj.CartridgeTypeId)

            sender.HLState = False
            sender.BorderShow = True
            sender.BorderWidth = 1
        End Sub


        Public Sub UpdateVisibilityOfCartridgeTypeWarning(ByVal id As Integer)
            Dim cartridgeTypes As New CartridgeTypes
            Dim good As Boolean = cartridgeTypes.IsAllowedToUseWashStation(id)
            If Not good Then
                m_CartridgeTypeLengthWarning.Visible = True
                m_CartridgeTypeLengthWarning.BringToFront()
                Button_Flash.FlashText(m_CartridgeTypeLengthWarning, 500, Color.Black, Color.Red)
            Else
                m_CartridgeTypeLengthWarning.Visible = False
            End If
        End Sub

    End Class
#End Region

End Class
