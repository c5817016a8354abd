Namespace daltaRa.Sampler

    ''' <summary>
    ''' The defaults describe a 512 KB PIC32 part. Update_firmware sets idCode &amp;HD6 and
    ''' bootloaderSize 16384 on its own instance and hands it to picboot_n.
    ''' </summary>
    Public Class picInfos
        Public idCode As Byte = &HD
        Public family As String = "F"
        Public description As String = "PIC32MX3xx_to_7xx w/512KB flash"
        ''' <summary>
        ''' 524288 = 512 × 1024 bytes.
        ''' </summary>
        Public flashMem As Int32 = 524288
        Public flashMem_Msp As Int32
        Public eepromflag As Int32
        Public eepromMem As Int32 = 0
        Public configSize As Int32
        Public minMemPos As Int32
        Public maxMemPos As Int32
        Public startPosEEPROM As Int32 = 0
        Public startPosConfig As Int32
        Public blockSize As Int32 = 128
        Public bootloaderSize As Int32 = 4096
        Public bootloaderSize_Msp As Int32
        Public dividerHexToMemory As Int32
        Public totalByteInFile As Int32
        Public totalBootByteInFile As Int32
        Public totalEepromByteInFile As Int32
    End Class
End Namespace
