''' <summary>
''' The targeted updates of System > Service > Install Targeted Update (Update_Manager): the
''' instrument's details written with a download, the internet check, the USB drive and the list
''' of installed resources. It belongs to the service pages' work; until that is written the USB
''' and resource list say so when called.
''' </summary>
Public Class Updates

    Public Class SystemInfo
        Public firmwareMain As String = ""
        Public firmwareSub As String = ""
        Public sno As String = ""
        Public pword As String = ""
        Public software As String = ""
    End Class

    ''' <summary>
    ''' The instrument's details for the update being made; Nothing when none.
    ''' </summary>
    Public Shared SysInfo As SystemInfo = Nothing

    Public Shared Function CheckForInternetConnection() As Boolean
        Return daltaRa.Connectivity.Web.CheckForInternetConnection()
    End Function

    Public Shared Function USB_check() As String
        Throw New NotImplementedException("Updates.USB_check")
    End Function

    Public Shared Sub ListExistingResources(ByVal destFolder As String, ByVal resource As String)
        Throw New NotImplementedException("Updates.ListExistingResources")
    End Sub

End Class
