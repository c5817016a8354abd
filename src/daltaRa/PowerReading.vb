''' <summary>
''' The computer's power state as SystemInformation.PowerStatus gives it (charge left, charging
''' state, mains or battery). Where the platform has no power status (Mono throws
''' NotImplementedException) the reading is the one Windows gives a computer without a battery:
''' full, on mains.
''' </summary>
Public Class PowerReading
    Public BatteryLifePercent As Single = 1
    Public BatteryChargeStatus As BatteryChargeStatus = BatteryChargeStatus.NoSystemBattery
    Public PowerLineStatus As PowerLineStatus = PowerLineStatus.Online

    Public Shared Function Read() As PowerReading
        Dim reading As New PowerReading
        Try
            Dim pwr As PowerStatus = SystemInformation.PowerStatus
            reading.BatteryLifePercent = pwr.BatteryLifePercent
            reading.BatteryChargeStatus = pwr.BatteryChargeStatus
            reading.PowerLineStatus = pwr.PowerLineStatus
        Catch ex As NotImplementedException
        End Try
        Return reading
    End Function
End Class
