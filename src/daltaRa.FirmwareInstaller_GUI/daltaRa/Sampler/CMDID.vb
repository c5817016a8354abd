' Holds the sampler's command set as string constants, each one character long, so callers send a
' command by name rather than by a bare letter. The class has no state and no methods, so it needs
' no instance and imposes no call order; everything depends on the letter values, which must match
' what the receiving firmware expects.
Namespace daltaRa.Sampler

    ''' <summary>
    ''' One-character command codes passed to Comms.sendcommand. Upper- and lower-case letters are
    ''' different commands, e.g. "S" reads the firmware version while "s" reads the tube height.
    ''' </summary>
    Public Class CMDID
        ''' <summary>
        ''' Upper-case codes run from A to Z in alphabetical order from here, with only one
        ''' lower-case entry, MOVE_FZ, placed among them.
        ''' </summary>
        Public Const INITIALISE_MAIN As String = "A"
        Public Const INITIALISE_PDRIVE As String = "B"
        Public Const ABORT As String = "C"
        Public Const SETMOTORPOT As String = "D"
        Public Const RGB As String = "E"
        Public Const MOVE_ALL As String = "F"
        Public Const SET_SPEED_ALL As String = "G"
        Public Const POSITION_MODE As String = "H"
        Public Const MOVE_X As String = "I"
        Public Const MOVE_Y As String = "J"
        Public Const MOVE_Z As String = "K"
        Public Const MOVE_P As String = "L"
        Public Const MOVE_F As String = "M"
        Public Const SOFT_RESET As String = "N"
        Public Const READ_PLUNGERHOMESTEPS As String = "O"
        ''' <summary>
        ''' Lower-case t, listed between upper-case codes, is a separate command from MOVE_F, which
        ''' sends M.
        ''' </summary>
        Public Const MOVE_FZ As String = "t"
        Public Const ROTATE_FOOT As String = "P"
        Public Const BARCODE_ON As String = "Q"
        Public Const ROTATE_FOOT_ENABLE As String = "R"
        ''' <summary>
        ''' Sent with argument "1" or "2" to pick the processor. SetSoftReset reads the version from
        ''' field 3 of the reply.
        ''' </summary>
        Public Const GET_FIRMWARE_VERSION As String = "S"
        ''' <summary>
        ''' Other codes are always strings of length one, never Char values, so they can be joined
        ''' directly with string arguments such as the "1" or "2" that follows GET_FIRMWARE_VERSION.
        ''' </summary>
        Public Const GET_HARDWARE As String = "T"
        Public Const GET_STATUS As String = "U"
        Public Const LAST_MOVE_CMD As String = "V"
        Public Const READWRITEEEPROM As String = "W"
        Public Const GET_HALT_STATUS As String = "X"
        Public Const GET_POSITION As String = "Y"
        Public Const SET_HARDWARE As String = "Z"
        ''' <summary>
        ''' Lower-case codes from a to p follow in alphabetical order; the ones after that are not
        ''' listed alphabetically, so scan the whole list before adding a letter.
        ''' </summary>
        Public Const CLEAR_CURRENT_FAULT As String = "a"
        Public Const SOUND_BUZZER As String = "b"
        Public Const AUX_WRITE As String = "c"
        Public Const AUX_READ As String = "d"
        Public Const PLUNGER_HOME As String = "e"
        Public Const WRITE_CALIBRATION As String = "f"
        Public Const READ_CALIBRATION As String = "g"
        Public Const WASH_PUMP As String = "h"
        Public Const FOOT_MODE As String = "i"
        Public Const XCHANGE_SOLENOID As String = "j"
        Public Const FAULT_CHECKING As String = "k"
        Public Const SHUT_DOWN As String = "l"
        Public Const UN_PARK As String = "m"
        Public Const READWRITE_BARCODE As String = "n"
        Public Const TIMED_SWITCH As String = "o"
        Public Const TIMED_PUMP As String = "p"
        Public Const GET_TUBE_HEIGHT As String = "s"
        Public Const CHECK_TUBE As String = "u"
        Public Const READWRITE_RFID As String = "v"
        Public Const DOWNLOADMODE As String = "w"
        Public Const WAIT_FOR_DONE As String = "x"
        Public Const FLOW_RATE_FIXED As String = "z"
        Public Const SIMULATION_MODE As String = "y"
        Public Const GET_PROFILE_2 As String = "z"
        Public Const GET_DATA As String = "q"
        Public Const SET_SECRET_SQUIRREL As String = "r"
    End Class

End Namespace
