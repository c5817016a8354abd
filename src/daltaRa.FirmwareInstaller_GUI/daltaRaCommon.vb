''' <summary>
''' Class to store Enums and other general values so they can be referenced by other libraries. 
''' </summary>
Public Module daltaRaCommon
    Public Enum EnumStateMachine
        ''' <summary>
        ''' Values are explicit, so reordering members does not change them.
        ''' </summary>
        NOCOMMS = -1
        UNINITIALISED = 0
        IDLE = 1
        BUSY = 2
        PARTIAL_INIT = 3
        FAULT = 4
        INITIALISE = 5
        CALIBRATE = 6
        MOVE_X_STEPS = 7
        MOVE_Y_STEPS = 8
        MOVE_Z_STEPS = 9
        MOVE_P_STEPS = 10
        MOVE_F_STEPS = 11
        ROTATE_FOOT = 12
        MOVE_XY_STEPS = 13
        MOVE_ALL_STEPS = 14
        MOVE_FZ_STEPS = 15
        MOVE_PZ_STEPS = 16
        PLUNGER_HOME = 17
        SCANTOOLS = 18
        SCANRACKS = 19
        ABORT = 20
        TUBE_HEIGHT_DETECT = 21
        UNPARK = 22
        MOTORS = 23
        TOOLFOUND = 24

        ANY = 99
    End Enum

    Public Enum EnumFailureFault
        ''' <summary>
        ''' Values count up from 0, so inserting a member shifts every later value.
        ''' </summary>
        FF_NONE
        FF_STEPLOSS_X
        FF_STEPLOSS_Y
        FF_STEPLOSS_Z
        FF_BUMPER
        FF_STEPLOSS_P
        FF_STEPLOSS_F
        FF_STEPLOSS_G
        FF_STEPLOSS_R
        FF_FAIL_CALIB_READ
    End Enum

    Public Enum CompletionCode
        SUCCESS
        INVALID_COMMAND
        INVALID_STATE
        RANGE_ERROR
        NEGATIVE_Y_ERROR
        COMMS_SYNC
        TIMED_OUT
        ''' <summary>
        ''' Pinned at 10, so 7 to 9 are unused and EOM_ERROR to NOBUMP are 11 to 15.
        ''' </summary>
        SOM_ERROR = 10
        EOM_ERROR
        FAILED
        NULL
        PLUNGERFAULT
        NOBUMP

        'GCI Specific
        UNDEFINED = 99

        'PiCBoot Specific
        SAMPLER_ERROR = 100
        ''' <summary>
        ''' Counts on from SAMPLER_ERROR: CANCELLED is 101 and VALIDATION_ERROR is 107.
        ''' </summary>
        CANCELLED
        NO_ACTIVE_TOOL
        NOT_IMPLEMENTED
        RESPONSE_LENGTH
        TIMEOUT
        EMPTY_RESPONSE
        VALIDATION_ERROR
    End Enum

    Dim m_comms_Type As EnumCommsType = EnumCommsType.None
    Property CommsType() As EnumCommsType
        Get
            Return m_comms_Type
        End Get

        Set(ByVal value As EnumCommsType)
            m_comms_Type = value
            ' Any value other than None also becomes the default that ResetCommstype restores;
            ' setting None keeps the old default.
            If (value <> EnumCommsType.None) Then
                m_defaultCommsType = value
            End If
        End Set

    End Property
    Sub ResetCommstype()

        m_comms_Type = m_defaultCommsType

    End Sub

    Public Enum EnumCommsType
        None
        USB
        Bluetooth
        Auto
    End Enum

    ''' <summary>
    ''' Starts as None until CommsType is first set to something else.
    ''' </summary>
    Public m_defaultCommsType As EnumCommsType

    Class EEPROM
        Public Const K_SERIAL_NUMBER As Integer = 18
        Public Const K_SYS_PASSWORD As Integer = 19
        Public Const K_SYSTEM_LOCKED As Integer = 20

        ''' <summary>
        ''' The key block starts at the same address as K_BARCODE_TYPE and runs 400 to 403.
        ''' </summary>
        Public Const K_KEY_ADDRESS_START As Integer = 400
        'Analytical
        Public Const K_BARCODE_TYPE As Integer = 400
        Public Const K_BARCODE_TYPE_SCANNER_1D = &H0
        Public Const K_BARCODE_TYPE_SCANNER_2D = &H1

        Public Const K_RAND_ERROR As Integer = 401

        'Unknown / Notes to be agreed
        Public Const K_OTHER_CHANGE As Integer = 402

        Public Const K_P_BOOTSTRAP As Integer = 403
        Public Const K_P_BOOTSTRAP_KEEP_BOOTSTRAP = &H0
        Public Const K_P_BOOTSTRAP_EXIT_BOOTSTRAP = &H1
    End Class
End Module
