Public Class Update_Firmware
    Private picMem() As Byte
    Private picEEPROM() As Byte
    Private picEEPROMchanged() As Boolean
    Private picConfig() As Byte
    Private picBootFlash() As Byte
    Private isEEPROM As Boolean
    Private isConfig As Boolean
    Private piccodesIniFile As String
    Private configIniFile As String
    Private ipeCmdFile As String

    ''' <summary>
    ''' Shared, so one value serves all instances.
    ''' </summary>
    Public Shared File_M As String = String.Empty
    Public Shared File_P As String = String.Empty

    Private Const nbInfosPerLine As Byte = 7

    Private Const EEP_FILE_NONE As Byte = 0
    Private Const EEP_FILE_EXISTS As Byte = 11

    ''' <summary>
    ''' Sending WM_SYSCOMMAND with SC_CONTEXTHELP puts the window into context-help mode.
    ''' </summary>
    Private Const WM_SYSCOMMAND As Int32 = &H112
    Private Const SC_CONTEXTHELP As Int32 = &HF180

    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal msg As Int32, ByVal wp As IntPtr, ByVal lp As IntPtr) As IntPtr

    Private Const familyPicF_DefaultBlockSize As Integer = 128

    Private aborted As Boolean = False
    Private exitSuccessfulWrite As Boolean = False
    Private writeSuccess As Integer
    Public statuswidth As Integer
    ''' <summary>
    ''' The minimum starts far above the maximum, so until an address is recorded the range is
    ''' empty, with minimum greater than maximum.
    ''' </summary>
    Private minaddress As Long = 10000000
    Private maxaddress As Long = 0
    Private pic_Config As New Global.daltaRa.FirmwareInstaller_GUI.daltaRa.Sampler.picboot_config

End Class
