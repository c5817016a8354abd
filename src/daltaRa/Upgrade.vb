Namespace Upgrade

    ''' <summary>
    ''' The firmware loader of the instrument's bootloader, as Update_Manager names it. 036, the
    ''' firmware installer, holds it (daltaRa.Sampler.picboot_n) with Shared members only and runs
    ''' the transfer there; DoFirmWareUpgrade makes one before it puts the instrument in its
    ''' bootloader for that program, and uses none of it. 036's class needs its own form and serial
    ''' link (frmFirmwareUpdate, Comms), so it is named here, not built into this program.
    ''' </summary>
    Public Class picboot_n
    End Class

End Namespace
