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

    ''' <summary>
    ''' System > Service > Instructions: the header names the screen once, and a double-click on
    ''' the row the user had picked (the double-click's first click takes its highlight off) opens
    ''' that row's instructions.
    ''' </summary>
    <Fact>
    Public Sub DoubleClickingAnInstructionRowOpensIt()
        Using owner As New Form, selector As New daltaRa.Selector_Instructions()
            selector.LoadForm(owner, "")
            selector.Show()
            Application.DoEvents()
            Dim row As daltaRa.but_ListButton = FindAll(selector).OfType(Of daltaRa.but_ListButton)().Single(Function(b) b.Text = "Installation Procedure")
            Dim shown As String = Nothing
            Dim viewer As Timer = WhenOpen(Of daltaRa.Viewer_Instructions)(Sub(v)
                                                                               shown = FindAll(v).OfType(Of RichTextBox)().Single().Text
                                                                               v.Close()
                                                                           End Sub)
            selector.ListItem_Click(row, Nothing) ' the user picks the row,
            selector.ListItem_Click(row, Nothing) ' then double-clicks it: its first click takes the highlight off,
            Invoke(selector, "ShowInstructions", row, Nothing) ' and the double-click (ButDoubleCLick) opens it
            viewer.Dispose()
            Assert.Contains("Calibrate the deck", shown)
            Assert.Equal("", CType(GetField(selector, "pnlHeader_new"), daltaRa.pnl_SimplePanel).AuxText)
            selector.Close()
        End Using
    End Sub
End Class
