Public Module Transition
    Private Myspeed As Double

    Public Sub fade_in(ByVal frm As Form, Optional ByVal speed As Integer = 0)

        If SystemSettings.TransitionEffects > 0 Then
            ' Opacity step is TransitionEffects * 0.1. Example: setting 2 steps 0.1, 0.3, 0.5,
            ' 0.7, 0.9. The loop has no delay.
            Myspeed = SystemSettings.TransitionEffects * 0.1
            frm.Update()
            For i As Single = 0.1 To 0.9 Step CSng(Myspeed)
                frm.Opacity = i
            Next
        End If
        ' Always ends fully opaque, including when effects are off.
        frm.Opacity = 1.0

    End Sub
    Public Sub fade_out(ByVal frm As Form, ByVal speed As Integer)
        If SystemSettings.TransitionEffects > 0 Then
            Myspeed = -1.0 * (SystemSettings.TransitionEffects * 0.1)
            For i As Single = 0.9 To 0.1 Step CSng(Myspeed)
                frm.Opacity = i
                frm.Update()
            Next
        End If
        ' Ends fully transparent; the form is not hidden or closed here.
        frm.Opacity = 0.0
        frm.Update()
    End Sub

End Module
