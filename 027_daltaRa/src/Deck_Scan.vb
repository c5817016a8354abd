''' <summary>
''' The scan of the racks or tools on the deck, with what it found (Editor_Groups' Scan Racks, the
''' run's and the accessories' scans). It belongs to the workflow editor's work; until that is
''' written it says so when opened. The interference check of the deck is RunCommands'.
''' </summary>
Public Class Deck_Scan
    Inherits System.Windows.Forms.Form

    Public Enum Checking
        NoChecking
        CheckForNone
        DeckGroupEditor
        Workflow
    End Enum

    ''' <summary>
    ''' The last interference message shown, so the same one is not shown twice.
    ''' </summary>
    Public Shared lastRackIntereferenceErrorMessage As String = ""
    Public HadRackInterference As Boolean = False
    Public but_Menu(3) As but_SimpleButton

    Public Sub Loadform(ByVal owner As Object, ByVal registration As Declarations.RegType, Optional ByVal wf As Object = Nothing,
                        Optional ByVal check As Checking = Checking.NoChecking, Optional ByVal waitForScan As Boolean = True,
                        Optional ByVal toolsToLock As Object = Nothing, Optional ByVal fromRun As Boolean = False)
        Throw New NotImplementedException("Deck_Scan.Loadform")
    End Sub

    Public Sub AddRackID(ByVal position As String, ByVal classID As String, ByVal rackID As String, Optional ByVal extra As String = "")
        Throw New NotImplementedException("Deck_Scan.AddRackID")
    End Sub

    Public Sub AddToolID(ByVal toolID As String, ByVal classID As String, ByVal position As Integer, ByVal barcode As Integer)
        Throw New NotImplementedException("Deck_Scan.AddToolID")
    End Sub

    Public Sub ScanFailed()
        Throw New NotImplementedException("Deck_Scan.ScanFailed")
    End Sub

    ''' <summary>
    ''' The racks of the deck that interfere ("a:b," pairs of deck positions).
    ''' </summary>
    Public Function RackInterferenceCheck() As List(Of String)
        Return RunCommands.RackInterferences(-1, DeckData.gWFRacks, False)
    End Function

End Class
