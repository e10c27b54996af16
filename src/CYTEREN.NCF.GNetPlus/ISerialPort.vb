Namespace Global.CYTEREN.IO
    ''' <summary>
    ''' A communication port whose traffic can be watched: while IsMonitorIO is on, OnMonitor
    ''' carries each request sent, each answer received, and the port's open, closing and close
    ''' (bBuffer(0) = 1 when the open or close succeeded).
    ''' </summary>
    Public Interface ISerialPort
        Inherits CYTEREN.NCF.ICommunicationPort

        Enum CommMonitorEventConstants
            ComRequest = 1
            ComAnswer = 2
            ComPortOpen = 3
            ComPortClosing = 4
            ComPortClose = 5
            CN_EV_TXEMPTY = 6
        End Enum

        Property IsMonitorIO() As Boolean
        Event OnMonitor(ByRef oSender As ISerialPort, ByVal iEvent As CommMonitorEventConstants, ByRef bBuffer() As Byte)
    End Interface
End Namespace
