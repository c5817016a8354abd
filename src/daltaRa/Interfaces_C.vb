Namespace Common.Interfaces_C

    ''' <summary>
    ''' A screen that shows the deck (racks and tubes) through DeckDisplay: ds reports the value
    ''' of a tube or rack drawn, and AddHandlers joins the tube buttons DeckDisplay draws to the
    ''' screen's handlers.
    ''' </summary>
    Public Interface iDS
        Function ds(ByVal value As Object) As Integer
        Sub AddHandlers(ByVal rackindex As Integer, ByVal tubeindex As Integer)
    End Interface

    ''' <summary>
    ''' A page control whose click the page handles through the interface.
    ''' </summary>
    Public Interface iPageCtrls
        Event ButCLick(ByVal sender As iPageCtrls, ByVal e As MouseEventArgs)
    End Interface

End Namespace
