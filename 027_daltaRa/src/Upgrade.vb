Namespace Upgrade

    ''' <summary>
    ''' The firmware loader of the instrument's bootloader, as Update_Manager names it (036 holds
    ''' it as daltaRa.Sampler.picboot_n). Joining it belongs to the service pages' work; until
    ''' then it says so when made.
    ''' </summary>
    Public Class picboot_n
        Public Sub New()
            Throw New NotImplementedException("Upgrade.picboot_n")
        End Sub
    End Class

End Namespace
