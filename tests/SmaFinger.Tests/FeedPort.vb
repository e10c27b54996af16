Imports CYTEREN.NCF

''' <summary>
''' A port that only feeds the protocol bytes: each frame sent is answered by Answer, whose
''' chunks are handed to the receiver one by one, as separate reads.
''' </summary>
Public Class FeedPort
    Implements ICommunicationPort

    ''' <summary>
    ''' Every frame written to Output is added here in order, as the raw bytes given, including
    ''' frames that get no answer.
    ''' </summary>
    Public Sent As New List(Of Byte())
    ''' <summary>
    ''' Gets the parsed request and returns the reply chunks; when it is Nothing, frames are only
    ''' recorded and nothing reaches the receiver.
    ''' </summary>
    Public Answer As Func(Of GNetPlusPackage, List(Of Byte()))
    ''' <summary>
    ''' Set only by setReceiver, and the Output setter uses it without a check, so setReceiver must
    ''' run before the first write.
    ''' </summary>
    Private m_oReceiver As GNetPlusBufferReceiver

    Public Event OnComm As ICommunicationPort.OnCommEventHandler Implements ICommunicationPort.OnComm
    Public Event OnPort As ICommunicationPort.OnPortEventHandler Implements ICommunicationPort.OnPort

    Public Property CommPort As Short Implements ICommunicationPort.CommPort
    Public Property Settings As String Implements ICommunicationPort.Settings
    Public Property InBufferSize As Integer Implements ICommunicationPort.InBufferSize
    Public Property OutBufferSize As Integer Implements ICommunicationPort.OutBufferSize
    Public Property PortOpen As Boolean = True Implements ICommunicationPort.PortOpen
    Public Property TimeOut As Integer Implements ICommunicationPort.TimeOut

    Public ReadOnly Property RxBuffer As Byte() Implements ICommunicationPort.RxBuffer
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Input As Object Implements ICommunicationPort.Input
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property CommEvent As ICommunicationPort.CommEventConstants Implements ICommunicationPort.CommEvent
        Get
            ' Always reports comEvReceive, whatever was written or fed.
            Return ICommunicationPort.CommEventConstants.comEvReceive
        End Get
    End Property

    Public WriteOnly Property Output As Object Implements ICommunicationPort.Output
        Set(value As Object)
            ' A value that is not a Byte array makes this cast throw, before anything is recorded.
            Dim bSent = DirectCast(value, Byte())
            Dim oRequest As New GNetPlusPackage
            ' The receiver's reply data is cleared before the frame is recorded and before any
            ' answer chunk is fed.
            m_oReceiver.clearReplyData()
            Sent.Add(bSent)
            oRequest.GNetPlusFill(bSent, False)
            If Answer Is Nothing Then Return
            ' Each chunk goes to receiveBuffer on its own, so a reply split as {first bytes, rest}
            ' reaches the receiver as two separate reads.
            For Each bChunk In Answer(oRequest)
                m_oReceiver.receiveBuffer(bChunk)
            Next
        End Set
    End Property

    Public Sub setReceiver(ByRef oReceiver As GNetPlusBufferReceiver) Implements ICommunicationPort.setReceiver
        m_oReceiver = oReceiver
    End Sub

    ''' <summary>
    ''' Builds the bytes of one package with getBuffer; with no data bytes passed, Datas is an empty
    ''' array.
    ''' </summary>
    Public Shared Function Frame(ByVal bAddress As Byte, ByVal bFunc As Byte, ParamArray bData() As Byte) As Byte()
        Dim oPkg As New GNetPlusPackage
        oPkg.Address = bAddress
        oPkg.QueryFunc = bFunc
        oPkg.Datas = bData
        Return oPkg.getBuffer()
    End Function
End Class
