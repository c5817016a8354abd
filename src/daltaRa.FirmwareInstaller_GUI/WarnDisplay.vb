Public Class WarnDisplay

    Public Shared Function GetWarnPos(obj As Object) As WarnPos
        Dim p1 As Integer
        Dim p2 As Integer
        Dim Ypos As Integer
        Dim wp As New WarnPos
        ' Centres a line whose length is lineLengthPercent of the width; width 200 and 0.5 give p1
        ' 50 and p2 150.
        p1 = obj.Width / 2 - ((obj.Width * Skin.ButAuthority.lineLengthPercent) / 2)
        ' obj is late-bound, so any object with a Width member works.
        p2 = p1 + (obj.Width * Skin.ButAuthority.lineLengthPercent)
        Ypos = Skin.ButAuthority.Ypos
        wp.p1 = New Point(p1, Ypos)
        wp.p2 = New Point(p2, Ypos)
        Return wp
    End Function

#Region "Declarations"
    Public Class WarnPos
        Public p1 As Point
        Public p2 As Point
    End Class
#End Region
End Class
