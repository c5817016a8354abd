Public Class HideHeaderForm
    Inherits System.Windows.Forms.Form
    Public Sub New(ByVal _top As Integer, _
                   ByVal _left As Integer, _
                   ByVal _width As Integer, _
                   ByVal _height As Integer)

        MyBase.New()
        ' Manual placement makes Windows keep the Bounds set below.
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.BackColor = Skin.LightestWhite

        ' Rectangle takes x first, so left comes before top.
        Me.Bounds = New Rectangle(_left, _top, _width, _height)

    End Sub
End Class
