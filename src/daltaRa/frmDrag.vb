''' <summary>
''' The rack being dragged on the deck layout (Deck_Configure): a borderless form that follows the
''' pointer and shows the rack's picture in dragBox, whose Tag holds the rack's data.
''' </summary>
Public Class frmDrag
    Inherits System.Windows.Forms.Form

    Public dragBox As New pnl_SimplePanel

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.TopMost = True
        dragBox.Parent = Me
    End Sub

End Class
