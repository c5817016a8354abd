Imports System.Management

''' <summary>
''' The tablet the program runs on (a Microsoft Surface): its BIOS serial number.
''' </summary>
Public Module MS_Surface

    ''' <summary>
    ''' The BIOS serial number, or "" where WMI can't give it.
    ''' </summary>
    Public Function GetBios_SNO() As String
        Try
            Using searcher As New ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BIOS")
                For Each item As ManagementObject In searcher.Get()
                    Dim serial As Object = item("SerialNumber")
                    If serial IsNot Nothing Then Return serial.ToString.Trim
                Next
            End Using
        Catch ex As Exception
            daltaRa.PresentationLayer.Debug.DebugHelper.WriteDebugError("GetBios_SNO: " & ex.Message)
        End Try
        Return ""
    End Function

End Module
