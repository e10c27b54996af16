' Serves as the base for the platform comm port classes, driving either a
' System.IO.Ports.SerialPort or, when the port name reads TCP:host:port, a TcpClient through one
' set of members. Incoming data from the SerialPort's DataReceived event or from the TCP reader
' thread is reported through PostEvent. When doCommAnalyze is given comEvReceive, it takes every
' pending byte, shows the bytes to OnMonitor and the GNetPlusBufferReceiver, adds them to
' m_bRxBuffer up to the InBufferLen cap and raises OnComm. Output writes to whichever link is
' open, PortOpen opens or closes that link, and Settings maps text onto the SerialPort. NumOfPorts
' fills the shared port arrays that the EnumCommPort functions index into.
#If GNETPLUS_PROFESSIONAL_EDITION = "True" Then

Imports System.Text
Imports System.Threading
Imports System.ComponentModel


Partial Public MustInherit Class clsCommPort
    Implements CYTEREN.IO.ISerialPort

    ''' <summary>
    ''' Holds the serial settings and the port name even while a TCP link is in use; PortOpen reads
    ''' the name from here to decide whether to use TCP.
    ''' </summary>
    Protected WithEvents m_oSerialPort As System.IO.Ports.SerialPort
        ''' <summary>
        ''' SerialPort raises this on its own thread. The event only posts comEvReceive; the bytes
        ''' themselves are read later in doCommAnalyze.
        ''' </summary>
        Private Sub m_oSerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles m_oSerialPort.DataReceived
            Call PostEvent(ICommunicationPort.CommEventConstants.comEvReceive)
        End Sub

        ''' <summary>
        ''' Only TXFull is passed on, as comEventTxFull. Frame, Overrun, RXOver and RXParity match
        ''' empty cases and raise nothing.
        ''' </summary>
        Private Sub m_oSerialPort_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles m_oSerialPort.ErrorReceived
            Select Case e.EventType
                Case System.IO.Ports.SerialError.Frame
                Case System.IO.Ports.SerialError.Overrun
                Case System.IO.Ports.SerialError.RXOver
                Case System.IO.Ports.SerialError.RXParity
                Case System.IO.Ports.SerialError.TXFull
                    Call PostEvent(ICommunicationPort.CommEventConstants.comEventTxFull)
            End Select


        End Sub

        ''' <summary>
        ''' CD, CTS and DSR changes post their events, and the line states themselves are read live
        ''' through the Holding properties. Break changes are matched and ignored.
        ''' </summary>
        Private Sub m_oSerialPort_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles m_oSerialPort.PinChanged
            Select Case e.EventType
                Case System.IO.Ports.SerialPinChange.Break
                Case System.IO.Ports.SerialPinChange.CDChanged
                    Call PostEvent(ICommunicationPort.CommEventConstants.comEvCD)
                Case System.IO.Ports.SerialPinChange.CtsChanged
                    Call PostEvent(ICommunicationPort.CommEventConstants.comEvCTS)
                Case System.IO.Ports.SerialPinChange.DsrChanged
                    Call PostEvent(ICommunicationPort.CommEventConstants.comEvDSR)
                Case System.IO.Ports.SerialPinChange.Ring
                    ' The pin event reports only that Ring changed, so the held state is tracked
                    ' by flipping the flag on each change.
                    m_bRingHolding = Not m_bRingHolding
                    Call PostEvent(ICommunicationPort.CommEventConstants.comEvRing)
            End Select


        End Sub


#Region "Declare Private Variables"
        

        ''' <summary>
        ''' Each member equals the matching System.IO.Ports.Handshake value, so Handshaking can cast
        ''' either way without a lookup.
        ''' </summary>
        Enum HandshakeConstants
            comNone = System.IO.Ports.Handshake.None
            comXonXoff = System.IO.Ports.Handshake.XOnXOff
            comRtsCts = System.IO.Ports.Handshake.RequestToSend
            comBoth = System.IO.Ports.Handshake.RequestToSendXOnXOff
        End Enum



#End Region
    ''Can raise event when receives any byte

#Region "Declare Private Variables"
    ''' <summary>
    ''' Set through setReceiver. doCommAnalyze gives it every received chunk before buffering, and
    ''' Output clears its reply data before each send.
    ''' </summary>
    Private m_oReceiver As GNetPlusBufferReceiver

    ''' <summary>
    ''' m_bRxBuffer gathers received bytes until RxBuffer hands them over. m_bRxTakeBuffer keeps the
    ''' last array handed over, so RxBuffer can return it again.
    ''' </summary>
    Private m_bRxBuffer() As Byte = Nothing
    Private m_bRxTakeBuffer() As Byte = Nothing
    ''' <summary>
    ''' ASCIIEncoding turns each character above 127 in a String given to Output into '?'.
    ''' </summary>
    Private m_oEncode As New ASCIIEncoding

    Private m_bRingHolding As Boolean = False
    ''' <summary>
    ''' Changing either buffer size while the serial port is open closes the port and reopens it.
    ''' </summary>
    Private m_iInBufferSize As Integer = 1024
    Private m_iOutBufferSize As Integer = 1024
    ''' <summary>
    ''' Cap on m_bRxBuffer in bytes; a value of 0 or less means there is no cap.
    ''' </summary>
    Private m_iRxMaxLen As Integer = 0
    Private m_oLastError As Exception
    Private m_iCommEvent As ICommunicationPort.CommEventConstants
    ''' <summary>
    ''' Gap in milliseconds that doCommAnalyze compares with the time since the last received chunk.
    ''' </summary>
    Private m_oTimeOut As Integer
    Private m_iHandshaking As System.IO.Ports.Handshake = System.IO.Ports.Handshake.None 'don't use Handshake.RequestToSendXOnXOff. It will replace DtrEnable by RtsEnable and never true
    ''' <summary>
    ''' Counts doCommAnalyze calls inside the receive section; a call that finds it nonzero skips
    ''' reading.
    ''' </summary>
    Private m_iEnterDataReceived As Integer = 0

    Private m_bReSyncGNetPackage As Boolean = False
    ''' <summary>
    ''' DateAndTime.Timer gives seconds since midnight, so this value and the check in doCommAnalyze
    ''' are both in seconds.
    ''' </summary>
    Private m_dblLastReceivedTime As Double = Microsoft.VisualBasic.DateAndTime.Timer

    ''' <summary>
    ''' Number of valid entries in m_nPorts and m_szPortNames, as set by NumOfPorts.
    ''' </summary>
    Protected m_iPortsCount As Integer = 0
    'ASSUME THERE are no more than 256 comm ports can be assigned on any Win OSes
    Protected m_nPorts(256) As Short
    ''' <summary>
    ''' With an upper bound of 256, both arrays hold 257 entries, COM and TCP ports together.
    ''' </summary>
    Protected m_szPortNames(256) As String

    ''' <summary>
    ''' The connection while a port named TCP:host:port is open, and the bytes it received that
    ''' doCommAnalyze has not read yet.
    ''' </summary>
    Private m_oTcp As System.Net.Sockets.TcpClient
    ''' <summary>
    ''' Locked on every access, because TcpReceive adds to it on its own thread while doCommAnalyze
    ''' and Input take from it.
    ''' </summary>
    Private ReadOnly m_oTcpRx As New List(Of Byte)
    ''' <summary>
    ''' While this is False, RaiseOnMonitor drops every monitor event.
    ''' </summary>
    Private m_bMonitorIO As Boolean

#End Region

    ''' <summary>
    ''' Hands a port event to doCommAnalyze on the thread the platform class chooses.
    ''' </summary>
    Protected MustOverride Sub PostEvent(ByVal iCommEvent As ICommunicationPort.CommEventConstants)

#Region "CreateObject"
    ''' <summary>
    ''' The SerialPort is created closed, named COM1 and with no handshake, which matches the
    ''' initial m_iHandshaking. PortName must be set before PortOpen, because SerialPort refuses a
    ''' new name while it is open.
    ''' </summary>
    Public Sub New()
        m_oSerialPort = New System.IO.Ports.SerialPort("COM1")
        m_oSerialPort.Handshake = System.IO.Ports.Handshake.None

    End Sub

#End Region


#Region "Declare Public Variables"
    Public MustOverride Property CommPort() As Short Implements ICommunicationPort.CommPort
    Public MustOverride Property PortName() As String

    Public MustOverride Function NumOfPorts(ByVal PortFilter As String) As Integer
    Public MustOverride Function EnumCommPortNum(ByVal Index As Integer, ByVal PortFilter As String) As Short
    Public MustOverride Function EnumCommPort(ByVal Index As Integer, ByVal PortFilter As String) As String

    Public MustOverride Function CommPortClass(ByVal iCommPort As Integer) As String
    Public MustOverride Function CommPortClass(ByVal szCommPort As String) As String

    Public ReadOnly Property CommEvent() As ICommunicationPort.CommEventConstants Implements ICommunicationPort.CommEvent
        Get
            CommEvent = m_iCommEvent
        End Get
    End Property

    ''' <summary>
    ''' While the serial port is open, the new size is stored between a close and a reopen, so the
    ''' monitor and OnPort events fire as for a manual reopen. Only the serial port is checked here;
    ''' a TCP link is not.
    ''' </summary>
    Public Property InBufferSize() As Integer Implements ICommunicationPort.InBufferSize
        Get
            InBufferSize = m_iInBufferSize
        End Get
        Set(ByVal Value As Integer)
            If m_oSerialPort.IsOpen Then
                PortOpen = False
                m_iInBufferSize = Value
                PortOpen = True
            Else
                m_iInBufferSize = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads every byte then waiting, straight from the TCP queue or the SerialPort, so these bytes
    ''' never reach m_bRxBuffer or the receiver. Returns Nothing when no bytes wait. A read error is
    ''' kept in m_oLastError and also returns Nothing.
    ''' </summary>
    Public ReadOnly Property Input() As Object Implements ICommunicationPort.Input
        Get
            Dim tmpReturnData As Object = Nothing
            Dim bRxData() As Byte
            m_oLastError = Nothing
            Try
                If BytesToRead() > 0 Then
                    ReDim bRxData(BytesToRead() - 1)
                    ReadBytes(bRxData)
                    tmpReturnData = bRxData
                End If

            Catch ex As Exception
                m_oLastError = ex
            End Try

            Input = tmpReturnData

        End Get
    End Property

    Public Event OnComm As ICommunicationPort.OnCommEventHandler Implements ICommunicationPort.OnComm
    Public Event OnMonitor(ByRef oSender As CYTEREN.IO.ISerialPort, ByVal iEvent As CYTEREN.IO.ISerialPort.CommMonitorEventConstants, ByRef bBuffer() As Byte) Implements CYTEREN.IO.ISerialPort.OnMonitor

    Public Property IsMonitorIO() As Boolean Implements CYTEREN.IO.ISerialPort.IsMonitorIO
        Get
            Return m_bMonitorIO
        End Get
        Set(ByVal Value As Boolean)
            m_bMonitorIO = Value
        End Set
    End Property

    ''' <summary>
    ''' Every monitor call passes through here, so IsMonitorIO alone decides whether OnMonitor
    ''' fires.
    ''' </summary>
    Private Sub RaiseOnMonitor(ByVal iEvent As CYTEREN.IO.ISerialPort.CommMonitorEventConstants, ByVal bBuffer() As Byte)
        If m_bMonitorIO Then RaiseEvent OnMonitor(Me, iEvent, bBuffer)
    End Sub

    ''' <summary>
    ''' The prefix test ignores case, so tcp:host:5000 also selects TCP.
    ''' </summary>
    Private Function IsTcpName() As Boolean
        Return m_oSerialPort.PortName.StartsWith("TCP:", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Connects to host:port of a TCP:host:port name; a thread then queues what arrives and
    ''' posts comEvReceive, as the serial port's DataReceived does.
    ''' </summary>
    Private Sub OpenTcp()
        ' For TCP:host:5000 the parts are TCP, host and 5000. A non-numeric port makes CInt throw,
        ' and a failed Connect throws too; PortOpen catches both into m_oLastError.
        Dim szParts() As String = m_oSerialPort.PortName.Split(":"c)
        Dim oTcp As New System.Net.Sockets.TcpClient
        oTcp.Connect(szParts(1), CInt(szParts(2)))
        oTcp.NoDelay = True
        ' The queue is emptied before the new client becomes current, so bytes left from an
        ' earlier link are not read as replies on this one.
        SyncLock m_oTcpRx
            m_oTcpRx.Clear()
        End SyncLock
        ' The field is set before the thread starts, so the identity check at the end of
        ' TcpReceive sees this client as current.
        m_oTcp = oTcp
        Dim oThread As New Thread(AddressOf TcpReceive)
        ' A background thread does not keep the process running while it waits in Read.
        oThread.IsBackground = True
        oThread.Start(oTcp)
    End Sub

    ''' <summary>
    ''' Blocks in Read for up to 4096 bytes at a time, queues what arrives and posts comEvReceive
    ''' for each chunk. Read returning 0 means the other end closed. An exception, such as the one
    ''' raised when PortOpen closes the client, also ends the loop silently.
    ''' </summary>
    Private Sub TcpReceive(ByVal oClient As Object)
        Dim oTcp As System.Net.Sockets.TcpClient = CType(oClient, System.Net.Sockets.TcpClient)
        Dim bBuf(4095) As Byte
        Dim iCount As Integer
        Try
            Do
                iCount = oTcp.GetStream().Read(bBuf, 0, bBuf.Length)
                If iCount <= 0 Then Exit Do
                SyncLock m_oTcpRx
                    m_oTcpRx.AddRange(bBuf.Take(iCount))
                End SyncLock
                Call PostEvent(ICommunicationPort.CommEventConstants.comEvReceive)
            Loop
        Catch ex As Exception
        End Try
        ' The other end closed the connection: the port is closed.
        If m_oTcp Is oTcp Then
            ' Only the current client is cleared. A thread whose client PortOpen has already
            ' replaced leaves the field alone, so the newer link survives.
            m_oTcp = Nothing
            oTcp.Close()
        End If
    End Sub

    ''' <summary>
    ''' While a TCP client is current, its queue is counted; otherwise the SerialPort's count is
    ''' used.
    ''' </summary>
    Private Function BytesToRead() As Integer
        If m_oTcp IsNot Nothing Then
            SyncLock m_oTcpRx
                Return m_oTcpRx.Count
            End SyncLock
        End If
        Return m_oSerialPort.BytesToRead
    End Function

    ''' <summary>
    ''' On TCP, fills bBuffer completely from the queue and removes those bytes, so callers size the
    ''' buffer from BytesToRead. On serial, it passes the request to SerialPort.Read.
    ''' </summary>
    Private Sub ReadBytes(ByVal bBuffer() As Byte)
        If m_oTcp IsNot Nothing Then
            SyncLock m_oTcpRx
                m_oTcpRx.CopyTo(0, bBuffer, 0, bBuffer.Length)
                m_oTcpRx.RemoveRange(0, bBuffer.Length)
            End SyncLock
        Else
            m_oSerialPort.Read(bBuffer, 0, bBuffer.Length)
        End If
    End Sub

    Public Event OnPort(ByVal iAction As ICommunicationPort.CommPortEventConstants, ByVal CommPort As Short) Implements ICommunicationPort.OnPort

    ''' <summary>
    ''' Lets subclasses raise OnPort, since Visual Basic allows an event to be raised only from its
    ''' own class.
    ''' </summary>
    Protected Sub RaiseOnPort(ByVal iAction As ICommunicationPort.CommPortEventConstants, ByVal CommPort As Short)
        RaiseEvent OnPort(iAction, CommPort)
    End Sub

    Public Property OutBufferSize() As Integer Implements ICommunicationPort.OutBufferSize
        Get
            OutBufferSize = m_iOutBufferSize
        End Get
        Set(ByVal Value As Integer)
            If m_oSerialPort.IsOpen Then
                PortOpen = False
                m_iOutBufferSize = Value
                PortOpen = True
            Else
                m_iOutBufferSize = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only a Byte array, a String (as ASCII) or a single Byte is sent. Any other value sends
    ''' nothing and raises no monitor event, though the reply data is still cleared. TCP is used
    ''' when a client is current; with neither link open, nothing is sent and m_oLastError stays
    ''' Nothing.
    ''' </summary>
    Public WriteOnly Property Output() As Object Implements ICommunicationPort.Output
        Set(ByVal Value As Object)
            'OutPutCommData
            Dim SendBytes() As Byte = Nothing
            Dim bData As Boolean = True

            'clear data
            m_oReceiver.clearReplyData()
            m_oLastError = Nothing

            If TypeOf (Value) Is Byte() Then
                SendBytes = DirectCast(Value, Byte())
            ElseIf TypeOf (Value) Is String Then
                SendBytes = m_oEncode.GetBytes(CStr(Value))
            ElseIf TypeOf (Value) Is Byte Then
                ReDim SendBytes(0)
                SendBytes(0) = CByte(Value)
            Else
                bData = False
            End If

            If bData Then RaiseOnMonitor(CYTEREN.IO.ISerialPort.CommMonitorEventConstants.ComRequest, SendBytes)
            If m_oTcp IsNot Nothing Then
                Try
                    If (bData) Then
                        m_oTcp.GetStream().Write(SendBytes, 0, SendBytes.Length)
                    End If
                Catch ex As Exception
                    m_oLastError = ex
                End Try
            ElseIf (m_oSerialPort.IsOpen) Then
                Try
                    If (bData) Then
                        m_oSerialPort.Write(SendBytes, 0, SendBytes.Length)
                    End If
                Catch ex As Exception
                    m_oLastError = ex
                End Try
            End If

        End Set
    End Property

    ''' <summary>
    ''' The port counts as open when a TCP client is current or the SerialPort is open.
    ''' </summary>
    Public Property PortOpen() As Boolean Implements ICommunicationPort.PortOpen
        Get
            PortOpen = m_oTcp IsNot Nothing OrElse m_oSerialPort.IsOpen
        End Get

        Set(ByVal Value As Boolean)
            ' Closing announces ComPortClosing before anything is torn down. Any current TCP
            ' client is closed first, on both open and close, which also ends its reader thread's
            ' loop.
            m_oLastError = Nothing
            If Not Value Then RaiseOnMonitor(CYTEREN.IO.ISerialPort.CommMonitorEventConstants.ComPortClosing, New Byte() {0})
            Try
                If m_oTcp IsNot Nothing Then
                    m_oTcp.Close()
                    m_oTcp = Nothing
                End If
                If Value AndAlso IsTcpName() Then
                    OpenTcp()
                ElseIf Value Then
                    ' Reopening a serial port that is already open closes it first and waits 50 ms
                    ' before Open.
                    If (m_oSerialPort.IsOpen) Then
                        m_oSerialPort.Close()
                        Threading.Thread.Sleep(50)
                    End If
                    With m_oSerialPort
                        .Open()
                        ' A threshold of 1 makes DataReceived fire as soon as any byte arrives.
                        ' Both buffers are then emptied, so nothing from before the open is read
                        ' or sent.
                        .ReceivedBytesThreshold = 1
                        If (m_oSerialPort.IsOpen) Then
                            m_oSerialPort.DiscardInBuffer()
                            m_oSerialPort.DiscardOutBuffer()
                        End If
                    End With

                ElseIf m_oSerialPort.IsOpen Then
                    ' Closing sets the break state and drops unread and unsent bytes, then closes
                    ' the port and waits 50 ms.
                    m_oSerialPort.BreakState = True
                    m_oSerialPort.DiscardInBuffer()
                    m_oSerialPort.DiscardOutBuffer()
                    If (m_oSerialPort.IsOpen) Then
                        m_oSerialPort.Close()
                        Threading.Thread.Sleep(50)
                    End If
                End If
            Catch ex As Exception
                ' Open and close errors are kept in m_oLastError rather than thrown, so callers
                ' check PortOpen afterward.
                m_oLastError = ex
            End Try
            ' The monitor byte reports the result: after an open, 1 if the port is now open and 0
            ' if not; after a close, 1 if it is now closed. For example, a busy COM port gives
            ' ComPortOpen with 0 and no OnPort cpEndOpen.
            If Value Then
                RaiseOnMonitor(CYTEREN.IO.ISerialPort.CommMonitorEventConstants.ComPortOpen, New Byte() {CByte(IIf(PortOpen, 1, 0))})
                If PortOpen Then RaiseOnPort(ICommunicationPort.CommPortEventConstants.cpEndOpen, CommPort)
            Else
                RaiseOnMonitor(CYTEREN.IO.ISerialPort.CommMonitorEventConstants.ComPortClose, New Byte() {CByte(IIf(PortOpen, 0, 1))})
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds baud,parity,data,stop text; a port at 19200 baud with Even parity, 7 data bits and
    ''' two stop bits reads 19200,E,7,2. A stop-bit value outside the three cases adds no stop part.
    ''' </summary>
    Public Property Settings() As String Implements ICommunicationPort.Settings
        Get

            Dim sbSetting As New StringBuilder
            Dim bFail As Boolean = False
            ''ex:   9600,N,8,1"
            'Parity
            With m_oSerialPort
                sbSetting.Append(.BaudRate)
                Select Case .Parity
                    Case System.IO.Ports.Parity.Even
                        sbSetting.Append(",E,")
                    Case System.IO.Ports.Parity.Mark
                        sbSetting.Append(",M,")
                    Case System.IO.Ports.Parity.None
                        sbSetting = sbSetting.Append(",N,")
                    Case System.IO.Ports.Parity.Odd
                        sbSetting = sbSetting.Append(",O,")
                    Case System.IO.Ports.Parity.Space
                        sbSetting = sbSetting.Append(",S,")
                    Case Else
                        bFail = True

                End Select

                'Data bit
                sbSetting.Append(.DataBits)


                'Stop bit
                Select Case .StopBits
                    Case System.IO.Ports.StopBits.One
                        sbSetting.Append(",1")
                    Case System.IO.Ports.StopBits.OnePointFive
                        sbSetting.Append(",1.5")
                    Case System.IO.Ports.StopBits.Two
                        sbSetting.Append(",2")
                    Case Else

                        bFail = True

                End Select


            End With


            Settings = sbSetting.ToString


        End Get

        Set(ByVal Value As String)
            ' Nothing or empty text leaves the port unchanged.
            If Not Value Is Nothing AndAlso Value.Length > 0 Then
                Dim szTokens() As String
                Dim I As Integer
                Dim dTemp As Double

                szTokens = Split(Value, ",")

                With m_oSerialPort
                    For I = 0 To szTokens.Length - 1

                        ' Numeric tokens are sorted by value, not by position: 1, 1.5 and 2 are
                        ' stop bits, 4 to 8 are data bits, and anything else is a baud rate. So
                        ' 8,N,1,19200 works like 19200,N,8,1. A baud rate equal to one of those
                        ' values cannot be set this way. Errors from the SerialPort setters are
                        ' not caught here.
                        If IsNumeric(szTokens(I)) Then
                            dTemp = Convert.ToDouble(szTokens(I))
                            Select Case dTemp

                                Case 1
                                    .StopBits = System.IO.Ports.StopBits.One
                                Case 1.5
                                    .StopBits = System.IO.Ports.StopBits.OnePointFive
                                Case 2
                                    .StopBits = System.IO.Ports.StopBits.Two

                                Case 4 To 8
                                    .DataBits = CByte(dTemp)
                                Case Else
                                    .BaudRate = CInt(dTemp)

                            End Select
                        Else
                            ' Other tokens are read by their first letter in any case; a token
                            ' starting with a letter other than E, M, N, O or S is skipped.
                            Select Case Left(szTokens(I).ToUpper, 1)
                                Case "E"

                                    .Parity = System.IO.Ports.Parity.Even
                                Case "M"

                                    .Parity = System.IO.Ports.Parity.Mark

                                Case "N"

                                    .Parity = System.IO.Ports.Parity.None

                                Case "O"

                                    .Parity = System.IO.Ports.Parity.Odd


                                Case "S"

                                    .Parity = System.IO.Ports.Parity.Space

                            End Select

                        End If

                    Next I
                End With

            End If
        End Set
    End Property

    ''' <summary>
    ''' Hands over the bytes gathered since the last call and empties the gathering buffer. With
    ''' nothing new, it returns the previous array again, or Nothing before any data has arrived.
    ''' For example, chunks of 3 and 2 bytes give one 5-byte array, then that same array until more
    ''' bytes arrive.
    ''' </summary>
    Public ReadOnly Property [RxBuffer]() As Byte() Implements ICommunicationPort.RxBuffer
        Get
            If Not m_bRxBuffer Is Nothing Then
                m_bRxTakeBuffer = m_bRxBuffer
                m_bRxBuffer = Nothing
            End If
            Return m_bRxTakeBuffer
        End Get
    End Property

    ''' <summary>
    ''' Counts the bytes waiting in m_bRxBuffer. Setting it to 0 discards them; any other value is
    ''' ignored.
    ''' </summary>
    Public Property InBufferCount() As Integer
        Get
            If m_bRxBuffer Is Nothing Then
                InBufferCount = 0
            Else
                InBufferCount = m_bRxBuffer.Length
            End If
        End Get
        Set(ByVal Value As Integer)
            If Value = 0 Then
                m_bRxBuffer = Nothing
            End If
        End Set
    End Property

    Public Property InBufferLen() As Integer
        Get
            InBufferLen = m_iRxMaxLen
        End Get
        Set(ByVal Value As Integer)
            m_iRxMaxLen = Value
        End Set
    End Property

    ''' <summary>
    ''' HandshakeConstants values equal the SerialPort ones, so the cast keeps the meaning. The
    ''' getter returns the stored copy, not the port's setting.
    ''' </summary>
    Public Property Handshaking() As HandshakeConstants
        Get
            Handshaking = m_iHandshaking
        End Get
        Set(ByVal Value As HandshakeConstants)
            m_oSerialPort.Handshake = CType(Value, System.IO.Ports.Handshake)
            m_iHandshaking = CType(Value, System.IO.Ports.Handshake)
        End Set
    End Property

    ''' <summary>
    ''' Handles each posted event. For comEvReceive it reads every pending byte, sends the bytes to
    ''' OnMonitor as ComAnswer and to the receiver, appends them to m_bRxBuffer within InBufferLen
    ''' and raises OnComm. Any other event is stored as CommEvent and raised as it is.
    ''' </summary>
    Protected Sub doCommAnalyze(ByVal iCommEvent As ICommunicationPort.CommEventConstants)
        Select Case iCommEvent
            Case ICommunicationPort.CommEventConstants.comEvReceive

                Dim bRxDataTemp() As Byte
                Dim bOK As Boolean = False
                Dim iReadCount As Integer
                Dim iLen As Integer
                Dim bTempBuf() As Byte

                bOK = False 'Reinit the bOK flag                  
                If m_iInBufferSize < 4096 Then
                    iReadCount = 4096
                Else
                    iReadCount = m_iInBufferSize
                End If
                With m_oSerialPort
                    If PortOpen Then
                        ''something wrong the BytesToRead can't be negative number
                        ''may be SP.dispose happend before the end of doCommAnalyze.
                        ''just prevent the problem
                        If BytesToRead() > 0 And m_iEnterDataReceived = 0 Then
                            m_iEnterDataReceived = m_iEnterDataReceived + 1
                            Try
                                ' The gap is Timer seconds times 1000, compared with TimeOut in
                                ' milliseconds. Math.Abs keeps the gap positive after Timer wraps
                                ' at midnight, where it counts as a long gap.
                                If m_bReSyncGNetPackage OrElse Math.Abs(m_dblLastReceivedTime - Microsoft.VisualBasic.DateAndTime.Timer) * 1000 >= m_oTimeOut Then
                                    m_bReSyncGNetPackage = False
                                End If
                                ReDim bRxDataTemp(BytesToRead() - 1)

                                ReadBytes(bRxDataTemp)
                                RaiseOnMonitor(CYTEREN.IO.ISerialPort.CommMonitorEventConstants.ComAnswer, bRxDataTemp)

                                If Not m_oReceiver Is Nothing Then
                                    Call m_oReceiver.receiveBuffer(bRxDataTemp)
                                End If

                                If Not bRxDataTemp Is Nothing Then
                                    m_iCommEvent = ICommunicationPort.CommEventConstants.comEvReceive
                                    ' A first chunk is copied up to the cap; with a cap of 10 and
                                    ' 15 bytes, bytes 0 to 9 are kept.
                                    If m_bRxBuffer Is Nothing Then
                                        iLen = bRxDataTemp.Length
                                        If m_iRxMaxLen > 0 Then
                                            If bRxDataTemp.Length > m_iRxMaxLen Then
                                                iLen = m_iRxMaxLen
                                            End If
                                        End If
                                        ReDim m_bRxBuffer(iLen - 1)
                                        Array.Copy(bRxDataTemp, m_bRxBuffer, iLen)
                                    Else
                                        iLen = m_bRxBuffer.Length + bRxDataTemp.Length
                                        ' With a cap of 10, 8 pending bytes and 5 new ones, the
                                        ' result holds the 8 old bytes and the first 2 new ones;
                                        ' the last 3 are dropped. Once the buffer is full, new
                                        ' bytes are dropped entirely; pending bytes over a lowered
                                        ' cap are kept.
                                        If m_iRxMaxLen > 0 Then
                                            If (iLen) > Me.m_iRxMaxLen Then
                                                iLen = Math.Max(m_iRxMaxLen, m_bRxBuffer.Length)
                                            End If
                                        End If
                                        ReDim bTempBuf(iLen - 1)
                                        Array.Copy(m_bRxBuffer, bTempBuf, m_bRxBuffer.Length)
                                        If (m_bRxBuffer.Length < iLen) Then
                                            Array.Copy(bRxDataTemp, 0, bTempBuf, m_bRxBuffer.Length, iLen - m_bRxBuffer.Length)
                                        End If
                                        m_bRxBuffer = bTempBuf
                                    End If

                                    ' OnComm is raised even when the cap dropped some or all of
                                    ' the new bytes.
                                    RaiseEvent OnComm(Me, m_iCommEvent)
                                End If

                                ' The time update is skipped if the read above throws; the counter
                                ' is always set back, so later data is still taken.
                                m_dblLastReceivedTime = Microsoft.VisualBasic.DateAndTime.Timer
                            Finally
                                m_iEnterDataReceived = m_iEnterDataReceived - 1
                            End Try
                        Else
                            Debug.WriteLine("Don't Enter IF (.BytesToRead<=0) : " & BytesToRead())
                        End If

                    End If
                End With

            ' Pin and TXFull events carry no data, so they are only stored and raised.
            Case Else
                m_iCommEvent = iCommEvent
                RaiseEvent OnComm(Me, m_iCommEvent)

        End Select
    End Sub

    ''' <summary>
    ''' In milliseconds; doCommAnalyze compares it with the time since the last received chunk.
    ''' </summary>
    Public Property [TimeOut]() As Integer Implements ICommunicationPort.TimeOut
        Get
            TimeOut = m_oTimeOut
        End Get
        Set(ByVal iTime As Integer)
            m_oTimeOut = iTime
        End Set
    End Property

    ''' <summary>
    ''' The receiver is kept for doCommAnalyze and Output; when it is Nothing, doCommAnalyze skips
    ''' it.
    ''' </summary>
    Public Sub setReceiver(ByRef oReceiver As GNetPlusBufferReceiver) Implements ICommunicationPort.setReceiver

        m_oReceiver = oReceiver

    End Sub

#End Region

#Region "Declare Public Methods and Functions"


    ''' <summary>
    ''' An error from setting the break state is kept in m_oLastError instead of being thrown.
    ''' </summary>
    Public Property Break() As Boolean
        Get
            Break = m_oSerialPort.BreakState
        End Get
        Set(ByVal Value As Boolean)
            m_oLastError = Nothing
            Try
                m_oSerialPort.BreakState = Value
            Catch ex As Exception
                m_oLastError = ex
            End Try
        End Set
    End Property

    Public ReadOnly Property CDHolding() As Boolean
        Get
            CDHolding = m_oSerialPort.CDHolding
        End Get
    End Property

    Public ReadOnly Property CTSHolding() As Boolean
        Get
            CTSHolding = m_oSerialPort.CtsHolding
        End Get
    End Property

    Public ReadOnly Property DSRHolding() As Boolean
        Get
            DSRHolding = m_oSerialPort.DsrHolding
        End Get
    End Property

    ''' <summary>
    ''' As with Break and RTSEnable, a failed set leaves the error in m_oLastError rather than
    ''' throwing.
    ''' </summary>
    Public Property DTREnable() As Boolean
        Get
            Dim bOK As Boolean = False

            DTREnable = m_oSerialPort.DtrEnable
        End Get
        Set(ByVal Value As Boolean)
            m_oLastError = Nothing
            Try
                m_oSerialPort.DtrEnable = Value
            Catch ex As Exception
                m_oLastError = ex
            End Try
        End Set
    End Property


    Public Property NullDiscard() As Boolean
        Get
            NullDiscard = m_oSerialPort.DiscardNull
        End Get
        Set(ByVal Value As Boolean)
            m_oSerialPort.DiscardNull = Value
        End Set
    End Property


    Public ReadOnly Property OutBufferCount() As Integer
        Get
            OutBufferCount = m_oSerialPort.BytesToWrite
        End Get
    End Property

    ''' <summary>
    ''' SerialPort stores the replacement as a byte, so a character above U+00FF makes CByte throw
    ''' OverflowException.
    ''' </summary>
    Public Property ParityReplace() As Char
        Get
            ParityReplace = ChrW(m_oSerialPort.ParityReplace)
        End Get
        Set(ByVal Value As Char)
            m_oSerialPort.ParityReplace = CByte(AscW(Value))
        End Set
    End Property

    Public Property RTSEnable() As Boolean
        Get
            Dim bOK As Boolean = False
            RTSEnable = m_oSerialPort.RtsEnable
        End Get
        Set(ByVal Value As Boolean)
            m_oLastError = Nothing
            Try
                m_oSerialPort.RtsEnable = Value
            Catch ex As Exception
                m_oLastError = ex
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Reverses the eight bytes by shifting the result left and adding Value's low byte on each
    ''' pass; &amp;H0102030405060708 becomes &amp;H0807060504030201.
    ''' </summary>
    Public Function SwapValue(ByVal Value As Long) As Long
        Dim I As Integer
        Dim lTemp As Long

        lTemp = 0
        SwapValue = 0
        For I = 0 To 7
            SwapValue <<= 8
            ' see which bit needs to be restored in the current position
            SwapValue = SwapValue Or (Value And &HFFL)
            Value >>= 8
        Next I
    End Function

    ''' <summary>
    ''' Same reversal over four bytes: &amp;H12345678 becomes &amp;H78563412, building 78, 7856,
    ''' 785634 and then 78563412.
    ''' </summary>
    Public Function SwapValue(ByVal Value As Integer) As Integer
        Dim I As Integer
        Dim iTemp As Integer
        iTemp = 0

        SwapValue = 0
        For I = 0 To 3
            SwapValue <<= 8
            ' see which bit needs to be restored in the current position
            SwapValue = SwapValue Or (Value And &HFF)
            Value >>= 8
        Next I
    End Function

    ''' <summary>
    ''' Two-byte form of the reversal: &amp;H1234 becomes &amp;H3412.
    ''' </summary>
    Public Function SwapValue(ByVal Value As Short) As Short
        Dim I As Integer
        Dim iTemp As Short

        iTemp = 0
        SwapValue = 0
        For I = 0 To 1
            SwapValue <<= 8
            ' see which bit needs to be restored in the current position
            SwapValue = SwapValue Or (CInt(Value) And &HFF)
            Value >>= 8
        Next I
    End Function

    ''' <summary>
    ''' Rebuilds both arrays. Each name starting with COM keeps its number, then an exchange sort
    ''' orders the entries numerically, so COM2 comes before COM10. For example, COM10 and COM2 with
    ''' TcpPorts set to TCP:host:5000 give COM2, COM10, TCP:host:5000 and a count of 3.
    ''' </summary>
    Public Function NumOfPorts() As Integer
        Dim i As Integer, j As Integer
        Dim nTmp As Short
        Dim sTmp As String
        Dim sPortName As String


        m_iPortsCount = 0
        For Each sPortName In System.IO.Ports.SerialPort.GetPortNames()
            If sPortName.Substring(0, 3) = "COM" Then
                m_nPorts(m_iPortsCount) = Convert.ToInt16(sPortName.Substring(3))
                m_szPortNames(m_iPortsCount) = sPortName
                m_iPortsCount += 1
            End If
        Next

        If m_iPortsCount > 0 Then
            'sort out
            For i = 0 To m_iPortsCount - 1
                For j = i + 1 To m_iPortsCount - 1
                    If m_nPorts(i) > m_nPorts(j) Then
                        ' swap values
                        nTmp = m_nPorts(i)
                        m_nPorts(i) = m_nPorts(j)
                        m_nPorts(j) = nTmp
                        sTmp = m_szPortNames(i)
                        m_szPortNames(i) = m_szPortNames(j)
                        m_szPortNames(j) = sTmp
                    End If
                Next j
            Next i
        End If

        ' After the COM ports come the TCP ports that the program's config names, as
        ' TCP:host:port entries separated by ";" under the setting TcpPorts.
        For Each sPortName In (System.Configuration.ConfigurationManager.AppSettings("TcpPorts") & "").Split(";"c)
            ' A missing setting becomes empty text through the & concatenation, and blank entries
            ' are skipped. TCP entries keep their config order and get number 0.
            If sPortName.Trim().Length > 0 Then
                m_nPorts(m_iPortsCount) = 0
                m_szPortNames(m_iPortsCount) = sPortName.Trim()
                m_iPortsCount += 1
            End If
        Next

        NumOfPorts = m_iPortsCount
    End Function

    ''' <summary>
    ''' The list is rebuilt when its count differs from the OS serial port count, which happens on
    ''' every call while TCP ports are configured. An index at or past the count returns 0, as TCP
    ''' entries do.
    ''' </summary>
    Public Function EnumCommPortNum(ByVal Index As Integer) As Short
        EnumCommPortNum = 0
        If m_iPortsCount <> System.IO.Ports.SerialPort.GetPortNames.Length Then
            'rebuild ports array
            NumOfPorts()
        End If
        If Index < m_iPortsCount Then
            EnumCommPortNum = m_nPorts(Index)
        End If
    End Function

    ''' <summary>
    ''' Uses the same rebuild check as EnumCommPortNum; an index at or past the count returns empty
    ''' text.
    ''' </summary>
    Public Function EnumCommPort(ByVal Index As Integer) As String
        EnumCommPort = ""
        If m_iPortsCount <> System.IO.Ports.SerialPort.GetPortNames.Length Then
            'rebuild ports array
            NumOfPorts()
        End If
        If Index < m_iPortsCount Then
            EnumCommPort = m_szPortNames(Index)
        End If
    End Function

#End Region

End Class
#End If
