Namespace DaltaraControl
    ''' <summary>
    ''' Skin_1's name for DaltaraControlClass, the colour blend of a control's border or fill.
    ''' </summary>
    Public Class daltaRa_ColorBlend
        Inherits DaltaraControlClass

        Public Sub New()

        End Sub

        Public Sub New(Color As Color(), point As Single())
            MyBase.New(Color, point)
        End Sub
    End Class
End Namespace
