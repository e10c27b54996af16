''' <summary>
''' Defines the contract for a serial communication port: numbered port selection, settings and
''' buffer sizes, open state, timeout, and byte or object data in and out. Two events report
''' activity. OnComm carries line and error events from the underlying serial port, and OnPort
''' carries plug-in, removal and open-finished actions for a port number. setReceiver attaches the
''' object that takes incoming data.
''' </summary>
Public Interface ICommunicationPort
    Delegate Sub OnCommEventHandler(ByRef oSender As CYTEREN.IO.ISerialPort, ByVal iCommEvent As CommEventConstants)
	Delegate Sub OnPortEventHandler(ByVal iAction As CommPortEventConstants, ByVal CommPort As Short)

	Property CommPort() As Short
	Property Settings() As String
	Property InBufferSize() As Integer
	Property OutBufferSize() As Integer
	Property PortOpen() As Boolean

	' Data buffers.
	ReadOnly Property RxBuffer() As Byte()
	WriteOnly Property Output() As Object
	ReadOnly Property Input() As Object
	ReadOnly Property CommEvent() As CommEventConstants
	Property TimeOut() As Integer

	' Miscellaneous Functions.
    Event OnComm As OnCommEventHandler
    Event OnPort As OnPortEventHandler
    Sub setReceiver(ByRef oReceiver As GNetPlusBufferReceiver)

    Enum CommEventConstants
        ' ComAction enumeration
        comEventBreak = 1001
        comEventFrame = 1004
        comEventOverrun = 1006
        comEventRxOver = 1008
        comEventRxParity = 1009
        comEventTxFull = 1010
        comEvSend = 1
        comEvReceive = 2
        comEvCTS = 3
        comEvDSR = 4
        comEvCD = 5
        comEvRing = 6
        comEvEOF = 7
        cpCommDetect = 8
        comEvPower = 256
    End Enum
    Enum CommPortEventConstants
        comEvRemove = 0
        comEvPlugin = 1
        comEvRemoveClosed = 2
        cpEndOpen = 3
    End Enum

End Interface
