''' <summary>
''' Carries a help index to handlers, and the setter lets a handler replace it.
''' </summary>
Public Class HelpEventArgs
    Inherits EventArgs

    ' Pass the help indes

    Private mHelpIndex As String

    Sub New(ByVal helpIndex As String)
        mHelpIndex = helpIndex
    End Sub

    Property HelpIndex() As String
        Get
            Return mHelpIndex
        End Get
        Set(ByVal Value As String)
            mHelpIndex = Value
        End Set
    End Property

End Class
