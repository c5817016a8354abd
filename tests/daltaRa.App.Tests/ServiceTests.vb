Imports System.Windows.Forms

''' <summary>
''' System > Service, on the data folder of a program started as StartTests starts it.
''' </summary>
<Collection("ProgramDataFolder")>
Public Class ServiceTests
    Implements IClassFixture(Of StartFixture)

    Public Sub New(fixture As StartFixture)
    End Sub

    ''' <summary>
    ''' The instruction the selector lists (a folder of the instructions folder), as the viewer
    ''' shows it when opened.
    ''' </summary>
    <Fact>
    Public Sub AnInstructionOpensWithItsDocument()
        Using owner As New Form, viewer As New daltaRa.Viewer_Instructions()
            viewer.LoadForm(owner, "Installation Procedure")
            viewer.Show()
            Application.DoEvents()
            Dim document As RichTextBox = FindAll(viewer).OfType(Of RichTextBox)().Single()
            Assert.Contains("Calibrate the deck", document.Text)
            viewer.Close()
        End Using
    End Sub
End Class
