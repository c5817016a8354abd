Imports System.IO.Ports
Imports System.Windows.Forms
Imports System.Management
Imports System.Linq

Public Class SamplerSerialPort
    Public Shared Function PortExists(ByVal portName As String) As Boolean
        Dim result As Boolean = False

        Dim existingPorts As String() = SerialPort.GetPortNames()

        For i As Integer = 0 To existingPorts.Length - 1
            ' Case-insensitive, so "com3" matches "COM3".
            If existingPorts(i).ToLower = portName.ToLower Then
                result = True
                Exit For
            End If
        Next

        Return result
    End Function
    Public Shared Function GetSerialportnames() As List(Of String)
        'Get a list of serial port names.
        Return SerialPort.GetPortNames.ToList
    End Function
    Public Shared Function ExistingPortsList() As List(Of String)
        'Get a list of serial port names.
        Dim ComPortStringList As New List(Of String)
        Dim ComPortList As New List(Of String)
        Dim SerialPorts As String()
        Dim SerialDevices As List(Of ManagementBaseObject)
        Dim ConportWithDetails As List(Of Object)

        SerialPorts = SerialPort.GetPortNames()

        ' Captions come from WMI; ports it does not list are added afterwards with a generic
        ' caption.
        Using people As ManagementObjectSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_SerialPort")
            SerialDevices = people.Get.Cast(Of ManagementBaseObject).ToList

            'Join both to get a list of "COM% - USB serial port (COM%)" strings,
            ConportWithDetails = (From n In SerialPorts Join p In SerialDevices On n Equals p("DeviceID").ToString()
                            Select n & " - " & p("Caption")).ToList

            'loop around to get a list of internal com port ids e.g FROM  "COM6 - USB serial port (COM6)" to COM6
            For Each item As String In ConportWithDetails
                ComPortStringList.Add(item)
                Dim Split() As String = item.Split("-")
                ComPortList.Add(Split(0).Trim)
            Next
            Dim ComPort = String.Empty
            For serIndex As Integer = 0 To SerialPorts.Count - 1
                Dim FoundComport As Boolean = False
                For Each comname As String In ComPortList
                    If SerialPorts(serIndex) = comname Then
                        FoundComport = True
                        Exit For
                    End If
                Next
                ' Every port from GetPortNames ends up listed, WMI-described ones first, all in
                ' the "NAME - caption" form that ConnectToDaltara splits on "-".
                If FoundComport = False Then
                    'ensure that daltaRa shows up on the connection list
                    ComPortStringList.Add(String.Format("{0} - USB Serial Port ({0})", SerialPorts(serIndex)))
                End If
            Next
            Return ComPortStringList
        End Using
    End Function
End Class
