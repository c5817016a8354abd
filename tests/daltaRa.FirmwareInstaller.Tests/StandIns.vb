Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the stand-ins (stubs/UpdateServer, stubs/Instrument), which the build copies beside the tests.
''' </summary>
Friend Module StandIns
    ''' <summary>Starts a stand-in under mono and waits for its first line, which it prints once it is ready.</summary>
    Function Start(exe As String, arguments As String) As Process
        Dim info As New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe)}"" {arguments}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim standIn As Process = Process.Start(info)
        standIn.StandardOutput.ReadLine()
        Return standIn
    End Function

    Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Sub Finish(standIn As Process)
        If Not standIn.HasExited Then standIn.Kill()
        standIn.WaitForExit()
    End Sub
End Module
