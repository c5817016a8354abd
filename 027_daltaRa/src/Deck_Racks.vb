''' <summary>
''' The rack classes and racks on the deck (Resources > Racks). It belongs to the resources'
''' work; until that is written it says so when opened.
''' </summary>
Public Class Deck_Racks
    Inherits System.Windows.Forms.Form

    Public Sub Loadform(ByVal owner As Form, ByVal display As Declarations.Data_Display)
        Throw New NotImplementedException("Deck_Racks.Loadform")
    End Sub

End Class
