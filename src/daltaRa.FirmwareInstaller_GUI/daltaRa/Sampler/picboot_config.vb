Namespace daltaRa.Sampler


    'Configurations for picboot
    Class picboot_config
        ''' <summary>
        ''' This is only a default. CheckStatus replaces it with "COM" plus the detected port
        ''' number.
        ''' </summary>
        Public Shared COMPortName As String = "COM24"
        Public Shared checkFile As Boolean = True
        Public Shared WriteFlashProg As Boolean = True
        Public Shared checkShowtransferChecked As Boolean = True
    End Class


    
End Namespace
