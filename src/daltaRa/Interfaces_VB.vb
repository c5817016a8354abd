Public Module Interfaces_VB

#Region "Interfaces"

    ''' <summary>
    ''' Place an interface here and then include in the call Address_Mapping_MST module
    ''' The reason that to include interfaces they must be controls called on the
    ''' Data_Entry forms which then pass information back to the calling form.
    ''' </summary>
    Public Interface iFormDisplay

        Sub PageMenu_Click(sender As but_Button, e As EventArgs)

    End Interface

    ''' <summary>
    ''' Forms that implement only iFormDisplay are unaffected by this interface, but a form
    ''' implementing it must supply both the page-menu and back handlers.
    ''' </summary>
    Public Interface iFormDisplay_New

        Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs)
        Sub Back_Click(sender As but_IndentedRound, e As EventArgs)

    End Interface

    ''' <summary>
    ''' A control whose auxiliary text a keyboard entry can set.
    ''' </summary>
    Public Interface iKBText
        Property AuxText As String
    End Interface

    ''' <summary>
    ''' Implemented by but_Button; no caller uses a member of it.
    ''' </summary>
    Public Interface iFontToFit
    End Interface
#End Region

End Module
