''' <summary>
''' One filter of the rack search panel of the deck layout (DeckFilterPanel): favourites, a name
''' search, a vial volume and the accessory racks, each keeping per rack class a mask of the
''' racks it hides. It belongs to the deck layout's work (the workflow editor's Configure Racks);
''' until that is written a filter says so when built.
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

    Public Class but_FilterToggleButton
        Inherits but_SimpleButton
        Public Sub Toggle(ByVal sender As Object, ByVal e As ToggleEvent)
            Throw New NotImplementedException("DeckFilter.but_FilterToggleButton.Toggle")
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

    Public Sub New(ByVal title As String, ByVal rackClassCount As Integer, ByVal data As Object, ByVal dataIndex As Integer,
                   ByVal type As FilterType, ByVal canClear As Boolean, ByVal isToggle As Boolean, ByVal startActive As Boolean)
        Throw New NotImplementedException("DeckFilter")
    End Sub

    Public Sub FilterButton_Resize(ByVal sender As Object, ByVal e As EventArgs)
        Throw New NotImplementedException("DeckFilter.FilterButton_Resize")
    End Sub

    Public Sub ClearFilter(ByVal sender As Object, ByVal e As ClearEvent)
        Throw New NotImplementedException("DeckFilter.ClearFilter")
    End Sub

    Public Sub MakeMasks(ByVal matchValue As String)
        Throw New NotImplementedException("DeckFilter.MakeMasks")
    End Sub

    Public Sub AddToForm(ByVal form As Form)
        Throw New NotImplementedException("DeckFilter.AddToForm")
    End Sub

End Class
