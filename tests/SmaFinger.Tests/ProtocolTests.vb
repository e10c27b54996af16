Imports CYTEREN.NCF
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests GNetPlusProtocol over a FeedPort whose Answer callback turns each sent package into the
''' byte chunks returned as successive reads; Sent records every frame written.
''' </summary>
Public Class ProtocolTests
    ''' <summary>
    ''' A reply frame carries ACK as its function code on success and NAK on refusal.
    ''' </summary>
    Private Const ACK As Byte = &H6
    Private Const NAK As Byte = &H15

    ''' <summary>
    ''' The protocol gets the FeedPort through ICommunicationPort, and the short GNetTimeout keeps
    ''' the timeout cases quick.
    ''' </summary>
    Private Shared Function Open(ByVal oAnswer As Func(Of GNetPlusPackage, List(Of Byte())), ByRef oPort As FeedPort) As GNetPlusProtocol
        oPort = New FeedPort With {.Answer = oAnswer}
        Dim oProtocol As New GNetPlusProtocol(CType(oPort, ICommunicationPort))
        oProtocol.GNetTimeout = 100
        Return oProtocol
    End Function

    <Fact>
    Public Sub Query_TakesAReplyWholeOrSplitAcrossReads()
        Dim oPort As FeedPort = Nothing
        Dim bReply = FeedPort.Frame(0, ACK, System.Text.Encoding.ASCII.GetBytes("PGM-T0695" & vbNullChar))
        Dim oProtocol = Open(Function(p) New List(Of Byte()) From {bReply}, oPort)
        Assert.Equal("PGM-T0695", oProtocol.GetVersion())
        ' Byte 2 of a sent frame is the function code, and GetVersion sends &H1.
        Assert.Equal(&H1, oPort.Sent(0)(2))

        ' The first read holds only five bytes, so the receiver keeps them and completes the frame
        ' from the next read; error code 0 shows the split reply counted as success.
        oPort.Answer = Function(p) New List(Of Byte()) From {bReply.Take(5).ToArray(), bReply.Skip(5).ToArray()}
        Assert.Equal("PGM-T0695", oProtocol.GetVersion())
        Assert.Equal(0, oProtocol.GNetErrorCode())
    End Sub

    <Fact>
    Public Sub Query_ReportsNakCodeBadCheckAndSilence()
        Dim oPort As FeedPort = Nothing
        ' A NAK frame's data byte becomes the error code, and a refusal is not sent again: exactly
        ' one frame goes out.
        Dim oProtocol = Open(Function(p) New List(Of Byte()) From {FeedPort.Frame(0, NAK, &HE4)}, oPort)
        Assert.False(oProtocol.Query(&H30))
        Assert.Equal(&HE4, oProtocol.GNetErrorCode())
        Assert.Single(oPort.Sent)

        ' A frame whose CRC16 fails is not taken as a reply: the query is sent again, then
        ' times out.
        oPort.Sent.Clear()
        oPort.Answer = Function(p)
                           Dim bBad = FeedPort.Frame(0, ACK, 1, 2, 3)
                           bBad(bBad.Length - 1) = CByte(bBad(bBad.Length - 1) Xor &HFF)
                           Return New List(Of Byte()) From {bBad}
                       End Function
        Assert.False(oProtocol.Query(&H30))
        Assert.Equal(GNetPlusProtocol.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT, CType(oProtocol.GNetErrorCode(), GNetPlusProtocol.GNetErrorConstants))
        ' Each failed CRC makes the query go out again, so the number of frames sent equals
        ' GNetRetry before the timeout is reported.
        Assert.Equal(oProtocol.GNetRetry, oPort.Sent.Count)

        oPort.Answer = Nothing
        Assert.False(oProtocol.Query(&H30))
        Assert.Equal(GNetPlusProtocol.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT, CType(oProtocol.GNetErrorCode(), GNetPlusProtocol.GNetErrorConstants))

        oPort.PortOpen = False
        Assert.False(oProtocol.Query(&H30))
        Assert.Equal(GNetPlusProtocol.GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE, CType(oProtocol.GNetErrorCode(), GNetPlusProtocol.GNetErrorConstants))
    End Sub

    <Fact>
    Public Sub Registers_AreWrittenAndReadInChunks()
        Dim bMemory(&HFFF) As Byte
        Dim oPort As FeedPort = Nothing
        ' The answer takes the first two data bytes as a big-endian address: function &HA writes
        ' the rest there, and any other function reads back the count given in the third byte.
        Dim oProtocol = Open(Function(p)
                                 Dim d = p.Datas
                                 Dim iAddr = d(0) * 256 + d(1)
                                 If p.QueryFunc = &HA Then
                                     Array.Copy(d, 2, bMemory, iAddr, d.Length - 2)
                                     Return New List(Of Byte()) From {FeedPort.Frame(0, ACK)}
                                 End If
                                 Dim bData(d(2) - 1) As Byte
                                 Array.Copy(bMemory, iAddr, bData, 0, bData.Length)
                                 Return New List(Of Byte()) From {FeedPort.Frame(0, ACK, bData)}
                             End Function, oPort)
        Dim bValue(299) As Byte
        For i = 0 To bValue.Length - 1
            bValue(i) = CByte(i And &HFF)
        Next
        Assert.True(oProtocol.SetRegister(&H800, bValue))
        ' A frame's length minus its six framing bytes is its payload: 128, 128 and 50, each with
        ' two address bytes, so 126 + 126 + 48 = 300 data bytes are written.
        Assert.Equal({128, 128, 50}, oPort.Sent.Select(Function(b) b.Length - 6).ToArray())
        Assert.Equal(bValue, bMemory.Skip(&H800).Take(300).ToArray())

        oPort.Sent.Clear()
        Dim bRead(299) As Byte
        Assert.True(oProtocol.GetRegister(&H800, bRead))
        Assert.Equal(bValue, bRead)
        ' Reads ask for 128 bytes at a time: byte 4 is the address high byte (&H800, &H880, &H900)
        ' and byte 6 the count, 128 + 128 + 44 = 300.
        Assert.Equal({&H8, &H8, &H9}, oPort.Sent.Select(Function(b) b(4)).ToArray())
        Assert.Equal({128, 128, 44}, oPort.Sent.Select(Function(b) CInt(b(6))).ToArray())

        Dim iValue As Integer
        ' A Nothing buffer is refused with IDS_GNET_ERR_OUTOFSIZE.
        Assert.False(oProtocol.GetRegister(0, CType(Nothing, Byte())))
        Assert.Equal(GNetPlusProtocol.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, CType(oProtocol.GNetErrorCode(), GNetPlusProtocol.GNetErrorConstants))
        ' The Integer overload reads the four bytes 0, 1, 2, 3 at &H800 least significant first,
        ' giving &H3020100.
        Assert.True(oProtocol.GetRegister(&H800, iValue))
        Assert.Equal(&H3020100, iValue)
    End Sub

    <Fact>
    Public Sub Receiver_KeepsEveryReplyAndPassesTransferPacketsOn()
        Dim oPort As FeedPort = Nothing
        ' The first read holds a reply from address 1 followed by a &H12 frame; the second starts
        ' with two stray bytes before a reply from address 2.
        Dim oProtocol = Open(Function(p) New List(Of Byte()) From {
                                 FeedPort.Frame(1, ACK, 0, 2, 5).Concat(FeedPort.Frame(0, &H12, 15)).ToArray(),
                                 New Byte() {&H1, &H7}.Concat(FeedPort.Frame(2, ACK, 0, 2, 0)).ToArray()}, oPort)
        Dim szEvent As String = Nothing
        AddHandler oProtocol.OnGNetEvent, Sub(s) szEvent = s
        ' Both replies are kept in arrival order, and an index past the last gives -1.
        Assert.Equal(0S, oProtocol.Polling())
        Assert.Equal(2, oProtocol.GetReplyValuesCount())
        Assert.Equal(1, oProtocol.GetReplyAddress(0))
        Assert.Equal(2, oProtocol.GetReplyAddress(1))
        Assert.Equal(-1, oProtocol.GetReplyAddress(2))
        Dim bValue() As Byte = Nothing
        Assert.True(oProtocol.GetReplyValues(0, bValue))
        Assert.Equal(New Byte() {0, 2, 5}, bValue)
        ' The &H12 frame is not stored as a reply but handed to OnGNetEvent, its data byte 15 as a
        ' one-character string.
        Assert.Equal(ChrW(15), szEvent)

        ' A false start whose length takes in the reply that follows in the next read: the reply
        ' is that nested frame alone, and the false start's bytes come back as plain data.
        Dim oReply As New GNetPlusPackage
        Dim oReceiver As New GNetPlusBufferReceiver(oReply)
        ' These five bytes announce a frame of length 8, so the receiver holds them and waits for
        ' more.
        oReceiver.receiveBuffer(New Byte() {&H55, &H1, &H0, ACK, &H8})
        Dim bNext() As Byte = FeedPort.Frame(0, ACK, 7, 8).Concat({&HAA, &HBB}).ToArray()
        ' Frame(0, ACK, 7, 8) is 8 bytes, two of data and six of framing, which exactly fills the
        ' announced length; receiveBuffer rewrites bNext, by reference, to the four false-start
        ' bytes after its first.
        Assert.True(oReceiver.receiveBuffer(bNext))
        Assert.Equal(New Byte() {&H1, &H0, ACK, &H8}, bNext)
        Assert.Equal(1, oReceiver.ReplyCount)
        Assert.Equal(New Byte() {7, 8}, oReply.Datas)
    End Sub
End Class
