''' <summary>
''' The deck calibration run against the instrument (the probe, the piercer, the calibration
''' points). It belongs to the deck calibration's work; until that is written it says so when
''' used.
''' </summary>
Public Class DeckCalibration
    Implements IDisposable

    Public DoAbort As Boolean = False

    Public Function Init_R(ByVal waitForCompletion As Boolean, ByVal raisePiercer As Boolean) As Boolean
        Throw New NotImplementedException("DeckCalibration.Init_R")
    End Function

    Public Function CheckProbeFitted(Optional ByVal showMessage As Boolean = False, Optional ByVal quiet As Boolean = False) As Boolean
        Throw New NotImplementedException("DeckCalibration.CheckProbeFitted")
    End Function

    Public Function checkCalibrationPostInstalled() As Object
        Throw New NotImplementedException("DeckCalibration.checkCalibrationPostInstalled")
    End Function

    Public Sub StartAsync(ByVal serialNumber As String)
        Throw New NotImplementedException("DeckCalibration.StartAsync")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
