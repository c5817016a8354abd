''' <summary>
''' This is a borderless 10x10 form whose purple back color is also its transparency key, so only
''' deckBox can be seen.
''' </summary>
Public Class frmMATPos
    Public deckBox As but_Button
    Private Sub frmMATPos_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

    End Sub

    Private Sub frmMATPos_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Visible = False
        Me.Name = "Adapter Plate Pos Form"

        deckBox = New but_Button
        With deckBox
            Button_Settings.Set_DragBox(deckBox)
            .ColorFillSolid = Color.Green
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Green, Color.LightGreen}, New Single() {0.0, 1.0})
            .Parent = Me
            .BorderWidth = sn(1)
            ' deckBox fills the form and starts hidden; other code shows it through the public
            ' field.
            .Dock = DockStyle.Fill
            .Visible = False
            .Name = "Adapter Plate Pos Box"
        End With

    End Sub
End Class
