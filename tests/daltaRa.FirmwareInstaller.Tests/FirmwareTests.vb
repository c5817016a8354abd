Imports System.Reflection
Imports daltaRa.FirmwareInstaller_GUI

''' <summary>
''' LoadFirmware mode as frmFirmwareUpdate runs it on Load (DoFirmwareUpdate), against the
''' instrument stand-in, which records each erase and written block.
''' </summary>
Public Class FirmwareTests

    ''' <summary>"M erase", then "M &lt;address&gt; &lt;bytes&gt;" for each 128-byte block that holds data.</summary>
    Private Shared Function Blocks(processor As String, hexFile As String) As List(Of String)
        Dim memory As New SortedDictionary(Of Integer, Byte)
        For Each line As String In File.ReadAllLines(hexFile)
            If line.Substring(7, 2) <> "00" Then Continue For
            Dim address As Integer = Convert.ToInt32(line.Substring(3, 4), 16)
            For i As Integer = 0 To Convert.ToInt32(line.Substring(1, 2), 16) - 1
                memory(address + i) = Convert.ToByte(line.Substring(9 + 2 * i, 2), 16)
            Next
        Next
        Dim records As New List(Of String) From {processor & " erase"}
        For Each block As Integer In memory.Keys.Select(Function(a) a - a Mod 128).Distinct()
            Dim data = Enumerable.Range(block, 128).Select(Function(a) If(memory.ContainsKey(a), memory(a), CByte(&HFF))).ToArray()
            records.Add($"{processor} {block:X6} {BitConverter.ToString(data).Replace("-", "")}")
        Next
        Return records
    End Function

    <Fact>
    Public Sub LoadFirmware_WritesTheMainAndSecondaryHexFilesThroughTheBootloader()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "firmware-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim link As String = Path.Combine(folder, "COM9")
        Dim flash As String = Path.Combine(folder, "flash.txt")
        Dim instrument As Process = StandIns.Start("InstrumentStub.exe", $"--link ""{link}"" --firmware ""{flash}""")
        Try
            Global.daltaRa.FirmwareInstaller_GUI.My.MySettings.Default("DefaultSerialPort") = link
            Comms.Default_CommsType = daltaRaCommon.EnumCommsType.USB      ' as Main_Load sets it
            LoadPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Firmware")
            Dim form As New frmFirmwareUpdate
            form.LoadForm(False)

            GetType(frmFirmwareUpdate).GetMethod("DoFirmwareUpdate", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, Nothing)

            Dim expected = Blocks("M", Path.Combine(LoadPath, "daltaRa-3001-Main.hex")).Concat(Blocks("P", Path.Combine(LoadPath, "daltaRa-3002-Secondary.hex")))
            Assert.Equal(expected, File.ReadAllLines(flash))
        Finally
            Comms.closeSerial()
            StandIns.Finish(instrument)
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub CheckStatus_TakesBootloader1_10AsNewerThan1_6()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "firmware-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim link As String = Path.Combine(folder, "COM9")
        Dim instrument As Process = StandIns.Start("InstrumentStub.exe", $"--link ""{link}"" --bootloader-version 1.10")
        Try
            Global.daltaRa.FirmwareInstaller_GUI.My.MySettings.Default("DefaultSerialPort") = link
            Comms.Default_CommsType = daltaRaCommon.EnumCommsType.USB

            Assert.True(New frmFirmwareUpdate().CheckStatus())

            ' From 1.6 on each block carries its two check bytes.
            Assert.False(Comms.OldBootloaderMode)
        Finally
            Comms.closeSerial()
            StandIns.Finish(instrument)
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub SetSoftReset_TakesSecondaryFirmware1_9AsOlderThan1_19()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "firmware-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim link As String = Path.Combine(folder, "COM9")
        Dim instrument As Process = StandIns.Start("InstrumentStub.exe", $"--link ""{link}"" --p-version 1-9")
        Try
            Comms.openSerial(link)

            GetType(frmFirmwareUpdate).GetMethod("SetSoftReset", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(New frmFirmwareUpdate, Nothing)

            Assert.False(Comms.CanDoSoftReset)
        Finally
            Comms.closeSerial()
            StandIns.Finish(instrument)
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub WaitDisplay_ShowsTheWaitMessageAtTheGivenPosition()
        WaitDisplay_2(Nothing, True, "Update Firmware", "", New Drawing.Point(30, 40), Nothing, True)
        Try
            Dim notes As Windows.Forms.Form = GetType(FrmDialog).Assembly.GetType("daltaRa.FirmwareInstaller_GUI.SysTools").GetField("frmNotes", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
            Assert.Equal(New Drawing.Point(30, 40), notes.Location)
        Finally
            WaitDisplay_2(Nothing, False)
        End Try
    End Sub
End Class
