''' <summary>
''' The tool classes and tools (Resources > Tools, the editor's tool choice, tool conformance). It
''' belongs to the resources' work; until that is written it says so when opened.
''' </summary>
Public Class Deck_Tools
    Inherits System.Windows.Forms.Form

    Public Sub LoadForm(ByVal owner As Form, ByVal tool As Object, ByVal display As Declarations.Data_Display)
        Throw New NotImplementedException("Deck_Tools.LoadForm")
    End Sub

    Public Sub LoadFormSelect(ByVal owner As Form, ByVal toolTypes As Object, ByVal tool As Object, ByVal display As Declarations.Data_Display, ByVal requiresRegistration As Boolean)
        Throw New NotImplementedException("Deck_Tools.LoadFormSelect")
    End Sub

    Public Shared Function GetParentForm() As Form
        Throw New NotImplementedException("Deck_Tools.GetParentForm")
    End Function

    Public Shared Function EnableToolConformance(ByVal tool As Object, ByVal showMessage As Boolean, ByVal owner As Form, ByVal action As String) As Boolean
        Throw New NotImplementedException("Deck_Tools.EnableToolConformance")
    End Function

    Public Sub ManageToolConformanceVisibility(ByVal owner As Form, ByVal tool As DbTool)
        Throw New NotImplementedException("Deck_Tools.ManageToolConformanceVisibility")
    End Sub

End Class
