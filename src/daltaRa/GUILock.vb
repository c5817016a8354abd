Imports daltaRa.PresentationLayer.Models

Namespace Common

''' <summary>
''' The interface lock: the lock screen (ScreenLock, with its cover over the header) over the
''' pages until the user logs in again, and the timer that locks the interface when a user's auto
''' log-off period passes without a key press. It stands outside the program's root namespace:
''' the pages hold it in the GlobalForms field guiLock, which the class name would otherwise hide.
''' </summary>
Public Class GUILock

    Private WithEvents lockTimer As Timer
    Private WithEvents recreateTimer As Timer

    ''' <summary>
    ''' Locks the interface. An automatic lock (the log-off period ran out) is written to the audit
    ''' trail as such; relock brings back a lock screen that is already up.
    ''' </summary>
    Public Sub LockSystem(ByVal autoLock As Boolean, ByVal relock As Boolean)
        ActiveSession.User.IsLocked = True
        If Not relock Then
            AuditTrailsModel.ReportAction("Lock Interface", "Lock Screen", EnumAuditEventLabel.Lock_Interface_Clicked.ToString(),
                                          If(autoLock, "Auto log off of '", "By '") & ActiveSession.User.Username & "'")
        End If
        StopLockTimer()
        If screen_lock Is Nothing OrElse screen_lock.IsDisposed Then
            screen_lock = New ScreenLock
            screen_lock.LoadForm()
            screen_lock.Show()
        End If
        screen_lock.BringToFront()
        Helpers.BringHideHeaderFormToFrontIfLocked()
    End Sub

    ''' <summary>
    ''' Closes the lock screen (and its header cover).
    ''' </summary>
    Public Sub CleanupLockControls()
        If screen_lock IsNot Nothing AndAlso Not screen_lock.IsDisposed Then
            screen_lock.Close()
            screen_lock.Dispose()
        End If
        screen_lock = Nothing
    End Sub

    ''' <summary>
    ''' Puts the lock screen up again after delay milliseconds, over whatever opened meanwhile.
    ''' </summary>
    Public Sub RecreateLockScreen(ByVal delay As Integer)
        recreateTimer = New Timer With {.Interval = Math.Max(1, delay)}
        recreateTimer.Start()
    End Sub

    Private Sub recreateTimer_Tick(sender As Object, e As EventArgs) Handles recreateTimer.Tick
        recreateTimer.Stop()
        recreateTimer.Dispose()
        recreateTimer = Nothing
        If ActiveSession.User.IsLocked Then LockSystem(False, True)
    End Sub

    ''' <summary>
    ''' Checks every interval milliseconds whether the log-off time has come.
    ''' </summary>
    Public Sub StartLockTimer(ByVal interval As Integer)
        StopLockTimer()
        lockTimer = New Timer With {.Interval = Math.Max(1, interval)}
        lockTimer.Start()
    End Sub

    Public Sub StopLockTimer()
        If lockTimer IsNot Nothing Then
            lockTimer.Stop()
            lockTimer.Dispose()
            lockTimer = Nothing
        End If
    End Sub

    Private Sub lockTimer_Tick(sender As Object, e As EventArgs) Handles lockTimer.Tick
        If ActiveSession.User.IsLoggedIn AndAlso Not ActiveSession.User.IsLocked AndAlso DateTime.Now >= ActiveSession.NextLogoff Then
            LockSystem(True, False)
        End If
    End Sub

End Class

End Namespace
