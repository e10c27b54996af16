Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts a device stand-in from stubs/ on a free loopback port, and stops it again.
''' </summary>
Public Class DeviceStandIn
    Implements IDisposable

    Private ReadOnly m_oProcess As Process
    Public ReadOnly PortName As String
    ''' <summary>
    ''' What the stand-in printed, a line an entry.
    ''' </summary>
    Public ReadOnly Output As New Concurrent.ConcurrentQueue(Of String)

    Public Sub New(ByVal szProgram As String, ByVal szArguments As String, Optional ByVal iPort As Integer = 0)
        If iPort = 0 Then
            Dim oProbe As New TcpListener(IPAddress.Loopback, 0)
            oProbe.Start()
            iPort = CType(oProbe.LocalEndpoint, IPEndPoint).Port
            oProbe.Stop()
        End If
        Dim szExe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, szProgram & ".exe")
        Dim oStart As New ProcessStartInfo("mono", """" & szExe & """ --port " & iPort & " " & szArguments) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        m_oProcess = Process.Start(oStart)
        AddHandler m_oProcess.OutputDataReceived, Sub(o, e) If e.Data IsNot Nothing Then Output.Enqueue(e.Data)
        m_oProcess.BeginOutputReadLine()
        Dim oStarted = Stopwatch.StartNew()
        Do While Output.IsEmpty AndAlso oStarted.ElapsedMilliseconds < 20000
            Threading.Thread.Sleep(20)
        Loop
        PortName = "TCP:127.0.0.1:" & iPort
    End Sub

    ''' <summary>
    ''' A line on the stand-in's standard input, such as "finger bob".
    ''' </summary>
    Public Sub Say(ByVal szLine As String)
        m_oProcess.StandardInput.WriteLine(szLine)
        m_oProcess.StandardInput.Flush()
        Threading.Thread.Sleep(100)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_oProcess.HasExited Then m_oProcess.Kill()
    End Sub
End Class
