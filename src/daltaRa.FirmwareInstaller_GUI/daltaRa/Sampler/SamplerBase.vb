Imports System
Imports System.IO.Ports
Imports System.CodeDom.Compiler							' TempFileCollection
Imports System.IO										' FileStream
Imports System.Threading
Imports System.Globalization							' CultureInfo
Imports Newtonsoft.Json


Namespace daltaRa.Sampler

#Region "PICboot_n"

    ''' <summary>
    ''' All state is Shared, so only one transfer can run at a time. The buffers are reallocated on
    ''' each transferringFile call.
    ''' </summary>
    Public Class picboot_n

        Private Enum WriteFileStatus
            Written
            Failed
            NotWritten
        End Enum

#Region "Fields"

        Const EEP_FILE_EXISTS As Byte = 11

        Public Shared statuswidth As Integer

        Private Shared aborted As Boolean = False

        Public Shared selectedPicInfos As New picInfos

        Private Shared minaddress As Long = 10000000
        Private Shared maxaddress As Long = 0
        Private Shared picMem() As Byte ' byte array to hold the whole microcontroller memory during the file transfer
        Private Shared picEEPROM As Byte()
        Private Shared picEEPROMchanged As Boolean()
        Private Shared picConfig As Byte()
        Private Shared picBootFlash As Byte()

        Private Shared isEEPROM As Boolean
        Private Shared isConfig As Boolean

        Private Shared writeSuccess As Integer
#End Region

#Region "Methods"
        Public Shared Function writeFile(ByVal filename As String) As Boolean

            Dim hexfilepath As String = filename
            Dim selectedFirmware_cfg As New picboot_config

            Dim selectedItem As Integer
            selectedItem = 1

            Dim fil As Boolean = False
            Dim firmwareUpdateResult As Boolean = False

            isEEPROM = False
            isConfig = False

            frmFirmwareUpdate.DownloadDetails_Holder.Visible = True
            frmFirmwareUpdate.DownloadDetails_Holder.Refresh()

            fil = True

            Console.WriteLine("Open HEX file: " + hexfilepath + vbCrLf)
            ' A missing file only beeps here. ReadAllLines below then throws
            ' FileNotFoundException.
            If (System.IO.File.Exists(Replace(hexfilepath, "\", "\\")) = False) Then
                Call Beep()
            End If

            Dim hexFileLines() As String = System.IO.File.ReadAllLines(hexfilepath)

            Dim fileChecked As Boolean = selectedFirmware_cfg.checkFile

            ' selectedItem is always 1, so the transfer always runs.
            If (selectedItem <> 0) Then
                If transferringFile(hexFileLines) = True Then
                    ' Success requires both a completed transfer and WriteFlashProg.
                    If (picboot_config.WriteFlashProg) Then
                        Console.WriteLine("Transferring HEX successfull :-)" + vbCrLf)
                        firmwareUpdateResult = True
                    End If
                Else
                    firmwareUpdateResult = False
                    MessageBox.Show(String.Format("The upgrading failed. Please turn off daltaRa application and repeat the process from the beginning ", Environment.NewLine))
                End If
            End If

            ' fil is always True at this point, so only WriteFlashProg decides. isEEPROM and
            ' isConfig were reset at the top.
            If (picboot_config.WriteFlashProg = False OrElse fil = False) Then
                If (isEEPROM = False AndAlso isConfig = False) Then
                    firmwareUpdateResult = False
                    Console.WriteLine("WARNING: Nothing was written!" + vbCrLf)
                End If
            End If

            Return firmwareUpdateResult
        End Function

        Private Shared Function transferringFile(ByVal lines As String()) As Boolean
            ' 0xFF marks an unused byte. prepareBlock skips any block in which every byte is still
            ' 0xFF.
            ReDim picMem(0 To selectedPicInfos.flashMem - 1)
            Dim i As Integer
            For i = 0 To selectedPicInfos.flashMem - 1
                picMem(i) = &HFF
            Next

            ReDim picEEPROM(0 To selectedPicInfos.eepromMem - 1)
            ReDim picEEPROMchanged(0 To selectedPicInfos.eepromMem - 1)
            For i = 0 To selectedPicInfos.eepromMem - 1
                picEEPROM(i) = &HFF
            Next
            ReDim picBootFlash(0 To 12289 - 1)
            For i = 0 To 12288 - 1
                picBootFlash(i) = &HFF
            Next

            Dim writeFileResult As WriteFileStatus

            ' The parser increments this count, so it must be zeroed before each parse.
            selectedPicInfos.totalByteInFile = 0 'this variable should be next to totalEEpromByte

            If transferHexToArray_2(lines) = False Then
                Return False
            End If

            ' configureTransfer returns False for any family other than "F", which stops the
            ' transfer before the flash is erased.
            If configureTransfer() = False Then Return False

            If eraseFlash() = False Then
                Console.WriteLine("ERROR: Erasing Flash Memory failed!!!" + vbCrLf)
                Return False
            End If

            If isConfig Then
                Call Beep()
            End If

            Dim percent As Double = 0
            Dim progress As Integer = 0


            '''''''''''''''''Transfer Firmware'''''''''''''''''''''
            If selectedPicInfos.eepromflag <> EEP_FILE_EXISTS Then
                Dim memBlock As Byte() = {0}
                frmFirmwareUpdate.pnlDownloadDetails.Text = "transferring firmware...."
                frmFirmwareUpdate.pnlDownloadDetails.Refresh()

                ' This range replaces the one from configureTransfer. The end is inclusive, so
                ' bootloaderSize must be at least blockSize or the last block indexes past picMem.
                ' For example, flashMem 524288, bootloaderSize 12288 and blockSize 256 give a last
                ' block at 512000..512255.
                selectedPicInfos.maxMemPos = selectedPicInfos.flashMem - selectedPicInfos.bootloaderSize
                selectedPicInfos.minMemPos = 0

                Console.WriteLine(String.Format("Transferring mem range {0} - {1}", selectedPicInfos.minMemPos, selectedPicInfos.maxMemPos))
                ' CInt rounds to nearest. For example, 1000 bytes / 256 = 3.9 gives 4 blocks. With
                ' a total of 0, percent becomes Infinity and is clamped to 1 below.
                Dim totalBlocks As Integer = CInt(selectedPicInfos.totalByteInFile / selectedPicInfos.blockSize) ' calculate percentage
                Dim actualBlocks As Integer = 0
                progress = 0

                ''''''''''''''''''''''' Algorithm of Estimated time & percentage ''''''''''''''''''
                Dim firmwareUpdateTime As New Stopwatch
                Dim estimatedTimeRemaining As Double
                Dim estimatedBlocksRemaining As Integer
                Dim estimatedTransferTimeRemaining As Long
                Dim lowestEstimatedTransferTimeRemaining As Long = 0
                Dim estimatedTransferTimeText As String = String.Empty
                Dim percentageText As String = String.Empty
                Dim previousWriteFileStatus As WriteFileStatus = WriteFileStatus.NotWritten
                Dim rampUpCount As Integer = 0
                Dim rampUpComplete As Boolean = False


                firmwareUpdateTime.Start()
                For i = selectedPicInfos.minMemPos To selectedPicInfos.maxMemPos Step selectedPicInfos.blockSize
                    writeFileResult = prepareBlock(i, picMem, 0)
                    If writeFileResult = WriteFileStatus.Failed Then
                        Return False ' there was an error. Writing was not succesful
                    ElseIf writeFileResult = WriteFileStatus.Written Then
                        ' Only blocks actually sent count toward progress. Skipped all-0xFF blocks
                        ' do not.
                        progress += 1
                        percent = progress / totalBlocks
                        If percent > 1 Then percent = 1

                        Dim tempTransferRate As Long
                        ' Average milliseconds per written block so far. For example, 6000 ms
                        ' after 20 blocks gives 300 ms; 80 blocks left gives 24000 ms, shown as
                        ' 00:24.
                        tempTransferRate = CLng(firmwareUpdateTime.ElapsedMilliseconds / progress)

                        estimatedBlocksRemaining = totalBlocks - progress
                        estimatedTransferTimeRemaining = tempTransferRate * estimatedBlocksRemaining

                        ' The estimate is shown only after 10 written blocks in a row each lowered
                        ' it. The first comparison against 0 always resets the count.
                        If rampUpComplete = False Then
                            If estimatedTransferTimeRemaining < lowestEstimatedTransferTimeRemaining Then
                                rampUpCount += 1
                            Else
                                rampUpCount = 0
                            End If

                            lowestEstimatedTransferTimeRemaining = estimatedTransferTimeRemaining

                            If rampUpCount = 10 Then
                                rampUpComplete = True
                            End If
                        End If

                        Dim ts As TimeSpan = TimeSpan.FromMilliseconds(estimatedTransferTimeRemaining)

                        frmFirmwareUpdate.pnlDownloadDetails.Text = String.Format("transferring firmware: {0}% complete...", Format(percent * 100, "0.0"))
                        If rampUpComplete = True Then
                            ' TimeSpan.Minutes is only the 0–59 part, so whole hours are not
                            ' shown.
                            frmFirmwareUpdate.pnlDownloadDetails.AuxText = "Estimated time remaining: " & String.Format("{0:00}:{1:00} min", ts.Minutes, ts.Seconds)
                        Else
                            frmFirmwareUpdate.pnlDownloadDetails.AuxText = "Estimating time remaining..."
                        End If

                        ' statuswidth is set by eraseFlash, which runs before this loop.
                        frmFirmwareUpdate.progressBar.Width = CInt(percent * statuswidth)
                        frmFirmwareUpdate.DownloadDetails_Holder.Update()
                    End If
                Next
                '''''''''''''''''''''''''''' UPGRADE TIME FINISHED ''''''''''''''''''''''''''''''''
            End If
            Return True

        End Function

        Private Shared Function prepareBlock(ByVal memPos As Integer, ByVal picMemFlash As Byte(), ByVal _option As Byte) As WriteFileStatus


            Dim differenceFound As Boolean = False
            Dim memBlock As Byte()

            Dim sizeMemBlock As Integer


            ' _option picks the block size and is also sent as the second header byte. Option 3 is
            ' always written. Option 2 is also written when its bytes are flagged as changed, even
            ' if they are 0xFF.
            If _option = 2 Then 'eeprom
                sizeMemBlock = selectedPicInfos.dividerHexToMemory ' so, for the eeprom this is also 4 bytes
                Dim totalByteOrTotalEeepromByte = selectedPicInfos.totalEepromByteInFile
            ElseIf _option = 3 Then ' config
                sizeMemBlock = selectedPicInfos.configSize
                Dim totalByteOrTotalEeepromByte = picConfig.Length

                differenceFound = True
            ElseIf _option = 1 Then
                sizeMemBlock = 16
                Dim totalByteOrTotalEeepromByte = selectedPicInfos.totalBootByteInFile
            Else ' normal firmware memory transfer
                sizeMemBlock = selectedPicInfos.blockSize
                Dim TotalByteOrTotalEeepromByte = selectedPicInfos.totalByteInFile
            End If

            ' A fresh block filled with 0xFF is built on every call. picMemFlash must hold indexes
            ' up to memPos + sizeMemBlock - 1.
            ReDim memBlock(0 To sizeMemBlock - 1) ' erase memBlock every single time we want to transfer a new block
            Dim i As Integer
            For i = 0 To sizeMemBlock - 1
                memBlock(i) = &HFF
            Next

            '++++ - memblock defines how many bytes will be transferred
            '++++ - memPos defines where the data block should be begin (downloading)

            For i = 0 To sizeMemBlock - 1 ' fill the memblock with the memory from memory (picMem(i))
                If picMemFlash(memPos + i) <> &HFF Then
                    memBlock(i) = picMemFlash(memPos + i)
                    differenceFound = True
                End If
                If _option = 2 AndAlso picEEPROMchanged(memPos + i) Then
                    differenceFound = True
                End If
            Next

            ' A block is sent only when it holds at least one non-0xFF byte or option 2/3 forced
            ' it. NotWritten is not a failure.
            If differenceFound = True Then
                If writeMem(memPos, memBlock, _option) = False Then
                    Console.WriteLine("Firmware update failed at memory position {0}", memPos, memBlock(1), _option)
                    Return WriteFileStatus.Failed
                End If
            Else
                Return WriteFileStatus.NotWritten ' it's not written because it was not different at all
            End If


            Return WriteFileStatus.Written ' it was written because successful

        End Function

        Private Shared Function writeMem(ByVal memPos As Integer, ByVal memBlock As Byte(), ByVal _option As Byte) As Boolean


            ' CByte throws OverflowException for a block longer than 255 bytes, so every block
            ' size used here must stay at or below 255.
            Dim memblocklength As Byte = CByte(memBlock.Length)
            Dim dataToSample_Send(1) As Byte 'CrcValue and MagicByte
            Dim crcOutput As Integer = 0
            Dim dataFromSample(4) As Byte
            Dim crcInput As Byte = 0
            ' The device address is memPos / dividerHexToMemory, sent as three bytes from high to
            ' low. For example, 0x012345 with divider 1 gives 0x01, 0x23, 0x45.
            Dim addressBit2 As Byte = CByte(CLng(memPos / CDbl(selectedPicInfos.dividerHexToMemory)) >> 16 And &HFF)
            Dim addressBit1 As Byte = CByte(CLng(memPos / CDbl(selectedPicInfos.dividerHexToMemory)) >> 8 And &HFF)
            Dim addressBit0 As Byte = CByte(CLng(memPos / CDbl(selectedPicInfos.dividerHexToMemory)) And &HFF)
            Dim crcFailed As Integer = 0
            Dim rbyte As Byte

            ' The abort flag is checked once per block, not on each CRC retry.
            If aborted Then Return False

            Dim dataToSample_Rec(1) As String

' A retry resends the five header bytes and the whole block. crcFailed survives retries, so a
' block gets at most four attempts before False is returned.
TryAgain:
            dataFromSample(0) = CByte(memblocklength)
            dataFromSample(1) = _option
            dataFromSample(2) = addressBit2
            dataFromSample(3) = addressBit1
            dataFromSample(4) = addressBit0
            If addressBit2 = &H7 Then
                Call Beep()
            End If
            For i As Integer = 0 To 4
                Comms.serialPort.Write(dataFromSample, i, 1)
            Next

            ' calculate and store the CRC for the initial data

            dataToSample_Send(0) = 0
            crcOutput = 0
            crcInput = 0

            ' Running checksum over the block: every third byte (i = 0, 3, 6, ...) is subtracted
            ' and the others are added. For example, bytes 10, 20, 30, 40 give -10 + 20 + 30 - 40
            ' = 0.
            For i As Integer = 0 To memblocklength - 1
                If (i Mod 3 = 0) Then
                    crcOutput = CInt(crcOutput - memBlock(i))
                Else
                    crcOutput = CInt(crcOutput + memBlock(i))
                End If
                If crcFailed > 1 Then
                    Call Beep()
                End If
                Comms.serialPort.Write(memBlock, i, 1)
                ' Each data byte, and each checksum byte after it, is followed by a 400 µs wait.
                ' The five header bytes are written back to back.
                uS_Sleep(400)
            Next

            If Comms.OldBootloaderMode = False Then
                ' Both checksum bytes are sent negated. For example, crcOutput = 0x0123 gives a
                ' high byte of 0x01, sent as 0xFF, and a low byte sent as (-0x123 And &HFF) =
                ' 0xDD.
                dataToSample_Send(1) = CByte((crcOutput >> 8) And &HFF)
                dataToSample_Send(1) = CByte((-dataToSample_Send(1)) And &HFF)
                dataToSample_Send(0) = CByte((-crcOutput) And &HFF)

                Comms.serialPort.Write(dataToSample_Send, 0, 1)
                uS_Sleep(400)
                Comms.serialPort.Write(dataToSample_Send, 1, 1)
                uS_Sleep(400)

            Else
                dataToSample_Send(0) = &H1
                Comms.serialPort.Write(dataToSample_Send, 0, 1)
            End If

            Try
                If Comms.OldBootloaderMode = False Then
                    Console.WriteLine(String.Format("OUT:   {0}   {1}   {2}", dataToSample_Send(0).ToString, dataToSample_Send(1).ToString, crcOutput.ToString))

                    dataToSample_Rec(0) = CByte(Comms.serialPort.ReadByte())
                    uS_Sleep(400)
                    dataToSample_Rec(1) = CByte(Comms.serialPort.ReadByte())
                    uS_Sleep(400)
                End If
                rbyte = CByte(Comms.serialPort.ReadByte())
                Console.WriteLine(String.Format("REPLY: {0}   {1}   {2}", dataToSample_Rec(0), dataToSample_Rec(1), rbyte))

                ' AndAlso binds tighter than OrElse, so the "not N" test applies only to the
                ' letter range. Any digit or any uppercase letter other than N counts as success.
                If ((rbyte >= Asc("0") AndAlso rbyte <= Asc("9")) OrElse
                     (rbyte >= Asc("A") AndAlso rbyte <= Asc("Z")) AndAlso Not (rbyte = Asc("N"))) Then
                    ' OK
                ElseIf rbyte = Asc("N") Then
                    ' crc failed
                    Console.WriteLine("      CRC Failed at memory position: 0x" & memPos.ToString("X4") & vbCrLf)
                    crcFailed += 1
                    If crcFailed > 3 Then ' this was changed to 3 after we saw that this number was enough every time - be carefull!
                        Return False
                    Else
                        GoTo TryAgain ' There is one more chance which our algorithm allows
                    End If

                Else
                    ' unknown answer - this should not happen
                    Console.WriteLine("      Unknown answer" + vbCrLf)
                    Return False
                End If
            Catch ex As Exception
                If (_option = 3) Then   '3 is for the configuration bytes!
                    'bootloader is destroyed
                    Console.WriteLine("      No CRC received. The bootloader must be destroyed by the new configuration bytes, but your application will work as expected." + vbCrLf)
                    Return False
                Else
                    ' no answer to a valid command - return to the main dialog to terminate the application
                    Console.WriteLine("      no answer" + vbCrLf)
                    Return False
                End If
            End Try

            Return True
        End Function

        Private Shared Sub uS_Sleep(ByVal microSeconds As Integer)
            'Note that Sleep(1) takes a thread sleep time of about 10 to 50 ms. 
            'This is way too long for our reading and tolerance fuction, giving us a tolerance of 500  -250 uS.
            Dim s As New Stopwatch  ' a stopwatch, counts from time of creation or start
            Dim resolution As Boolean = Stopwatch.IsHighResolution

            ' Frequency / 1e6 is the number of ticks per microsecond. For example, at 10 MHz, 400
            ' µs waits until more than 4000 ticks have passed.
            Dim microSecondsPerTick As Single = CSng(Stopwatch.Frequency / 1000000.0)
            s.Start()
            ' This is a busy spin, so the calling thread stays occupied for the whole wait.
            Do
            Loop Until s.ElapsedTicks > CInt(microSecondsPerTick * microSeconds)
            s = Nothing
        End Sub

        Private Shared Function transferHexToArray_2(ByVal lines As String()) As Boolean
            Dim hexConfigAddress As Integer
            Dim microcontrollerAddress As Integer
            Dim AddressTransfer As Integer = 0

            Dim numberOfDataBytesInThisLine As Integer = 0
            Dim checksumFile As Byte
            Dim P_regionsFound As Boolean = False 'ok
            Dim firstLine As Boolean = True
            Dim bootFlash As Boolean = False
            Dim configBits As Boolean = False
            Dim default_F_Config() As Byte = {&HC0, &HBF, &H1A, &H3C, &H10, &H0, &H5A, &H27, _
                                              &H8, &H0, &H40, &H3, &H0, &H0, &H0, &H0}
            Dim line As String
            Dim lineSector As String
            Dim hexByte As Byte = 0
            Dim recordType As Integer = 0
            Dim checksumField As Integer = 0


            For Each line In lines
                Dim StopwatchLINE = Stopwatch.StartNew()
                checksumField = 0
                checksumFile = 0
                If aborted Then
                    Return False
                End If

                ' An empty line gives an empty lineSector and is skipped.
                lineSector = If(line.Length > 0, line.Substring(0, 1).Trim, "")

                If lineSector = ":" Then


                    ' Intel HEX fields: ':' at 0, byte count at 1–2, address at 3–6, record type
                    ' at 7–8, data from 9, and the checksum in the last two characters.
                    microcontrollerAddress = Convert.ToInt32(line.Substring(3, 4).Trim, 16)
                    recordType = Convert.ToInt32(line.Substring(7, 2).Trim, 16)

                    If recordType = 0 Then ' handling only records type 0
                        If firstLine OrElse bootFlash Then


                            numberOfDataBytesInThisLine = Convert.ToInt32(line.Substring(1, 2).Trim, 16)
                            ' The minimum length is 11 + 2n. For example, 16 data bytes need 43
                            ' characters. A short line fails the whole load.
                            If Len(line) < 11 + 2 * numberOfDataBytesInThisLine Then
                                Return False
                            End If
                            checksumFile = Convert.ToByte(line.Substring((Len(line) - 2), 2).Trim, 16)

                            ' Adds the count, both address bytes and the type byte (positions 1,
                            ' 3, 5, 7) to the checksum.
                            For i = 1 To 8 Step 2
                                hexByte = Convert.ToByte(line.Substring(i, 2).Trim, 16)
                                checksumField += hexByte
                            Next

                            For Memory_Pointer = 9 To 9 + 2 * (numberOfDataBytesInThisLine) - 1 Step 2
                                hexByte = Convert.ToByte(line.Substring(Memory_Pointer, 2).Trim, 16)
                                checksumField += hexByte
                                If firstLine Then
                                    ' F_Sector bytes at absolute addresses 24576..24591 are also
                                    ' copied into the 16 bytes just below the bootloader area. For
                                    ' example, flashMem 524288 and bootloaderSize 12288 give
                                    ' 511984..511999. This happens only until B_Sector data has
                                    ' set configBits.
                                    If AddressTransfer + microcontrollerAddress >= 24576 AndAlso AddressTransfer + microcontrollerAddress < 24592 AndAlso selectedPicInfos.family = "F" AndAlso configBits = False Then 'B_Sector
                                        hexConfigAddress = AddressTransfer + microcontrollerAddress - 24576 + selectedPicInfos.flashMem - (selectedPicInfos.bootloaderSize + 16) 'so, this is the actual address in Flash for the F_sector. 
                                        If Not isInRange(picMem, hexConfigAddress) Then Return False
                                        picMem(hexConfigAddress) = hexByte
                                    End If

                                    ' With an EEPROM file flagged, bytes are not stored but are
                                    ' still counted.
                                    If selectedPicInfos.eepromflag <> EEP_FILE_EXISTS Then

                                        If Not isInRange(picMem, AddressTransfer + microcontrollerAddress) Then Return False
                                        picMem(AddressTransfer + microcontrollerAddress) = Convert.ToByte(line.Substring(Memory_Pointer, 2).Trim, 16)

                                    End If

                                    selectedPicInfos.totalByteInFile += 1
                                End If

                                If (bootFlash) Then

                                    ' B_Sector offsets 0–15 take the same 16 slots as the copy
                                    ' above. configBits then stops F_Sector lines from overwriting
                                    ' them. These bytes are counted twice in totalByteInFile.
                                    If (AddressTransfer + microcontrollerAddress) < 16 Then

                                        If Not isInRange(picMem, AddressTransfer + microcontrollerAddress + selectedPicInfos.flashMem - (selectedPicInfos.bootloaderSize + 16)) Then Return False
                                        picMem(AddressTransfer + microcontrollerAddress + selectedPicInfos.flashMem - (selectedPicInfos.bootloaderSize + 16)) = Convert.ToByte(line.Substring(Memory_Pointer, 2).Trim, 16)
                                        configBits = True

                                        selectedPicInfos.totalByteInFile += 1
                                    End If

                                    If Not isInRange(picBootFlash, AddressTransfer + microcontrollerAddress) Then Return False
                                    picBootFlash(AddressTransfer + microcontrollerAddress) = Convert.ToByte(line.Substring(Memory_Pointer, 2).Trim, 16)

                                    selectedPicInfos.totalByteInFile += 1


                                End If


                                ' Advances once per data byte, so consecutive bytes land at
                                ' consecutive addresses.
                                microcontrollerAddress += 1 ' simple counter for checksum calculation and config check ' address in PIC
                            Next

                            P_regionsFound = True
                            GoTo checksumBytes
                        End If
                    End If

                    ' firstLine starts True, so data lines before any type-4 record go to F_Sector
                    ' with base 0. Values 1D00..1DFF become (low byte << 16). For example, 1D04
                    ' gives 0x040000.
                    If recordType = 4 Then ' this means high bits address calculating (microcontrollerAddress is 0000, AddressTransfer much be different from 0000
                        AddressTransfer = CInt(Convert.ToInt32(line.Substring(9, 4).Trim, 16))
                        If AddressTransfer >= &H1D00 AndAlso AddressTransfer < &H1E00 Then ' this is region F_Sector 1D00 - 1DFF
                            firstLine = True
                            bootFlash = False
                            AddressTransfer = (AddressTransfer And &HFF) << 16
                        End If
                        ' B_Sector addresses are stored relative to 0 in picBootFlash.
                        If AddressTransfer = &H1FC0 Then ' this is region B_Sector
                            firstLine = False
                            bootFlash = True
                            AddressTransfer = &H0
                        End If
                    End If
                End If

checksumBytes:
                ' Intel HEX checksum: the two's complement of the byte sum. For example, a sum of
                ' 0x1F3 gives (-0x1F3 And &HFF) = 0x0D. Lines that are not stored data keep both
                ' values at 0 and pass. A mismatch shows a dialog and fails the load.
                If CByte(-checksumField And &HFF) <> checksumFile Then
                    FrmDialog.DisplayMessage(String.Format("Preliminary checksum validation failed at address {0}", hexConfigAddress), "OK", Nothing, "")
                    Return False
                End If

            Next

            ' True only if at least one data record was stored in F_Sector or B_Sector.
            Return P_regionsFound
        End Function

        Private Shared Function isInRange(ByVal buffer As Byte(), ByVal index As Integer) As Boolean
            Return index >= 0 AndAlso index < buffer.Length
        End Function

        Private Shared Function configureTransfer() As Boolean
            If selectedPicInfos.family = "F" Then

                selectedPicInfos.dividerHexToMemory = 1
                If maxaddress > 0 Then
                    selectedPicInfos.maxMemPos = CInt(maxaddress)
                Else
                    selectedPicInfos.maxMemPos = CInt(selectedPicInfos.flashMem) - CInt(selectedPicInfos.bootloaderSize)
                End If

                ' 10000000 and 0 are the "not set" values of minaddress and maxaddress.
                If minaddress < 10000000 Then
                    selectedPicInfos.minMemPos = CInt(minaddress)
                Else
                    selectedPicInfos.minMemPos = CInt(0)
                End If

                Return True

            End If
        End Function

        Private Shared Function eraseFlash() As Boolean

            Console.WriteLine("Start with errasing   1-----------")

            'if config we erase the config block (incdicated by the K value)
            Dim readToVerify As Integer
            Dim readVerifyN As Byte
            Dim countBytes As Byte = 0
            Dim commandByte(0) As Byte
            Dim returnVerify As Byte
            ' isConfig selects a config erase; otherwise the full erase command is sent.
            If isConfig Then
                commandByte(0) = Asc("C")
            Else
                commandByte(0) = Asc("E") ' erase
            End If

            If Comms.serialPort.IsOpen = False Then
                Comms.openSerial("")
            End If

            If Comms.serialPort.IsOpen = False Then
                Return False ' or throw an exception... you have no connection
            End If

            Comms.serialPort.Write(commandByte, 0, 1)

            'the bootloader echoes the command...
            statuswidth = frmFirmwareUpdate.progressBar_Holder.Width
            Try
                Thread.Sleep(10) ' we want to make sure that the data received is completly arrived
                ' The first echoed byte is the number of progress bytes that follow. A value of 0
                ' makes the width Infinity, CInt throws, and the result is False.
                returnVerify = CByte(Comms.serialPort.ReadByte)
                readVerifyN = CByte(Comms.serialPort.ReadByte)
                While readVerifyN <> 75
                    countBytes += 1
                    ' countBytes is a Byte and overflows past 255. The loop returns once it equals
                    ' returnVerify.
                    frmFirmwareUpdate.progressBar.Width = CInt(countBytes / returnVerify * statuswidth)
                    frmFirmwareUpdate.progressBar.Refresh()

                    'This is a temporal secure method. The PicBoot seems to lose synchronisation
                    'in the second firmware update when the Flash is erasing.
                    If countBytes = returnVerify Then Return True
                    readVerifyN = CByte(Comms.serialPort.ReadByte)
                End While

                Return True
            Catch
                Return False
            Finally
                ' This runs after both returns and reads one more byte. A timeout here is
                ' ignored, so the return value stands.
                Try
                    readToVerify = Comms.serialPort.ReadByte
                Catch
                End Try
            End Try

        End Function

        Private Function checkHex(ByVal lines As String()) As Boolean

            Dim checksumCalc As Integer = 0

            Dim endOfLine As Integer = 0

            Dim numberOfDataBytesInThisLine As Integer = 0

            Dim PIC32Bootloader As String = "INX8M"
            Dim architecture As String = "PIC16F"

            Dim configBits As String = ""
            Dim bootFlash As Boolean = False

            Dim linePICMem As Integer = 0
            Dim LineRecordType As Integer = 0
            Dim blocks As Integer = 0
            Dim lineChecksum As Integer = 0


            ' Families ordered before "A" skip verification and return True.
            If String.Compare(selectedPicInfos.family, "A") >= 0 Then
                For Each line In lines


                    ' End-of-file records are skipped, ';' lines are accepted, and any other line
                    ' not starting with ':' rejects the file.
                    If Not line.ToUpper.Contains(":00000001FF") Then

                        If line.Substring(0, 1).Trim = ":" Then
                            If line.ToUpper.Contains(":020000040000FA") Then
                                endOfLine -= 2
                            End If

                            numberOfDataBytesInThisLine = Convert.ToInt32(line.Substring(1, 2).Trim, 16)
                            endOfLine += numberOfDataBytesInThisLine
                            linePICMem = Convert.ToInt32(line.Substring(3, 4).Trim, 16)

                            ' establish if there are config bytes
                            If linePICMem = &H400E AndAlso architecture = "PIC16F" Then
                                configBits = " + cfg" 'for manual adding of EOI
                            End If
                            LineRecordType = Convert.ToInt32(line.Substring(7, 2).Trim, 16)
                            lineChecksum = Convert.ToInt32(line.Substring(9 + (2 * numberOfDataBytesInThisLine), 2).Trim, 16)

                            checksumCalc = numberOfDataBytesInThisLine + Convert.ToInt32(line.Substring(3, 2).Trim, 16) + Convert.ToInt32(line.Substring(5, 2).Trim, 16) + LineRecordType

                            If LineRecordType = 0 Then

                                If linePICMem >= &H2FF0 Then
                                    'last f sector line
                                    If bootFlash Then
                                        configBits = " + cfg"
                                    End If
                                End If
                                bootFlash = False
                                For i = 9 To 9 + (2 * numberOfDataBytesInThisLine) - 1 Step 4
                                    checksumCalc += CInt(Convert.ToInt32(line.Substring(i, 2).Trim, 16) + Convert.ToInt32(line.Substring(i + 2, 2).Trim, 16))
                                    linePICMem = CInt(Convert.ToInt32(line.Substring(i, 4).Trim, 16))
                                Next
                                checksumCalc = (1 + (Not checksumCalc)) And 255
                            ElseIf LineRecordType = 2 AndAlso PIC32Bootloader <> "INX32M" Then
                                'device is not really a PIC32
                                PIC32Bootloader = "INX16M"
                            ElseIf LineRecordType = 3 OrElse LineRecordType = 4 Then
                                'jump line, an additional checksum can be calculated
                                PIC32Bootloader = "INX32M"
                                If line.ToUpper.Contains(":020000040030CA") Then
                                    configBits += " + cfg"
                                End If
                                If line.ToUpper.Contains(":020000040020DA") Then
                                    configBits += " + userID"
                                End If
                                If line.ToUpper.Contains(":020000041D00DD") Then 'PIC32
                                    architecture = "PIC32"
                                End If
                                If line.ToUpper.Contains(":020000041FC01B") Then 'PIC32 Trampoline
                                    architecture = "PIC32"
                                    bootFlash = True
                                End If
                            End If
                            blocks += 1
                        ElseIf line.Substring(0, 1).Trim = ";" Then
                            ' comment line
                        Else
                            Return False
                        End If
                    End If
                Next

                If selectedPicInfos.family = "F" Then
                    Console.WriteLine("Hex file verified, OK" + vbCrLf)
                    Return True
                Else
                    Return True
                End If
            Else
                ' for the moment not verifying ATMEGA hexfile
                Console.WriteLine("Warning: AVR and NXP Hex files not verified for the moment." + vbCrLf)
                Return True
            End If
        End Function

        Public Shared Function Set_Pic_For_Download(ByVal nbTries As Integer, ByVal verbose As Boolean) As Boolean

            Dim dataToSample(1) As Byte
            Dim readToVerify As Integer
            Dim foundVersion As Integer
            Dim verifyInitConnection As Boolean = False
            Dim picComReady As Boolean = False
            Dim nbTry As Integer = 0

            If Not Comms.serialPort.IsOpen Then
                If Not Comms.openSerial("") Then
                    Return False
                End If
            End If


            While (nbTry < nbTries) AndAlso Not verifyInitConnection

                Dim StopwatchPOST = Stopwatch.StartNew()
                nbTry += 1
                ' Stale bytes would otherwise be read as the two-byte reply.
                Comms.serialPort.DiscardInBuffer() ' need to clear the previous garbage

                ' try to connect
                dataToSample(0) = &HC1

                Comms.serialPort.Write(dataToSample, 0, 1)

                Try
                    ' the answer comes in two bytes
                    dataToSample(0) = CByte(Comms.serialPort.ReadByte)
                    dataToSample(1) = CByte(Comms.serialPort.ReadByte)

                    ' Any two bytes end the retry loop, whatever their value.
                    verifyInitConnection = True ' we read two bytes... that's good
                    If dataToSample(1) = Asc("K") Then
                        foundVersion = CInt(dataToSample(0))
                    End If

                    ' Readiness depends on the second reply byte being "K".
                    If dataToSample(1) = Asc("K") Then
                        picComReady = True
                        verifyInitConnection = True
                    End If

                Catch
                    ' Only verbose mode pauses between tries.
                    If verbose Then
                        Console.WriteLine("  ++ no answer..." + vbCrLf)
                        Thread.Sleep(100)
                    End If
                End Try
            End While

            ' writeSuccess mirrors the return value as 1 or 0.
            If picComReady Then
                writeSuccess = 1
            Else
                writeSuccess = 0
            End If

            Return picComReady
        End Function
#End Region

    End Class
#End Region ' PICboot_n


End Namespace


Namespace daltaRa.Sampler


    Public Class SamplerBase
        Implements IDisposable
#Region " Fields "
        ''' <summary>
        ''' Catagory name used to group the related properties in the property grid control.
        ''' </summary>
        ''' <remarks></remarks>
        Public Const K_CATEGORY_COMMS As String = "Serial Port"
        Protected m_currentCommand As String = Nothing
        Protected m_doingInit As Boolean = False
        Protected m_doingPartialInit As Boolean = False
        Protected m_serialPort As SamplerSerialPort = Nothing
        ''' <summary>
        ''' Last error code
        ''' </summary>
        Private mLastError As daltaRaCommon.CompletionCode = daltaRaCommon.CompletionCode.SUCCESS
        Private m_responsePollTime As Integer = 200 ' milliseconds
        Private m_syncRoot As Object = New Object
        Private m_timeout As Integer = 1000
#End Region ' Fields

        ''' <summary>
        ''' counter to detect if we missed reconnect events.
        ''' </summary>
        Public ReconnectCounter As Integer = 0
        ''' <summary>
        ''' If we do not reconnect imediately raise a trouble tshooting error.
        ''' </summary>
        Private ReconnectTimer As Stopwatch = New Stopwatch

        Protected m_sendingCommand As Boolean = False
        Protected m_gettingStatus As Boolean = False

        ''' <summary>
        ''' Dispose of this sampler object.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Dispose() Implements System.IDisposable.Dispose

        End Sub

    End Class ' SamplerBase


End Namespace
