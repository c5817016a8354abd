''' <summary>
''' The program's message form (FrmDialog), one form that notices and prompts take in turn.
''' </summary>
<Collection("ProgramDataFolder")>
Public Class MessageTests
    Implements IClassFixture(Of StartFixture)

    Public Sub New(fixture As StartFixture)
    End Sub

    ''' <summary>
    ''' A connecting notice closes (its time runs out at once), then the form asks "Press OK to
    ''' Quit": the prompt stays up, and what the user presses at its OK is its OK button.
    ''' </summary>
    <Fact>
    Public Sub APromptAfterAClosedNoticeShowsItsOwnButtons()
        ' The page's size, which the message forms measure against (Main measures it at its load).
        Using main As New Windows.Forms.Form()
            GetType(daltaRa.LogIn).Assembly.GetType("daltaRa.Header_New").GetMethod("SetSize_New").Invoke(Nothing, {main, False, True, True, True})
        End Using
        Dim dialog As New daltaRa.FrmDialog()
        dialog.ShowCommsMsg("Connecting to daltaRa...", 100)
        dialog.CloseMessage()

        Dim ok As daltaRa.but_SimpleButton = Nothing
        Dim pressed As Windows.Forms.Control = Nothing
        Dim press As New Windows.Forms.Timer With {.Interval = 600}
        AddHandler press.Tick, Sub()
                                   press.Stop()
                                   If dialog.Visible Then
                                       ' The control on top at the centre of OK, as a click finds it.
                                       Dim screenPoint As Drawing.Point = ok.PointToScreen(New Drawing.Point(ok.Width \ 2, ok.Height \ 2))
                                       pressed = dialog
                                       Dim child As Windows.Forms.Control = pressed.GetChildAtPoint(pressed.PointToClient(screenPoint), Windows.Forms.GetChildAtPointSkip.Invisible)
                                       While child IsNot Nothing
                                           pressed = child
                                           child = pressed.GetChildAtPoint(pressed.PointToClient(screenPoint), Windows.Forms.GetChildAtPointSkip.Invisible)
                                       End While
                                   End If
                                   If pressed Is ok Then
                                       GetType(daltaRa.FrmDialog).GetMethod("ReplyBut_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dialog, {ok, EventArgs.Empty})
                                   Else
                                       dialog.Close()
                                   End If
                               End Sub
        dialog.DisplayMessage("Press OK to Quit", "OK|Cancel")
        ok = dialog.Replybut.First(Function(b) b.Text = "OK")
        press.Start()
        dialog.ShowDialog()
        press.Dispose()
        Assert.Same(ok, pressed)
    End Sub

    ''' <summary>
    ''' The probe dispenser's Aspirate (the manual controls of accessory 7716) first asks for the
    ''' dispenser to be held in a reservoir; Cancel there sends nothing.
    ''' </summary>
    <Fact>
    Public Sub AspirateOfTheProbeDispenserFirstAsksForTheReservoir()
        Dim shown As String = Nothing
        Dim cancel As Windows.Forms.Timer = WhenOpen(Of daltaRa.FrmDialog)(Sub(dialog)
                                                                              shown = AllText(dialog)
                                                                              daltaRa.Common.Msg.dialogReply = Windows.Forms.DialogResult.Cancel
                                                                              dialog.Close()
                                                                          End Sub)
        Dim aspirate As New daltaRa.but_SimpleButton With {.Tag = "ASP"}
        GetType(daltaRa.LogIn).Assembly.GetType("daltaRa.MC_7716").GetMethod("ButClick_Func", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {aspirate, EventArgs.Empty})
        cancel.Dispose()
        Assert.Contains("reservoir", shown)
    End Sub

    ''' <summary>
    ''' The number keypad offers to slide in from the left or right as well as from the bottom or
    ''' top; from the left it shows the value it was given.
    ''' </summary>
    <Fact>
    Public Sub TheNumberKeypadShowsItsValueWhenItComesInFromTheLeft()
        Using parent As New Windows.Forms.Form With {.Width = 800, .Height = 600}, keypad As New daltaRa.KB_Numeric
            keypad.Display(parent, Nothing, False, "Volume", "25", DispDirection:=daltaRa.Declarations.eEntryMode.FromLeft)

            Dim keys As daltaRa.pnl_SimplePanel = keypad.Controls.OfType(Of daltaRa.pnl_SimplePanel)().Single()
            Assert.Equal("25", keys.Controls.OfType(Of Windows.Forms.TextBox)().Single().Text)
        End Using
    End Sub
End Class
