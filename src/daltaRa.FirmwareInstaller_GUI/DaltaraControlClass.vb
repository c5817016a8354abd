Imports System.Drawing

Public Class DaltaraControlClass
    Public Property iColor As Color()
    Public Property iPoint As Single()
    Public Sub New()

    End Sub
    Public Sub New(Color As Color(), point As Single())
        ' The arrays are stored by reference, not copied.
        iColor = Color
        iPoint = point
    End Sub

    Public Overrides Function ToString() As String
        ' A fixed label, the same for every instance.
        Return "BlendItems"
    End Function
End Class
