''' <summary>
''' Ejects a removable drive (the USB drive of an update) by its letter. It belongs to the service
''' pages' work; until that is written it says so when called.
''' </summary>
Public Class RemoveDriveByLetter

    Public Class RemoveDriveTools
        Public Shared Function RemoveDrive(ByVal driveLetter As String) As Boolean
            Throw New NotImplementedException("RemoveDriveByLetter.RemoveDrive")
        End Function
    End Class

End Class
