Imports daltaRa.Commands
Imports daltaRa.Common

Module Messages

  ''' <summary>
  ''' Report events are saved before the modal dialog opens. Every exception is swallowed. A new
  ''' dialog is made on each call, and GlobalForms.wr is the owner when none is given.
  ''' </summary>
  Public Sub DispMsg(msg As String, Optional buttons As String = "OK", Optional myparent As Form = Nothing)
    Try

      CommandBase.SaveWFReportEvents()
      Dim FrmDispMsg As New FrmDialog

      If myparent Is Nothing Then
        FrmDispMsg.DisplayMessage(msg, buttons, GlobalForms.wr, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
        FrmDispMsg.ShowDialog(GlobalForms.wr)
      Else
        FrmDispMsg.DisplayMessage(msg, buttons, myparent, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
        FrmDispMsg.ShowDialog(myparent)
      End If

      FrmDispMsg.Dispose()
      FrmDispMsg = Nothing
    Catch ex As Exception

    End Try

  End Sub

  Public Function ShowMsg(Msg As String,
                          Optional buttons As String = "OK",
                          Optional myparent As Form = Nothing,
                          Optional ByVal auxMsg As String = "",
                          Optional ByVal withDatePicker As Boolean = False,
                          Optional ByRef selectedDate As Date = Nothing,
                          Optional ByRef selectedButtonText As String = "") As DialogResult
    Try


      ' This uses FrmDialog's default instance, and, unlike ShowMessage, Common.Msg is not cleared
      ' first.
      FrmDialog.DisplayMessage(Msg, buttons, myparent, auxMsg, -1, -1, True, withDatePicker, False, "", Nothing, True, False, ContentAlignment.TopCenter)
      FrmDialog.ShowDialog(myparent)
      If withDatePicker Then
        selectedDate = FrmDialog.GetSelectedDate()
      End If

      selectedButtonText = Common.Msg.dialogMessage
      Return Common.Msg.dialogReply
    Catch ex As Exception
    End Try
    ' After an exception this becomes DialogResult.None, and selectedDate is left unchanged.
    Return Nothing
  End Function

  Public Function ShowMessage(Msg As String,
                              buttons As String,
                              myparent As Form) As String
    ' Holds dialog answers

    Common.Msg.dialogReply = DialogResult.None
    Common.Msg.dialogMessage = ""

    FrmDialog.DisplayMessage(Msg, buttons, myparent, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
    FrmDialog.ShowDialog(myparent)

    ' Any reply other than None returns its name, such as "OK". None returns dialogMessage
    ' instead.
    If Common.Msg.dialogReply Then
      Return CType(Common.Msg.dialogReply, DialogResult).ToString
    Else
      Return Common.Msg.dialogMessage
    End If


  End Function

  Public Function Return_WF_ErrorMsg(name As String, wfError As String) As String
    Return "Workflow '" & name & "' failed to load." & vbNewLine & vbNewLine &
               "Cause: " & wfError
  End Function


End Module
