''' <summary>
''' One filter of the rack search panel of the deck layout (DeckFilterPanel): favourites, a name
''' search, a vial volume and the accessory racks, each keeping per rack class a mask of the
''' racks it hides (1 hides the class). Its title is on top and its buttons below: the button
''' that sets the filter (btn_EventGen: the text, value or type to match), and as the panel asks,
''' an on/off button (isToggle) and a Clear button (canClear).
''' </summary>
Public Class DeckFilter
    Inherits pnl_SimplePanel

    Public Enum FilterType
        IsAThing
        TextSearch
        MatchesValue
        DropDown
    End Enum

    Public Enum FilterState
        Cleared
        Inactive
        Active
    End Enum

    Public Enum FilterChange
        Unchanged
        Cleared_to_Active
        Cleared_to_Inactive
        Inactive_to_Active
        Inactive_to_Cleared
        Active_to_Inactive
        Active_to_Cleared
        Masks_Changed
    End Enum

    ''' <summary>
    ''' A control disabled while a filter's drop-down is open.
    ''' </summary>
    Public Class DropDownDisable
        Public ReadOnly Control As Object
        Public Sub New(ByVal control As Object)
            Me.Control = control
        End Sub
    End Class

    Public Class ClearEvent
        Inherits EventArgs
        Public ReadOnly UpdateDisplay As Boolean
        Public Sub New(ByVal updateDisplay As Boolean)
            Me.UpdateDisplay = updateDisplay
        End Sub
    End Class

    Public Class ToggleEvent
        Inherits EventArgs
        Public ReadOnly UpdateDisplay As Boolean
        Public Sub New(ByVal updateDisplay As Boolean)
            Me.UpdateDisplay = updateDisplay
        End Sub
    End Class

    ''' <summary>
    ''' Switches its filter between Active and Inactive.
    ''' </summary>
    Public Class but_FilterToggleButton
        Inherits but_SimpleButton

        Public Sub Toggle(ByVal sender As Object, ByVal e As ToggleEvent)
            Dim filter As DeckFilter = Me.Parent
            If filter.State = FilterState.Active Then
                filter.State = FilterState.Inactive
                filter.StateChange = FilterChange.Active_to_Inactive
            Else
                filter.MakeMasks(filter.m_matchValue)
                filter.StateChange = If(filter.State = FilterState.Cleared, FilterChange.Cleared_to_Active, FilterChange.Inactive_to_Active)
                filter.State = FilterState.Active
            End If
            Me.Text = If(filter.State = FilterState.Active, "On", "Off")
            Me.HLState = (filter.State = FilterState.Active)
            filter.Panel.UpdateFiltering(filter, e.UpdateDisplay)
        End Sub
    End Class

    Public btn_EventGen As New but_SimpleButton
    Public list_ClearButtons As New List(Of but_SimpleButton)
    Public list_ToggleOff As New List(Of but_FilterToggleButton)
    Public State As FilterState = FilterState.Cleared
    Public StateChange As FilterChange = FilterChange.Unchanged
    Public currentMask As New List(Of Integer)
    Public previousMask As New List(Of Integer)
    Public maskLength As Integer
    Public filterData As Object

    Private m_type As FilterType
    Private m_title As String
    Private m_matchValue As String = ""
    Private m_form As Form

    Public Sub New(ByVal title As String, ByVal rackClassCount As Integer, ByVal data As Object, ByVal dataIndex As Integer,
                   ByVal type As FilterType, ByVal canClear As Boolean, ByVal isToggle As Boolean, ByVal startActive As Boolean)
        MyBase.New()
        m_title = title
        m_type = type
        filterData = data
        maskLength = rackClassCount
        For N As Integer = 0 To rackClassCount - 1
            currentMask.Add(0)
            previousMask.Add(0)
        Next
        ' Favourites are the racks marked 1.
        If type = FilterType.IsAThing Then m_matchValue = "1"

        Set_SimplePanel_New(Me)
        Me.ColorFillSolid = Color.Transparent
        Me.BorderShow = False
        Me.Height = 2 * Editor_Settings.butHeight
        Me.Text = title
        Me.ForeColor = Skin.LightestWhite
        Me.Font = eFont.Font("Arial Narrow", sn(12), FontStyle.Bold)
        Me.TextAlign = ContentAlignment.TopLeft

        AddButton(btn_EventGen, If(type = FilterType.IsAThing, title, "Select"))
        AddHandler btn_EventGen.Resize, AddressOf FilterButton_Resize
        If type <> FilterType.IsAThing Then AddHandler btn_EventGen.ButCLick, AddressOf SetFilter

        If isToggle Then
            Dim toggle As New but_FilterToggleButton
            AddButton(toggle, If(startActive, "On", "Off"))
            toggle.HLState = startActive
            AddHandler toggle.ButCLick, Sub(s, e) toggle.Toggle(toggle, New ToggleEvent(True))
            list_ToggleOff.Add(toggle)
        End If
        If canClear Then
            Dim clear As New but_SimpleButton
            AddButton(clear, "Clear")
            AddHandler clear.ButCLick, Sub(s, e) ClearFilter(clear, New ClearEvent(True))
            list_ClearButtons.Add(clear)
        End If
        If startActive Then State = FilterState.Active
        AddHandler Me.Resize, AddressOf LayoutButtons
    End Sub

    Private ReadOnly Property Panel As DeckFilterPanel
        Get
            Return CType(Me.Parent, DeckFilterPanel)
        End Get
    End Property

    Private Sub AddButton(ByVal button As but_SimpleButton, ByVal text As String)
        With button
            .Parent = Me
            .Height = Editor_Settings.butHeight - sn(6)
            Set_FunctionButton_New(button, -1)
            .Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Regular)
            .Text = text
            .Corners.All = .Height / 2 - 1
            .AuthTask = EnumPermission.None
        End With
    End Sub

    ''' <summary>
    ''' The buttons in a row under the title: the setting button takes what the others leave.
    ''' </summary>
    Private Sub LayoutButtons(ByVal sender As Object, ByVal e As EventArgs)
        Dim right As Integer = Me.Width
        Dim small As Integer = sn(70)
        For Each button As but_SimpleButton In list_ClearButtons.Cast(Of but_SimpleButton).Concat(list_ToggleOff)
            button.Width = small
            button.Left = right - small
            button.Top = Editor_Settings.butHeight
            right = button.Left - sn(4)
        Next
        btn_EventGen.Left = 0
        btn_EventGen.Top = Editor_Settings.butHeight
        btn_EventGen.Width = Math.Max(small, right)
    End Sub

    ''' <summary>
    ''' Keeps the setting button wide enough for its text.
    ''' </summary>
    Public Sub FilterButton_Resize(ByVal sender As Object, ByVal e As EventArgs)
        Dim button As but_SimpleButton = sender
        Dim needed As Integer = SysTools.GetTextWidth(button.Text, button, button.Font) + sn(20)
        If button.Width < needed Then button.Width = needed
    End Sub

    ''' <summary>
    ''' The text, vial volume or accessory type to match; the filter is then active.
    ''' </summary>
    Private Sub SetFilter(ByVal sender As but_SimpleButton, ByVal e As MouseEventArgs)
        Dim owner As Form = If(m_form, Me.FindForm)
        Dim value As String = ""
        If m_type = FilterType.DropDown Then
            Dim list As New DropDownList
            list.ListItems = CType(filterData, List(Of List(Of String))).SelectMany(Function(types) types).Distinct.OrderBy(Function(t) t).ToList
            list.Selection = m_matchValue
            list.LoadForm(owner, sender.Width, sender, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Left)
            Msg.dialogMessage = ""
            list.ShowDialog(owner)
            list.Dispose()
            If Msg.dialogMessage.StartsWith("Select|") Then value = SysTools.GetSplit(1, Msg.dialogMessage, "|", False)
        Else
            KB_Alpha.Display(owner, sender, False, m_title, m_matchValue, Declarations.KB_Enter.AlphaEntry, "Enter")
            KB_Alpha.ShowDialog(owner)
            value = Msg.dialogMessage.Trim
        End If
        Msg.dialogMessage = ""
        sender.HLState = False
        If value = "" Then Exit Sub

        MakeMasks(value)
        m_matchValue = value
        sender.Text = value
        If State <> FilterState.Active Then
            StateChange = If(State = FilterState.Cleared, FilterChange.Cleared_to_Active, FilterChange.Inactive_to_Active)
            State = FilterState.Active
        End If
        Panel.UpdateFiltering(Me)
    End Sub

    Public Sub ClearFilter(ByVal sender As Object, ByVal e As ClearEvent)
        previousMask = New List(Of Integer)(currentMask)
        Select Case State
            Case FilterState.Active : StateChange = FilterChange.Active_to_Cleared
            Case FilterState.Inactive : StateChange = FilterChange.Inactive_to_Cleared
            Case Else : StateChange = FilterChange.Unchanged
        End Select
        State = FilterState.Cleared
        If m_type <> FilterType.IsAThing Then
            m_matchValue = ""
            btn_EventGen.Text = "Select"
        End If
        Panel.UpdateFiltering(Me, StateChange, e.UpdateDisplay)
    End Sub

    ''' <summary>
    ''' The mask of the rack classes that do not match: a class without the favourite mark, whose
    ''' name does not hold the text, with no vial of the volume, or not of the accessory type.
    ''' The mask it replaces is kept in previousMask.
    ''' </summary>
    Public Sub MakeMasks(ByVal matchValue As String)
        previousMask = New List(Of Integer)(currentMask)
        For N As Integer = 0 To maskLength - 1
            Dim hide As Boolean = True
            Select Case m_type
                Case FilterType.IsAThing
                    Dim marks = CType(filterData, List(Of List(Of Integer)))
                    hide = N >= marks.Count OrElse marks(N)(0).ToString <> matchValue
                Case FilterType.TextSearch
                    Dim names = CType(filterData, List(Of List(Of String)))
                    hide = N >= names.Count OrElse Not names(N).Any(Function(name) name.IndexOf(matchValue, StringComparison.OrdinalIgnoreCase) >= 0)
                Case FilterType.MatchesValue
                    Dim volumes = CType(filterData, List(Of List(Of Single)))
                    Dim volume As Single
                    hide = N >= volumes.Count OrElse Not Single.TryParse(matchValue, volume) OrElse Not volumes(N).Contains(volume)
                Case FilterType.DropDown
                    Dim types = CType(filterData, List(Of List(Of String)))
                    hide = N >= types.Count OrElse Not types(N).Contains(matchValue)
            End Select
            currentMask(N) = If(hide, 1, 0)
        Next
        If State = FilterState.Active Then StateChange = FilterChange.Masks_Changed
    End Sub

    ''' <summary>
    ''' The keyboards and lists a filter opens show over this form.
    ''' </summary>
    Public Sub AddToForm(ByVal form As Form)
        m_form = form
    End Sub

End Class
