''' <summary>
''' Both members have empty bodies, so calling them has no effect.
''' </summary>
Public Module MC_7505

  ''' <summary>
  ''' Executes when a control button is clicked
  ''' </summary>
  ''' <param name="owner">The object that contains the controls</param>
  ''' <remarks></remarks>
  Public Sub ManualControls(ByVal owner As Object)

  End Sub

  Public Sub CloseManualControl()

  End Sub
End Module
