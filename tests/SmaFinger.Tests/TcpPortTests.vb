Imports System.Net
Imports System.Net.Sockets
Imports CYTEREN.IO
Imports CYTEREN.NCF
Imports Xunit

''' <summary>
''' Tests that the port classes work over TCP when the port name has the form TCP:host:port. Each
''' test opens its own loopback listener on a port the OS picks, so tests don't clash. Listen adds a
''' background thread that plays the device: it feeds received bytes into a GNetPlusPackage and
''' replies each time GNetPlusAppend reports a frame. The tests check a query round trip with the
''' order of monitor events, the receive buffer's cap, and the order of port names from enumeration.
''' </summary>
Public Class TcpPortTests
    ''' <summary>
    ''' A listener on a free loopback port that answers each frame with an ACK carrying the
    ''' request's data reversed.
    ''' </summary>
    Private Shared Function Listen() As TcpListener
        ' Port 0 makes the OS choose a free port, which callers read back from LocalEndpoint.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim oThread As New Threading.Thread(
            Sub()
                ' Only one client is accepted, and the loop ends when that client closes and
                ' ReadByte returns -1.
                Using oClient = oListener.AcceptTcpClient(), oStream = oClient.GetStream()
                    Dim oPkg As New GNetPlusPackage
                    Dim iByte As Integer = oStream.ReadByte()
                    Do While iByte >= 0
                        If oPkg.GNetPlusAppend(CByte(iByte)) Then
                            ' The reply reuses the request's address, and its reversed data lets
                            ' the test tell the answer from an echo.
                            Dim bReply = FeedPort.Frame(oPkg.Address, &H6, oPkg.Datas.Reverse().ToArray())
                            oStream.Write(bReply, 0, bReply.Length)
                            ' Resetting the package makes the next frame parse from an empty
                            ' state.
                            oPkg.ClearPackage()
                        End If
                        iByte = oStream.ReadByte()
                    Loop
                End Using
            End Sub)
        ' As a background thread, a blocked accept or read can't keep the test process alive.
        oThread.IsBackground = True
        oThread.Start()
        Return oListener
    End Function

    <Fact>
    Public Sub Query_GoesOverTcpWithMonitorEventsInOrder()
        Dim oListener = Listen()
        Dim oDevice As New GNetPlus
        Dim szEvents As New List(Of String)
        ' Each event is logged as name and hex bytes, such as "ComPortOpen:01", so the order can
        ' be asserted as one list.
        AddHandler oDevice.OnMonitor, Sub(ByRef s As ISerialPort, e As ISerialPort.CommMonitorEventConstants, ByRef b() As Byte) szEvents.Add(e.ToString() & ":" & BitConverter.ToString(b))
        oDevice.IsMonitorIO = True
        oDevice.PortName = "TCP:127.0.0.1:" & CType(oListener.LocalEndpoint, IPEndPoint).Port
        oDevice.PortOpen = True
        Assert.True(oDevice.PortOpen)

        ' The request carries data 1,2,3, so the listener's reply holds 3,2,1.
        Assert.True(oDevice.Query(&H30, New Byte() {1, 2, 3}))
        Dim bValue() As Byte = Nothing
        oDevice.GetReplyValue(bValue)
        Assert.Equal(New Byte() {3, 2, 1}, bValue)

        oDevice.PortOpen = False
        ' This query on the closed port must fail with the port-close error and log no event.
        Assert.False(oDevice.Query(&H30))
        Assert.Equal(GNetPlusProtocol.GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE, CType(oDevice.GNetErrorCode(), GNetPlusProtocol.GNetErrorConstants))
        ' The request and answer frames use address 0, and closing logs two events after the
        ' answer.
        Assert.Equal({"ComPortOpen:01", "ComRequest:" & BitConverter.ToString(FeedPort.Frame(0, &H30, 1, 2, 3)),
                      "ComAnswer:" & BitConverter.ToString(FeedPort.Frame(0, &H6, 3, 2, 1)),
                      "ComPortClosing:00", "ComPortClose:01"}, szEvents)
        oListener.Stop()
    End Sub

    <Fact>
    Public Sub PlainBytes_WaitInTheBufferUpToItsCap()
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim oPort As New WinCommPort
        oPort.PortName = "TCP:127.0.0.1:" & CType(oListener.LocalEndpoint, IPEndPoint).Port
        oPort.PortOpen = True
        Using oClient = oListener.AcceptTcpClient(), oStream = oClient.GetStream()
            oStream.Write({&H41, &H42, &H43, &H44}, 0, 4)
            Dim oWatch = Diagnostics.Stopwatch.StartNew()
            ' Polls for up to 5 seconds while pumping the message loop, until all four bytes have
            ' arrived.
            Do Until oPort.InBufferCount = 4 OrElse oWatch.ElapsedMilliseconds > 5000
                Windows.Forms.Application.DoEvents()
            Loop
            ' A cap lowered under the pending bytes keeps them and drops what comes after.
            oPort.InBufferLen = 2
            oStream.Write({&H45}, 0, 1)
            oWatch.Restart()
            ' A fixed wait is used because the test expects nothing more to arrive, so there is no
            ' count to poll for.
            Do Until oWatch.ElapsedMilliseconds > 500
                Windows.Forms.Application.DoEvents()
            Loop
            ' The four bytes already held are kept even though the cap is now 2, and the later
            ' byte is dropped.
            Assert.Equal(New Byte() {&H41, &H42, &H43, &H44}, oPort.RxBuffer)
        End Using
        oPort.PortOpen = False
        oListener.Stop()
    End Sub

    <Fact>
    Public Sub Enumeration_ListsTheConfiguredTcpPortsAfterTheComPorts()
        Dim szPorts = New GNetPlus().EnumCommPortEx()
        ' Both TCP names must come last, and every earlier entry must start with COM.
        Assert.Equal({"TCP:127.0.0.1:47011", "TCP:127.0.0.1:47012"}, szPorts.Skip(szPorts.Length - 2))
        Assert.All(szPorts.Take(szPorts.Length - 2), Sub(p) Assert.StartsWith("COM", p))
    End Sub
End Class
