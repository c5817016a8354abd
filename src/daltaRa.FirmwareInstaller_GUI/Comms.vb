Imports System.IO
Imports System.IO.Ports
Imports Newtonsoft.Json
Imports System.Globalization
Imports System.Threading
Imports System.Reflection
Imports System.Runtime.Serialization


Public Class Comms
    ''' <summary>
    ''' All methods share this one port, so switching to another port means closing this one first,
    ''' as ConnectToDaltara does.
    ''' </summary>
    Public Shared serialPort As SerialPort = New SerialPort
    Public Shared Default_CommsType As EnumCommsType = EnumCommsType.None
    Public Shared OldBootloaderMode As Boolean = True
    Public Shared CanDoSoftReset As Boolean = True

    Public Shared Sub closeSerial()
        serialPort.Close()
    End Sub

    ''' <summary>
    ''' Open and configure the serial port.
    ''' </summary>
    Public Shared Function openSerial(Optional ByVal commPortName As String = "") As Boolean
        ' An empty name falls back to the configured port name in picboot_config.
        If commPortName = "" Then
            serialPort.PortName = daltaRa.Sampler.picboot_config.COMPortName
        Else
            serialPort.PortName = commPortName
        End If
        ' "COM-1" means no port is configured, so this returns False before any line settings are
        ' applied or the port is opened.
        If serialPort.PortName = "COM-1" Then Return False
        ' ReadTimeout of 1000 ms also bounds every ReadByte in the bootloader routines below.
        serialPort.BaudRate = 115200
        serialPort.ReadTimeout = 1000
        serialPort.Parity = Parity.None
        serialPort.DataBits = 8
        serialPort.StopBits = StopBits.One
        Try
            OpenPort()
            Return True
        Catch ex As Exception
            Console.WriteLine(String.Format("Error: !!Can't Open Serial Port: {0}", serialPort.PortName))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mono's Open builds a SerialPortStream that sets up the line and then sets the DTR and RTS
    ''' lines, which a pseudo-terminal (the instrument stand-in's line) does not have, so it fails
    ''' there. Off Windows the stream is built by the same constructor and kept once the line is set up.
    ''' </summary>
    Private Shared Sub OpenPort()
        If Path.DirectorySeparatorChar = "\"c Then
            serialPort.Open()
            Return
        End If
        Const fields As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim streamType As Type = GetType(SerialPort).Assembly.GetType("System.IO.Ports.SerialPortStream")
        Dim stream As Object = FormatterServices.GetUninitializedObject(streamType)
        Dim writeTimeout As FieldInfo = streamType.GetField("write_timeout", fields)
        writeTimeout.SetValue(stream, Integer.MinValue)
        Try
            streamType.GetConstructors(fields)(0).Invoke(stream, New Object() {serialPort.PortName, serialPort.BaudRate, serialPort.DataBits, serialPort.Parity, serialPort.StopBits,
                serialPort.DtrEnable, serialPort.RtsEnable, serialPort.Handshake, serialPort.ReadTimeout, serialPort.WriteTimeout, serialPort.ReadBufferSize, serialPort.WriteBufferSize})
        Catch ex As TargetInvocationException
            ' The timeouts are set after the line is set up and before the modem lines.
            If CInt(writeTimeout.GetValue(stream)) = Integer.MinValue Then Throw ex.InnerException
        End Try
        GetType(SerialPort).GetField("stream", fields).SetValue(serialPort, stream)
        GetType(SerialPort).GetField("is_open", fields).SetValue(serialPort, True)
    End Sub

    ''' <summary>
    ''' Send Command to Sampler
    ''' </summary>
    Public Shared Function sendcommand(cmd As String, args As String) As SamplerResponse
        Dim strArgs() As String = args.Split(","), argNum As Integer
        argNum = strArgs.Count - 1
        Dim _samplerResp As SamplerResponse = Nothing
        ' A closed port is reopened with the configured name, not the last one used.
        If Not (serialPort.IsOpen) Then openSerial()

        'do we really need to clear the receive buffer before every command is sent??
        'it also seems to nudge the serial port
        'this may have an impact on bluetooth
        serialPort.DiscardInBuffer()
        ' The body is "cmd,args", so an empty args still leaves a trailing comma, e.g. "N,".
        Dim body As String = String.Format("{0},{1}", CStr(cmd), args)
        Dim strmWriteBuffer As MemoryStream = New MemoryStream(body.Length + 10)
        ' Frame is STX, comma, body, comma, ETX; sendcommand("S","1") writes the 7 bytes 2 ',' 'S'
        ' ',' '1' ',' 3.
        WrapMessage(strmWriteBuffer, body)
        ' GetBuffer returns the whole internal buffer (capacity body.Length + 10), so only the
        ' bytes up to Position are sent.
        Dim intStreamPos As Integer = strmWriteBuffer.Position
        Dim bytes() As Byte = strmWriteBuffer.GetBuffer
        serialPort.Write(bytes, 0, intStreamPos)
        strmWriteBuffer.Dispose()

        ' Any error while reading gives an empty response, as a read timeout does.
        Try
            _samplerResp = GetResponse()
        Catch ex As Exception
            _samplerResp = New SamplerResponse(String.Empty)
        End Try
        Return _samplerResp
    End Function

    'cmd Command to Boot Up
    Public Shared Sub SoftReset()
        sendcommand("N", "")
    End Sub

    Private Shared Sub WrapMessage(ms As MemoryStream, message As String)
        Dim bw As BinaryWriter
        Dim c As Integer

        ' The writer is not disposed because that would also close ms before sendcommand reads its
        ' Position.
        bw = New BinaryWriter(ms)
        bw.Write(CByte(2))
        bw.Write(CByte(44))
        For c = 0 To message.Length - 1
            ' Chars go out in the writer's UTF-8 encoding, one byte each for ASCII commands.
            bw.Write(message(c))
        Next
        bw.Write(CByte(44))
        bw.Write(CByte(3))
    End Sub

    ''' <summary>
    ''' Reads response from Sampler.  Will block until response is complete or timeout occurs.
    ''' </summary>
    ''' <returns>SamplerResponse</returns>
    ''' <remarks>If a timeout occurs a blank string will be returned.</remarks>
    Public Shared Function GetResponse() As SamplerResponse
        Dim resopnse As String = String.Empty
        Dim eot As String = ChrW(3)
        Dim sot As String = ChrW(2)
        ' ReadExisting does not block, so this polls up to 101 times with 5 ms sleeps and then
        ' returns whatever text arrived, possibly partial or empty.
        For i As Integer = 0 To 100
            resopnse &= serialPort.ReadExisting()
            If Not String.IsNullOrEmpty(resopnse) AndAlso (resopnse.EndsWith(eot) And resopnse.StartsWith(sot)) Then
                Exit For
            Else
                Thread.Sleep(5)
            End If
        Next

        Return New SamplerResponse(resopnse)
    End Function

    ''' <summary>
    ''' Writes to EEPROM.
    ''' </summary>
    Public Shared Function WriteEEPROM(ByVal eAddress As Integer, ByVal value As Single) As Boolean
        ' The leading 1 selects a write on the "W" command; ReadEEPROM_asFloat sends 0 for a read.
        Dim args As String = String.Format(CultureInfo.InvariantCulture, "1,{0},{1}", eAddress, value)
        Dim samplerResp As SamplerResponse = sendcommand("W", args)
        ' Returns True only when the device replies SUCCESS.
        Return samplerResp IsNot Nothing AndAlso samplerResp.CompletionCode = daltaRaCommon.CompletionCode.SUCCESS
    End Function

    ''' <summary>
    ''' Reads from EEPROM. Returns Single representation 
    ''' </summary>
    Public Shared Function ReadEEPROM_asFloat(ByVal eAddress As Integer) As Single
        Dim args As String = String.Format("0,{0}", eAddress)
        Dim samplerResp As SamplerResponse = sendcommand("W", args)
        Dim Data As Single = 0
        Try
            ' The value is the fourth field of the reply; a Nothing reply, a missing field or
            ' unparsable text all give 0.
            Data = Convert.ToSingle(samplerResp.Values(3))
        Catch
            Return Data
        End Try

        Return Data
    End Function

    Public Shared Function ConnectToDaltara() As Integer
        Dim samplerResp As SamplerResponse = Nothing
        Dim COM_id As Integer = -1
        Dim myCom As String = String.Empty
        Dim FoundDaltaraUsingComPort As Boolean = False
        ' A DefaultSerialPort setting names the one port to try (a COM name or a device path).
        Dim PortsList As List(Of String) = If(My.Settings.DefaultSerialPort = "", SamplerSerialPort.ExistingPortsList, New List(Of String) From {My.Settings.DefaultSerialPort})
        Try

            For Count As Integer = 0 To PortsList.Count - 1
                myCom = String.Empty
                COM_id = -1
                ' Ports are skipped by caption text, so only entries without "BLUETOOTH" are
                ' tried.
                If (Not PortsList(Count).ToUpper.Contains("BLUETOOTH")) Then
                    CommsType = EnumCommsType.USB
                    ' Takes the text before the first " - ", e.g. "COM6 - USB Serial Port (COM6)"
                    ' gives "COM6".
                    myCom = Split(PortsList(Count), " - ")(0).Trim
                    Comms.closeSerial()
                    Try

                        If (myCom <> String.Empty) Then
                            Comms.openSerial(myCom)
                            Comms.serialPort.DiscardInBuffer()
                        End If

                        samplerResp = Comms.sendcommand("S", "1")

                        ' Set once any port gets through a send without throwing, even if the
                        ' reply is not SUCCESS; it only decides whether the dialog below is shown.
                        FoundDaltaraUsingComPort = True

                        If samplerResp.CompletionCode = daltaRaCommon.CompletionCode.SUCCESS And samplerResp.Message <> String.Empty Then

                            ' "COM6" becomes 6 (a device path gives 0); -1 is returned when no port
                            ' answered SUCCESS with a message.
                            COM_id = Val(myCom.Replace("COM", ""))
                            Exit For
                        End If
                    Catch
                        COM_id = -1
                    End Try
                End If
            Next

            If (FoundDaltaraUsingComPort = False) Then
                ' With no usable port the dialog is shown and End then terminates the whole
                ' application.
                FrmDialog.DisplayMessage("USB connection not found", "OK", Nothing, "")
                FrmDialog.ShowDialog()
                End

            End If
        Catch ex As Exception
            Beep()
        End Try

        Return COM_id
    End Function

    ''' <summary>
    ''' Sampler Ping Function
    ''' </summary>
    ''' <returns>Ping Status</returns>
    Public Shared Function Ping_daltaRa_OFF(ByVal timeoutSeconds As Integer) As Boolean

        ' Returns True on the first failed or missing reply, polling every 100 ms until
        ' timeoutSeconds pass; each send can itself take about half a second.
        Dim st As Stopwatch = New Stopwatch()
        Dim status As Boolean = False
        st.Start()
        If Not (serialPort.IsOpen) Then openSerial()

        Try

            Do
                Dim _samplerResp As SamplerResponse = sendcommand("S", CStr(1))

                If (IsNothing(_samplerResp) OrElse _samplerResp.CompletionCode <> daltaRaCommon.CompletionCode.SUCCESS) Then
                    status = True
                    Exit Do
                End If
                System.Threading.Thread.Sleep(100)
            Loop While st.ElapsedMilliseconds < timeoutSeconds * 1000

        Catch ex As Exception

            status = False

        End Try

        Return status

    End Function

    Public Shared Function Ping_daltaRa_ON(ByVal timeoutSeconds As Integer) As Boolean

        ' Returns True on the first SUCCESS reply, with no pause between attempts; a Nothing reply
        ' is skipped and the wait goes on.
        Dim status As Boolean = False
        Dim st As Stopwatch = New Stopwatch()
        st.Start()
        If Not (serialPort.IsOpen) Then openSerial()

        Try

            Do
                Dim _samplerResp As SamplerResponse = sendcommand("S", CStr(1))
                If (_samplerResp Is Nothing) Then
                    Beep()
                    Continue Do
                End If
                Console.WriteLine("Sampler Ping response: {0}", _samplerResp.CompletionCode.ToString)
                If _samplerResp.CompletionCode = daltaRaCommon.CompletionCode.SUCCESS Then
                    status = True
                    Exit Do
                End If

            Loop While st.ElapsedMilliseconds < timeoutSeconds * 1000

        Catch ex As Exception

            status = False

        End Try

        Return status

    End Function

    Public Shared Sub Clear_P()

        If Not (serialPort.IsOpen) Then openSerial()
        sendcommand("S", CStr(2))

    End Sub

    Public Shared Function SetDownloadMode(status As Integer) As Boolean
        Dim _samplerResp = sendcommand("w", CStr(status))
        If _samplerResp.CompletionCode = daltaRaCommon.CompletionCode.SUCCESS Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Ping Fun to check bootloader active
    ''' </summary>
    ''' <returns>Ping Status</returns>
    ''' <remarks>create new return status</remarks>
    Public Shared Function Bootloader_Ping() As Declarations.BootloaderFound

        ' A timeout on ReadByte throws, so a silent port gives isFault; isFalse comes only after
        ' 1000000 byte pairs without &H4B.
        Dim txByte(0) As Byte
        txByte(0) = &HC3 ' Start of message to send
        CommsType = EnumCommsType.USB
        If Not (serialPort.IsOpen) Then openSerial()
        Dim counter As Integer = 0
        Try
            serialPort.Write(txByte, 0, 1)
            ' Gives the reply time to arrive before reading.
            Thread.Sleep(20)

            Do
                ' Bytes are read in pairs and only the second of each pair is checked.
                Dim x1 As Byte = CByte(serialPort.ReadByte)
                Dim x2 As Byte = CByte(serialPort.ReadByte)
                'The boot loader looks for the &HC3 then returns 3 bytes.
                If x2 = &H4B Then ' If we get K
                    Return Declarations.BootloaderFound.isTrue
                End If
                counter += 1
            Loop Until counter = 1000000 'Can be dependent on baudrate, its just a big loop with nothing in it.

        Catch ex As Exception
            Return Declarations.BootloaderFound.isFault
        End Try

        Return Declarations.BootloaderFound.isFalse

    End Function

    Public Shared Function Bootloader_VersionNumber() As String

        Dim txByte(0) As Byte
        ' The reply is read as echo, major, minor; bytes C4 02 05 give "2.5". A timeout gives "".
        txByte(0) = &HC4 ' Start of message to send
        Dim MajNumber, MinNumber As Byte
        CommsType = EnumCommsType.USB
        If Not (serialPort.IsOpen) Then openSerial()
        Dim counter As Integer = 0
        Try
            serialPort.Write(txByte, 0, 1)
            Thread.Sleep(200)

            Do
                Dim x1 As Byte = CByte(serialPort.ReadByte)
                MajNumber = CByte(serialPort.ReadByte)
                MinNumber = CByte(serialPort.ReadByte)
                'The boot loader looks for the &HC4 then returns 3 bytes.
                If x1 = &HC4 Then
                    Return String.Format("{0}.{1}", MajNumber, MinNumber)
                End If
                counter += 1
            Loop Until counter = 1000000 'Can be dependent on baudrate, its just a big loop with nothing in it.

        Catch ex As Exception
            Return ""
        End Try

        Return ""

    End Function

    Public Shared Function Sys_Locked_Read() As Boolean

        Try
            ' Up to 4 reads, 20 ms apart, while the value is -1.
            Dim EeVal As Single = -2 'create a different flag other than the one from real status = -1, hence use -2 for different flag
            Dim iCountEE As Integer = 0
            Do
                iCountEE += 1
                EeVal = ReadEEPROM_asFloat(EEPROM.K_SYSTEM_LOCKED)

                Console.WriteLine(String.Format("EEPROM Locked State: Attempt:{0} = {1}", iCountEE, EeVal))
                Thread.Sleep(20)
            Loop While (EeVal = -1) AndAlso (iCountEE < 4)
            ' The exception is caught below and the function falls off the end, so the result is
            ' False; a failed read, which gives 0, also reads as unlocked.
            If EeVal = -1 Then Throw New Exception
            Return Convert.ToBoolean(EeVal)


        Catch ex As Exception
        End Try


    End Function

    Public Shared Function Sys_Locked_Write(ByVal value As Boolean) As Boolean

        Dim Status As Boolean = False
        Try

            Dim float_val As Single = 0
            ' True is stored as 1 and False as 0.
            If (value = True) Then
                float_val = 1
            End If
            Status = WriteEEPROM(EEPROM.K_SYSTEM_LOCKED, float_val)
            If (Status = True) Then
                Return Status
            End If

            Dim counter As Integer = 0
            Do
                counter += 1
                Status = WriteEEPROM(EEPROM.K_SYSTEM_LOCKED, float_val)
            Loop Until (Status = True OrElse (counter > 9)) 'min 1, maximum 10 times
            If Status = False Then Throw New Exception("[SAMPLER:]Failed to correctly write the locked status")
            Return Status
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Shared Sub UnLockSystem(Optional forced As Boolean = False)

        ' Because failed reads give False, the unlock runs on an unreadable flag only when forced.
        If Sys_Locked_Read() = True Or forced Then
            UnlockFromUninitState()
        End If
    End Sub

    Private Shared Sub UnlockFromUninitState()

        ' Clears any fault before the firmware ID and unlock commands are sent.
        ClearCurrentFault()
        'get firmware ID
        Dim response = sendcommand("m", CStr(1))
        'Sends of Unlock Command '
        sendcommand("x", "")

        'This is required to ensure we read the correct response from GCC
        'Discard this response, We only need the next
        response = GetResponse()
        ' Waits 100 ms between reads while the response is EMPTY_RESPONSE, for at most 30 seconds,
        ' so a device that never replies does not hang the installer.
        Dim st As Stopwatch = New Stopwatch()
        st.Start()
        Do
            response = GetResponse()
            Thread.Sleep(100)
        Loop While response.CompletionCode = daltaRaCommon.CompletionCode.EMPTY_RESPONSE AndAlso st.ElapsedMilliseconds < 30000

    End Sub

    Public Shared Sub ClearCurrentFault()
        sendcommand("a", "")
    End Sub

End Class
