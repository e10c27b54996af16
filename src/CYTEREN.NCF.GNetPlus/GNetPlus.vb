' Builds the GNetPlus protocol object over a comm port chosen for the platform, and exposes that
' port's serial settings, line states, buffers and port lists as its own members. Each constructor
' ends with m_oRealCommPort pointing at the object the protocol base uses, viewed as a
' clsCommPort. Most properties and functions here then forward straight to it, so reading or
' setting them acts on the live port. The port's OnMonitor event is passed on unchanged through
' this class's own OnMonitor. Port lookups go through NumOfPorts first, which fills the lists that
' the EnumCommPort calls read.
#If GNETPLUS_PROFESSIONAL_EDITION = "True" Then

Partial Public Class GNetPlus
    Inherits GNetPlusProtocol


#Region " Constructors "

    ''' <summary>
    ''' Picks the port class from the running OS: CECommPort on Windows CE, WinCommPort everywhere
    ''' else.
    ''' </summary>
    Public Sub New()
        If System.Environment.OSVersion.Platform = PlatformID.WinCE Then
            m_oCommPort = New CECommPort

        Else
            m_oCommPort = New WinCommPort

        End If
        ' setCommPort hands the port to the protocol base. m_oRealCommPort is declared WithEvents,
        ' so assigning it on the next line also attaches the OnMonitor relay below.
        setCommPort(m_oCommPort)
        m_oRealCommPort = CType(m_oCommPort, clsCommPort)

    End Sub


    Public Sub New(ByVal nPlatForm As PlatformID)
        ' CECommPort on Windows CE, WinCommPort on every other platform, as New() picks.
        Select Case nPlatForm
            Case PlatformID.Win32Windows, PlatformID.Win32NT, PlatformID.Win32S, PlatformID.Unix, PlatformID.MacOSX, PlatformID.Xbox
                m_oCommPort = New WinCommPort

            Case PlatformID.WinCE
                m_oCommPort = New CECommPort

        End Select
        setCommPort(m_oCommPort)
        m_oRealCommPort = CType(m_oCommPort, clsCommPort)

    End Sub

    Public Sub New(ByVal oComm As ICommunicationPort)
        MyBase.New(oComm)
        ' This reads m_oCommPort after the base constructor has run. The cast throws
        ' InvalidCastException if that object does not derive from clsCommPort.
        m_oRealCommPort = CType(m_oCommPort, clsCommPort)
    End Sub

#End Region

#Region " Public Methods and Functions "

    Public Property [Break]() As Boolean
        Get
            Return m_oRealCommPort.Break
        End Get
        Set(ByVal Value As Boolean)
            m_oRealCommPort.Break = Value
        End Set
    End Property

    ' CDHolding Property (Retrieve Only)
    Public ReadOnly Property CDHolding() As Boolean
        Get
            Return m_oRealCommPort.CDHolding
        End Get
    End Property

    ' CTSHolding Property (Retrieve Only)
    Public ReadOnly Property CTSHolding() As Boolean
        Get
            Return m_oRealCommPort.CTSHolding
        End Get
    End Property

    ' DSRHolding Property (Retrieve Only)
    Public ReadOnly Property DSRHolding() As Boolean
        Get
            Return m_oRealCommPort.DSRHolding
        End Get
    End Property

    Enum DeviceChangeConstants
        DBT_DEVICEARRIVAL = &H8000
        DBT_DEVICEREMOVECOMPLETE = &H8004
    End Enum


    Public ReadOnly Property CommEvent() As ICommunicationPort.CommEventConstants
        Get
            CommEvent = m_oRealCommPort.CommEvent
        End Get
    End Property

    Public Overloads Property CommPort() As Short
        Get
            CommPort = m_oRealCommPort.CommPort
        End Get
        Set(ByVal Value As Short)
            m_oRealCommPort.CommPort = Value
        End Set
    End Property

    Enum InputModeConstants
        comInputModeText
        comInputModeBinary
    End Enum


    Public Property [DTREnable]() As Boolean
        Get
            Return m_oRealCommPort.DTREnable
        End Get
        Set(ByVal Value As Boolean)
            m_oRealCommPort.DTREnable = Value
        End Set
    End Property


    Public Shared HandshakeConstants As clsCommPort.HandshakeConstants


    Public Property Handshaking() As clsCommPort.HandshakeConstants
        Get
            Return m_oRealCommPort.Handshaking
        End Get
        Set(ByVal Value As clsCommPort.HandshakeConstants)
            m_oRealCommPort.Handshaking = Value
        End Set
    End Property

    Public Property [InBufferCount]() As Integer
        Get
            ' The port's count of pending bytes; the bytes stay for the next read.
            Return m_oRealCommPort.InBufferCount
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public Property [InBufferLen]() As Integer
        Get
            Return 0
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property


    ''' <summary>
    ''' Each read takes every byte then waiting at the port and returns it as a Byte array, or
    ''' Nothing when none wait. These bytes never enter the buffer that InBufferCount counts.
    ''' </summary>
    Public ReadOnly Property Input() As Object
        Get
            Return m_oRealCommPort.Input
        End Get
    End Property

    Public Shared CommEventConstants As ICommunicationPort.CommEventConstants

    Public Shared CommPortEventConstants As ICommunicationPort.CommPortEventConstants


    Public Property [NullDiscard]() As Boolean
        Get
            Return m_oRealCommPort.NullDiscard
        End Get
        Set(ByVal Value As Boolean)
            m_oRealCommPort.NullDiscard = Value
        End Set
    End Property

    Public Property OutBufferSize() As Integer
        Get
            Return m_oRealCommPort.OutBufferSize
        End Get
        Set(ByVal Value As Integer)
            m_oRealCommPort.OutBufferSize = Value

        End Set
    End Property

    Public ReadOnly Property OutBufferCount() As Integer
        Get
            Return m_oRealCommPort.OutBufferCount
        End Get
    End Property

    ''' <summary>
    ''' Accepts a Byte array, a String sent as ASCII, or a single Byte; a value of any other type
    ''' sends nothing.
    ''' </summary>
    Public WriteOnly Property Output() As Object
        Set(ByVal value As Object)
            m_oRealCommPort.Output = value
        End Set
    End Property


    '-------------------------------------------------------------------------------
    ' Port property with parity error replace character
    '-------------------------------------------------------------------------------
    Public Overloads Property ParityReplace() As Char
        Get
            Return m_oRealCommPort.ParityReplace
        End Get
        Set(ByVal Value As Char)
            m_oRealCommPort.ParityReplace = Value
        End Set
    End Property


    ''' <summary>
    ''' A name of the form TCP:host:port makes the next PortOpen = True connect over TCP instead of
    ''' opening a serial port.
    ''' </summary>
    Public Overloads Property PortName() As String
        Get
            Return m_oRealCommPort.PortName
        End Get
        Set(ByVal Value As String)
            m_oRealCommPort.PortName = Value
        End Set
    End Property

    ' PortOpen Property
    '-------------------------------------------------------------------------------
    ' This property is used to open and close the comm port. Setting this property to
    ' true opens the port. Setting this property to False closes the port. At design time
    ' this property is not accessible. Only at run time does this property become available
    '-------------------------------------------------------------------------------
    Public Shadows Property PortOpen() As Boolean
        Get
            Return m_oRealCommPort.PortOpen
        End Get

        Set(ByVal Value As Boolean)
            m_oRealCommPort.PortOpen = Value
        End Set
    End Property


    Public Property [RTSEnable]() As Boolean
        Get

            Return m_oRealCommPort.RTSEnable
        End Get
        Set(ByVal Value As Boolean)
            m_oRealCommPort.RTSEnable = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses the baud,parity,data,stop text form, such as 9600,N,8,1. When it is set, the tokens may
    ''' come in any order.
    ''' </summary>
    Public Overloads Property Settings() As String
        Get
            Return m_oRealCommPort.Settings
        End Get
        Set(ByVal Value As String)
            m_oRealCommPort.Settings = Value
        End Set
    End Property

    ''' <summary>
    ''' Reverses the byte order of the value; in the Integer form, &amp;H12345678 becomes
    ''' &amp;H78563412.
    ''' </summary>
    Overloads Function SwapValue(ByVal Value As Long) As Long
        Return m_oRealCommPort.SwapValue(Value)
    End Function
    Overloads Function SwapValue(ByVal Value As Integer) As Integer
        Return m_oRealCommPort.SwapValue(Value)
    End Function

    Overloads Function SwapValue(ByVal Value As Short) As Short
        Return m_oRealCommPort.SwapValue(Value)
    End Function

    ''' <summary>
    ''' Rebuilds the port list on every call, with the COM ports in numeric order followed by the
    ''' configured TCP ports, and returns its length.
    ''' </summary>
    Public Overloads Function NumOfPorts() As Integer
        Return m_oRealCommPort.NumOfPorts()
    End Function

    ''' <summary>
    ''' The names of the ports NumOfPorts lists: the COM ports, then the configured TCP ports.
    ''' </summary>
    Public Function EnumCommPortEx() As String()
        ' NumOfPorts runs first so the list is fresh. EnumCommPort rebuilds it again whenever the
        ' list's count differs from the OS serial port count, which happens whenever TCP ports are
        ' configured.
        Dim szPorts(NumOfPorts() - 1) As String
        For i As Integer = 0 To szPorts.Length - 1
            szPorts(i) = m_oRealCommPort.EnumCommPort(i)
        Next
        Return szPorts
    End Function

    ''' <summary>
    ''' Off by default. While it is off, the port raises no OnMonitor events, so the relay below
    ''' stays silent.
    ''' </summary>
    Public Property IsMonitorIO() As Boolean
        Get
            Return m_oRealCommPort.IsMonitorIO
        End Get
        Set(ByVal Value As Boolean)
            m_oRealCommPort.IsMonitorIO = Value
        End Set
    End Property

    Public Event OnMonitor(ByRef oSender As CYTEREN.IO.ISerialPort, ByVal iEvent As CYTEREN.IO.ISerialPort.CommMonitorEventConstants, ByRef bBuffer() As Byte)
    ''' <summary>
    ''' Passes the port's OnMonitor arguments on unchanged, including the buffer the port supplied
    ''' ByRef.
    ''' </summary>
    Private Sub m_oRealCommPort_OnMonitor(ByRef oSender As CYTEREN.IO.ISerialPort, ByVal iEvent As CYTEREN.IO.ISerialPort.CommMonitorEventConstants, ByRef bBuffer() As Byte) Handles m_oRealCommPort.OnMonitor
        RaiseEvent OnMonitor(oSender, iEvent, bBuffer)
    End Sub

    Public Overloads Function NumOfPorts(ByVal PortFilter As String) As Integer
        Return m_oRealCommPort.NumOfPorts(PortFilter)
    End Function


    Public Overloads Function EnumCommPortNum(ByVal Index As Integer, ByVal PortFilter As String) As Short
        Return m_oRealCommPort.EnumCommPortNum(Index, PortFilter)
    End Function
    Public Overloads Function EnumCommPortNum(ByVal Index As Integer) As Short
        Return m_oRealCommPort.EnumCommPortNum(Index)
    End Function
    Public Overloads Function EnumCommPort(ByVal Index As Integer, ByVal PortFilter As String) As String
        Return m_oRealCommPort.EnumCommPort(Index, PortFilter)
    End Function

    Public Overloads Function EnumCommPort(ByVal Index As Integer) As String
        Return m_oRealCommPort.EnumCommPort(Index)
    End Function


    Public Overloads Function CommPortClass(ByVal iCommPort As Integer) As String
        Return m_oRealCommPort.CommPortClass(iCommPort)
    End Function

    ''' <summary>
    ''' Get the Class of Communication Port
    ''' </summary>
    Public Overloads Function CommPortClass(ByVal szCommPort As String) As String
        Return m_oRealCommPort.CommPortClass(szCommPort)
    End Function

    Enum GNetEventConstants
        GNetEvent_None
        GNetEvent_GNetPlus

    End Enum

    Enum GNetDataTypeConstants
        gnetByte
        gnetByteArray
        gnetString
    End Enum

    Public CommLastError As String = ""
#End Region

#Region "Private Member "

    Private WithEvents m_oRealCommPort As clsCommPort
    Private m_oClass As String


#End Region

#Region "Override"

    Public GNetEvent As GNetPlus.GNetEventConstants = GNetPlus.GNetEventConstants.GNetEvent_GNetPlus

    Public RThreshold As Integer = 0

#End Region

End Class

#End If
