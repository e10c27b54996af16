' Stand-in for the SmaFinger fingerprint reader (a device, not rebuilt here): a console program
' that listens on a loopback TCP port and answers GNetPlus frames from its own state. It holds a
' bus of readers, each with an XID, an address, registers, stored templates, user records, a
' record memory and buffered records. The finger on the sensor is simulated: its template is
' derived from its name, so enroll, verify and identify compare real templates.
'
' Usage: SmaFingerReader --port N [--model PGM-T0695|PGM-T0726P|PGM-T1133] [--password admin]
'                        [--finger NAME] [--xids 3,4,5]
' Lines on standard input: "finger NAME", "finger none" (take the finger away),
' "touch XID NAME" (a finger identified on that reader, buffered as a record), "quit".
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports CYTEREN.NCF

''' <summary>
''' Simulates one or more fingerprint readers on a bus behind one TCP connection. Each connection
''' gets its own Serve thread: bytes that cannot start a GNetPlus frame are collected as raw
''' STX-code-value-CR frames that only set the first reader's LED, while complete GNetPlus frames go
''' to Handle, which picks the target readers under m_oLock and passes each one to HandleReader to
''' dispatch by function code. Every answer, guidance message and refusal is written to m_oStream,
''' which is the connection most recently opened or most recently used for a command. Enroll, verify
''' and identify run on one background thread started by RunBio, and other commands are refused
''' until that thread ends. ScanFinger polls the finger set from the console until BIO_TIMEOUT_MS
''' passes or m_bCancel is set by a cancel command or a closed connection, and FinishBio sends the
''' final answer under the lock unless the command was cancelled.
''' </summary>
Module SmaFingerReader
    Const ACK As Byte = &H6
    Const NAK As Byte = &H15
    Const TRANSFER As Byte = &H12
    Const TEMPLATE_SIZE As Integer = 300
    Const BIO_TIMEOUT_MS As Integer = 5000
    Const MAX_RECORDS As Integer = 50

    ' Error codes the reader answers with.
    Const ERR_DENY As Integer = &HE0
    Const ERR_ILLEGAL As Integer = &HE4
    Const ERR_EMPTY As Integer = &HCB
    Const ERR_OUT_OF_RANGE As Integer = &HEE
    Const PT_STATUS_NO_TEMPLATE As Integer = -1049
    Const PT_STATUS_BIOMETRIC_TIMEOUT As Integer = -1050
    Const PT_STATUS_BIO_OPERATION_CANCELED As Integer = -1052
    Const PT_STATUS_AUTHENTIFICATION_FAILED As Integer = -1053

    ' Guidance codes sent as transfer packets.
    Const PT_GUIMSG_NO_FINGER As Byte = 1
    Const PT_GUIMSG_PUT_FINGER As Byte = 12
    Const PT_GUIMSG_PUT_FINGER2 As Byte = 13
    Const PT_GUIMSG_PUT_FINGER3 As Byte = 14
    Const PT_GUIMSG_REMOVE_FINGER As Byte = 15
    Const PT_GUIMSG_CONSOLIDATION_SUCCEED As Byte = 17
    Const PT_GUIMSG_START As Byte = 20
    Const PT_GUIMSG_VERIFY_START As Byte = 21
    Const PT_GUIMSG_ENROLL_START As Byte = 22
    Const PT_GUIMSG_GUI_FINISH_SUCCEED As Byte = 25
    Const PT_GUIMSG_GUI_FINISH_FAIL As Byte = 26

    Class SF600User
        Public Index As Integer
        Public Record() As Byte
    End Class

    Class Reader
        Public XID As Integer
        Public Address As Byte
        Public AutoMode As Boolean = True
        Public Silent As Boolean
        Public LoggedIn As Boolean
        Public Registers(&HFFF) As Byte
        Public Templates As New SortedDictionary(Of Integer, Byte())
        Public SF500Data As New Dictionary(Of Integer, Byte())
        Public Users As New List(Of SF600User)
        Public UserFingers As New Dictionary(Of Integer, Integer())
        Public CurrentUser As Integer
        Public FindList As New Queue(Of Integer)
        Public LastFindFID As Integer
        Public NextUser As Integer
        Public Records As New List(Of Byte())
        Public ErasedRecords As New List(Of Byte())
        Public RecordCursor As Integer
        Public Buffered As New Queue(Of Byte())
        Public ClockOffset As TimeSpan
        Public LED As Byte
        Public Beeps As Integer
    End Class

    Private m_szModel As String = "PGM-T0695"
    Private m_szPassword As String = "admin"
    Private m_szFinger As String = "right-index"
    Private ReadOnly m_oReaders As New List(Of Reader)
    Private ReadOnly m_oLock As New Object
    Private m_oStream As NetworkStream
    Private m_oBioThread As Thread
    Private m_bCancel As Boolean

    Sub Main(ByVal args() As String)
        Dim iPort As Integer = 0
        Dim szXIDs As String = "1"
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : iPort = CInt(args(i + 1))
                Case "--model" : m_szModel = args(i + 1)
                Case "--password" : m_szPassword = args(i + 1)
                Case "--finger" : m_szFinger = If(args(i + 1) = "none", Nothing, args(i + 1))
                Case "--xids" : szXIDs = args(i + 1)
            End Select
        Next
        For Each szXID In szXIDs.Split(","c)
            m_oReaders.Add(New Reader With {.XID = CInt(szXID)})
        Next
        Dim oListener As New TcpListener(IPAddress.Loopback, iPort)
        oListener.Start()
        Console.WriteLine("SmaFinger reader stand-in " & m_szModel & " on " & oListener.LocalEndpoint.ToString())
        Dim oInput As New Thread(AddressOf ReadConsole) With {.IsBackground = True}
        oInput.Start()
        Do
            Dim oClient = oListener.AcceptTcpClient()
            Dim oServe As New Thread(Sub() Serve(oClient)) With {.IsBackground = True}
            oServe.Start()
        Loop
    End Sub

    Private Sub ReadConsole()
        Dim szLine As String = Console.ReadLine()
        Do While szLine IsNot Nothing
            Dim szWords() As String = szLine.Trim().Split(" "c)
            SyncLock m_oLock
                Select Case szWords(0)
                    Case "finger"
                        m_szFinger = If(szWords.Length < 2 OrElse szWords(1) = "none", Nothing, szWords(1))
                    Case "touch"
                        Dim oReader = m_oReaders.Find(Function(r) r.XID = CInt(szWords(1)))
                        If oReader IsNot Nothing Then BufferIdentify(oReader, TemplateOf(szWords(2)))
                    Case "quit"
                        Environment.Exit(0)
                End Select
            End SyncLock
            szLine = Console.ReadLine()
        Loop
    End Sub

    Private Sub Serve(ByVal oClient As TcpClient)
        Dim oPkg As New GNetPlusPackage
        Dim oRaw As New List(Of Byte)
        Dim oStream As NetworkStream = oClient.GetStream()
        m_oStream = oStream
        Try
            Dim iByte As Integer = oStream.ReadByte()
            Do While iByte >= 0
                If oPkg.GetSize() = 0 AndAlso iByte <> 1 Then
                    ' Raw LED and relay frames: STX code value CR, with no reply.
                    oRaw.Add(CByte(iByte))
                    If iByte = 13 Then
                        If oRaw.Count = 4 AndAlso oRaw(0) = 2 Then
                            SyncLock m_oLock
                                m_oReaders(0).LED = oRaw(2)
                            End SyncLock
                            Console.WriteLine("raw " & Chr(oRaw(1)) & " " & Hex(oRaw(2)))
                        End If
                        oRaw.Clear()
                    End If
                ElseIf oPkg.GNetPlusAppend(CByte(iByte)) Then
                    ' Answers go back on the connection the command came on.
                    m_oStream = oStream
                    Handle(oPkg.Address, oPkg.QueryFunc, oPkg.Datas)
                    oPkg.ClearPackage()
                ElseIf oPkg.IsFullSize Then
                    oPkg.ClearPackage()
                End If
                iByte = oStream.ReadByte()
            Loop
        Catch ex As Exception
        End Try
        m_bCancel = True
        oClient.Close()
    End Sub

    Private Sub Send(ByVal bAddress As Byte, ByVal bFunc As Byte, ByVal bData() As Byte)
        Dim oPkg As New GNetPlusPackage
        oPkg.Address = bAddress
        oPkg.QueryFunc = bFunc
        oPkg.Datas = bData
        Dim bFrame = oPkg.getBuffer()
        SyncLock m_oStream
            m_oStream.Write(bFrame, 0, bFrame.Length)
        End SyncLock
    End Sub

    Private Sub Reply(ByVal oReader As Reader, ParamArray bData() As Byte)
        Send(oReader.Address, ACK, bData)
    End Sub

    Private Sub Refuse(ByVal oReader As Reader, ByVal iCode As Integer)
        Dim bCode() As Byte = BitConverter.GetBytes(iCode)
        Array.Reverse(bCode)
        If iCode >= 0 AndAlso iCode < 256 Then bCode = New Byte() {CByte(iCode)}
        Send(oReader.Address, NAK, bCode)
    End Sub

    Private Function BigEndian(ByVal iValue As Integer, ByVal iSize As Integer) As Byte()
        Dim bValue(iSize - 1) As Byte
        For i As Integer = 0 To iSize - 1
            bValue(iSize - 1 - i) = CByte((iValue >> (8 * i)) And &HFF)
        Next
        Return bValue
    End Function

    ''' <summary>
    ''' The template a finger gives on the sensor: the same bytes every time for the same finger.
    ''' </summary>
    Private Function TemplateOf(ByVal szFinger As String) As Byte()
        Dim oHash = System.Security.Cryptography.SHA256.Create()
        Dim oTemplate As New List(Of Byte)
        Dim iBlock As Integer = 0
        Do While oTemplate.Count < TEMPLATE_SIZE
            oTemplate.AddRange(oHash.ComputeHash(Encoding.UTF8.GetBytes(szFinger & ":" & iBlock)))
            iBlock += 1
        Loop
        Return oTemplate.Take(TEMPLATE_SIZE).ToArray()
    End Function

    Private Function RegisterTemplate(ByVal oReader As Reader) As Byte()
        Dim iLen As Integer = BitConverter.ToInt32(oReader.Registers, &H800)
        If iLen <= 20 OrElse iLen > &HFFF - &H804 Then Return Nothing
        Return oReader.Registers.Skip(&H804).Take(iLen).ToArray()
    End Function

    Private Sub SetRegisterTemplate(ByVal oReader As Reader, ByVal bTemplate() As Byte)
        Array.Copy(BitConverter.GetBytes(bTemplate.Length), 0, oReader.Registers, &H800, 4)
        Array.Copy(bTemplate, 0, oReader.Registers, &H804, bTemplate.Length)
    End Sub

    Private Function FindTemplate(ByVal oReader As Reader, ByVal bTemplate() As Byte) As Integer
        For Each oEntry In oReader.Templates
            If oEntry.Value.SequenceEqual(bTemplate) Then Return oEntry.Key
        Next
        Return -1
    End Function

    Private Function StoreTemplate(ByVal oReader As Reader, ByVal bTemplate() As Byte) As Integer
        Dim iFID As Integer = 1
        Do While oReader.Templates.ContainsKey(iFID)
            iFID += 1
        Loop
        oReader.Templates(iFID) = bTemplate
        Return iFID
    End Function

    Private Sub BufferIdentify(ByVal oReader As Reader, ByVal bTemplate() As Byte)
        Dim iFID As Integer = FindTemplate(oReader, bTemplate)
        oReader.Buffered.Enqueue(BigEndian(iFID And &HFFFF, 2).Concat(GNetPlusPackage.GNetDateConvert(DateTime.Now + oReader.ClockOffset)).ToArray())
    End Sub

    Private Sub Guide(ByVal oReader As Reader, ByVal bCode As Byte)
        Send(oReader.Address, TRANSFER, New Byte() {bCode})
        Thread.Sleep(60)
    End Sub

    ''' <summary>
    ''' Waits for a finger on the sensor as the reader does, with guidance; Nothing on timeout or
    ''' cancel.
    ''' </summary>
    Private Function ScanFinger(ByVal oReader As Reader, ByVal bPrompt As Byte) As Byte()
        Dim dtEnd As DateTime = DateTime.Now.AddMilliseconds(BIO_TIMEOUT_MS)
        Guide(oReader, bPrompt)
        Do
            If m_bCancel Then Return Nothing
            SyncLock m_oLock
                If m_szFinger IsNot Nothing Then Return TemplateOf(m_szFinger)
            End SyncLock
            Guide(oReader, PT_GUIMSG_NO_FINGER)
            Thread.Sleep(200)
        Loop While DateTime.Now < dtEnd
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs a biometric command on its own thread, so a cancel can reach the reader meanwhile.
    ''' </summary>
    Private Sub RunBio(ByVal oReader As Reader, ByVal oWork As Action)
        m_bCancel = False
        m_oBioThread = New Thread(
            Sub()
                oWork()
                If m_bCancel Then Console.WriteLine("cancelled")
            End Sub) With {.IsBackground = True}
        m_oBioThread.Start()
    End Sub

    Private Sub FinishBio(ByVal oReader As Reader, ByVal bTemplate() As Byte, ByVal oDone As Action(Of Byte()))
        If m_bCancel Then Return
        If bTemplate Is Nothing Then
            Refuse(oReader, PT_STATUS_BIOMETRIC_TIMEOUT)
            Return
        End If
        SyncLock m_oLock
            oDone(bTemplate)
        End SyncLock
    End Sub

    Private Sub Enroll(ByVal oReader As Reader, ByVal bStore As Boolean)
        Guide(oReader, PT_GUIMSG_ENROLL_START)
        Dim bTemplate As Byte() = Nothing
        For Each bPrompt In {PT_GUIMSG_PUT_FINGER, PT_GUIMSG_PUT_FINGER2, PT_GUIMSG_PUT_FINGER3}
            bTemplate = ScanFinger(oReader, bPrompt)
            If bTemplate Is Nothing Then Exit For
            Guide(oReader, PT_GUIMSG_REMOVE_FINGER)
        Next
        If bTemplate IsNot Nothing AndAlso Not m_bCancel Then
            Guide(oReader, PT_GUIMSG_CONSOLIDATION_SUCCEED)
            Guide(oReader, PT_GUIMSG_GUI_FINISH_SUCCEED)
        End If
        FinishBio(oReader, bTemplate,
            Sub(t)
                If bStore Then
                    Reply(oReader, BigEndian(StoreTemplate(oReader, t), 2))
                Else
                    SetRegisterTemplate(oReader, t)
                    Reply(oReader)
                End If
            End Sub)
    End Sub

    Private Sub Verify(ByVal oReader As Reader, ByVal bAgainst() As Byte)
        Dim bTemplate = ScanFinger(oReader, PT_GUIMSG_VERIFY_START)
        FinishBio(oReader, bTemplate,
            Sub(t)
                If t.SequenceEqual(bAgainst) Then
                    Guide(oReader, PT_GUIMSG_GUI_FINISH_SUCCEED)
                    Reply(oReader)
                Else
                    Guide(oReader, PT_GUIMSG_GUI_FINISH_FAIL)
                    Refuse(oReader, PT_STATUS_AUTHENTIFICATION_FAILED)
                End If
            End Sub)
    End Sub

    Private Sub Identify(ByVal oReader As Reader, ByVal bTemplate() As Byte)
        If bTemplate Is Nothing Then bTemplate = ScanFinger(oReader, PT_GUIMSG_START)
        FinishBio(oReader, bTemplate,
            Sub(t)
                Dim iFID As Integer = FindTemplate(oReader, t)
                If iFID < 0 Then
                    Guide(oReader, PT_GUIMSG_GUI_FINISH_FAIL)
                    Refuse(oReader, PT_STATUS_NO_TEMPLATE)
                Else
                    Guide(oReader, PT_GUIMSG_GUI_FINISH_SUCCEED)
                    Reply(oReader, BigEndian(iFID, 2))
                End If
            End Sub)
    End Sub

    Private Function SameUser(ByVal bA() As Byte, ByVal bB() As Byte) As Boolean
        ' SF600 records match by length and user data (bytes 0 to 15); the name may differ.
        Return bA.Take(16).SequenceEqual(bB.Take(16))
    End Function

    Private Function EncryCode(ByVal szCode As String) As Byte()
        ' The login code as the reader expects it: each character XORed with the next, then the
        ' last character as it is.
        Dim bCode As New List(Of Byte)
        For i As Integer = 0 To szCode.Length - 2
            bCode.Add(CByte(AscW(szCode(i)) Xor AscW(szCode(i + 1))))
        Next
        bCode.Add(CByte(AscW(szCode(szCode.Length - 1))))
        Return bCode.ToArray()
    End Function

    Private Sub Handle(ByVal bAddress As Byte, ByVal bFunc As Byte, ByVal bData() As Byte)
        Dim oTargets As List(Of Reader)
        SyncLock m_oLock
            If bFunc = &H17 Then
                ' Silence: every reader but the excepted address stops answering until it is
                ' turned off; the first reader confirms.
                For Each oReader In m_oReaders
                    oReader.Silent = bData(0) = 1 AndAlso Not (bData.Length > 1 AndAlso oReader.Address = bData(1))
                Next
                Reply(m_oReaders(0))
                Return
            End If
            If bFunc = &H0 AndAlso bAddress = 0 Then
                ' A poll to address 0 reaches every reader on the bus (or the one at the address
                ' given as data).
                oTargets = m_oReaders.FindAll(Function(r) Not r.Silent AndAlso (bData.Length = 0 OrElse r.Address = bData(0)))
            ElseIf bFunc = &H2 AndAlso bData.Length = 5 Then
                Dim iXID As Integer = (CInt(bData(1)) << 24) Or (CInt(bData(2)) << 16) Or (CInt(bData(3)) << 8) Or bData(4)
                oTargets = m_oReaders.FindAll(Function(r) r.XID = iXID).Take(1).ToList()
            Else
                oTargets = m_oReaders.FindAll(Function(r) r.Address = bAddress AndAlso Not r.Silent).Take(1).ToList()
            End If
        End SyncLock
        For Each oReader In oTargets
            HandleReader(oReader, bFunc, bData)
        Next
    End Sub

    Private Sub HandleReader(ByVal oReader As Reader, ByVal bFunc As Byte, ByVal bData() As Byte)
        If bFunc = &H1B Then
            ' Cancel: stops a biometric command in progress, which then sends no answer.
            m_bCancel = True
            If m_oBioThread IsNot Nothing Then m_oBioThread.Join()
            Send(oReader.Address, &H1B, Nothing)
            Return
        End If
        If m_oBioThread IsNot Nothing AndAlso m_oBioThread.IsAlive Then
            Refuse(oReader, ERR_DENY)
            Return
        End If
        Dim bNeedLogin As Boolean = m_szModel = "PGM-T1133" AndAlso Not oReader.LoggedIn
        If bNeedLogin AndAlso bFunc > 3 Then
            Refuse(oReader, ERR_DENY)
            Return
        End If
        Select Case bFunc
            Case &H0
                Reply(oReader, CByte(If(bNeedLogin, &HFF, 0)), &H80, CByte(Math.Min(oReader.Buffered.Count, 255)))
            Case &H1
                Reply(oReader, Encoding.ASCII.GetBytes(m_szModel & " SmaFinger stand-in V1.0" & vbNullChar))
            Case &H2
                oReader.Address = bData(0)
                Reply(oReader)
            Case &H3
                If bData.SequenceEqual(EncryCode(m_szPassword)) Then
                    oReader.LoggedIn = True
                    Reply(oReader)
                Else
                    Refuse(oReader, ERR_DENY)
                End If
            Case &H7
                Try
                    Dim dtSet As New DateTime(2000 + bData(0), bData(1), bData(2), bData(3), bData(4), bData(5))
                    oReader.ClockOffset = dtSet - DateTime.Now
                    Reply(oReader)
                Catch ex As Exception
                    Refuse(oReader, ERR_OUT_OF_RANGE)
                End Try
            Case &H8
                Reply(oReader, GNetPlusPackage.GNetDateConvert(DateTime.Now + oReader.ClockOffset))
            Case &H9
                Dim iAddr As Integer = (CInt(bData(0)) << 8) Or bData(1)
                If iAddr + bData(2) > oReader.Registers.Length Then
                    Refuse(oReader, ERR_OUT_OF_RANGE)
                Else
                    Reply(oReader, oReader.Registers.Skip(iAddr).Take(bData(2)).ToArray())
                End If
            Case &HA
                Dim iAddr As Integer = (CInt(bData(0)) << 8) Or bData(1)
                If iAddr + bData.Length - 2 > oReader.Registers.Length Then
                    Refuse(oReader, ERR_OUT_OF_RANGE)
                Else
                    Array.Copy(bData, 2, oReader.Registers, iAddr, bData.Length - 2)
                    Reply(oReader)
                End If
            Case &HB
                Reply(oReader, BigEndian(oReader.Records.Count, 2))
            Case &HC, &HD
                If bFunc = &HC Then oReader.RecordCursor = 0
                If oReader.RecordCursor < oReader.Records.Count Then
                    Reply(oReader, oReader.Records(oReader.RecordCursor))
                    oReader.RecordCursor += 1
                Else
                    Refuse(oReader, ERR_EMPTY)
                End If
            Case &HE
                oReader.ErasedRecords = oReader.Records
                oReader.Records = New List(Of Byte())
                Reply(oReader)
            Case &HF
                If oReader.Records.Count >= MAX_RECORDS Then
                    Refuse(oReader, ERR_OUT_OF_RANGE)
                Else
                    oReader.Records.Add(bData)
                    Reply(oReader)
                End If
            Case &H10
                oReader.Records.InsertRange(0, oReader.ErasedRecords)
                oReader.ErasedRecords = New List(Of Byte())
                Reply(oReader)
            Case &H11
                ' Relay open time in seconds.
                Reply(oReader)
            Case &H14
                ' The sensor reads 25.5 degrees: 255 tenths when asked for tenths, else whole
                ' half-degrees.
                Reply(oReader, BigEndian(If(bData.Length > 0 AndAlso bData(0) = 1, 255, 51), 2))
            Case &H15
                If oReader.Buffered.Count = 0 Then
                    Refuse(oReader, ERR_EMPTY)
                Else
                    Reply(oReader, oReader.Buffered.Dequeue())
                End If
            Case &H16
                Reply(oReader, BigEndian(oReader.XID, 4))
            Case &H18
                oReader.Beeps += bData(0)
                Reply(oReader)
            Case &H1E
                oReader.AutoMode = True
                oReader.LED = 0
                Reply(oReader)
            Case &H3F
                oReader.AutoMode = bData(0) = 1
                Reply(oReader)
            Case &HA0
                Dim bStore As Boolean = bData.Length > 0 AndAlso bData(0) = 0
                RunBio(oReader, Sub() Enroll(oReader, bStore))
            Case &HA1
                Dim iFID As Integer = (CInt(bData(0)) << 8) Or bData(1)
                Dim bAgainst() As Byte = Nothing
                If iFID = &HFFFF Then
                    bAgainst = RegisterTemplate(oReader)
                ElseIf oReader.Templates.ContainsKey(iFID) Then
                    bAgainst = oReader.Templates(iFID)
                End If
                If bAgainst Is Nothing Then
                    Refuse(oReader, PT_STATUS_NO_TEMPLATE)
                Else
                    RunBio(oReader, Sub() Verify(oReader, bAgainst))
                End If
            Case &HA2
                Dim bTemplate() As Byte = If(bData.Length > 0 AndAlso bData(0) = 1, RegisterTemplate(oReader), Nothing)
                RunBio(oReader, Sub() Identify(oReader, bTemplate))
            Case &HA3
                Dim bTemplate() As Byte = RegisterTemplate(oReader)
                If bTemplate Is Nothing Then
                    Refuse(oReader, PT_STATUS_NO_TEMPLATE)
                Else
                    Dim iFID As Integer = StoreTemplate(oReader, bTemplate)
                    If bData.Length > 0 AndAlso oReader.CurrentUser > 0 Then
                        oReader.UserFingers(iFID) = {oReader.CurrentUser, bData(0)}
                    End If
                    Reply(oReader, BigEndian(iFID, 2))
                End If
            Case &HA4
                Dim iFID As Integer = (CInt(bData(0)) << 8) Or bData(1)
                If oReader.Templates.ContainsKey(iFID) Then
                    SetRegisterTemplate(oReader, oReader.Templates(iFID))
                    Reply(oReader)
                Else
                    Refuse(oReader, PT_STATUS_NO_TEMPLATE)
                End If
            Case &HAF
                Dim bInfo As New List(Of Byte)
                For Each iValue In {BIO_TIMEOUT_MS, 512, 2, 1000}
                    bInfo.AddRange(BitConverter.GetBytes(CUShort(iValue)))
                Next
                Reply(oReader, bInfo.ToArray())
            Case &HD0 To &HD8
                HandleUser(oReader, bFunc, bData)
            Case Else
                Refuse(oReader, ERR_ILLEGAL)
        End Select
    End Sub

    ''' <summary>
    ''' User records: the SF500 layout keeps finger number, length and data per FID; the SF600 NET
    ''' layout keeps 32-byte user records with fingers stored under them.
    ''' </summary>
    Private Sub HandleUser(ByVal oReader As Reader, ByVal bFunc As Byte, ByVal bData() As Byte)
        Dim bNet As Boolean = bData.Length = 32
        Dim oUser As SF600User = Nothing
        If bNet Then oUser = oReader.Users.Find(Function(u) SameUser(u.Record, bData))
        Select Case bFunc
            Case &HD0
                If bNet Then
                    If oUser Is Nothing Then
                        oUser = New SF600User With {.Index = oReader.Users.Select(Function(u) u.Index).DefaultIfEmpty(0).Max() + 1}
                        oReader.Users.Add(oUser)
                    End If
                    oUser.Record = bData
                    oReader.CurrentUser = oUser.Index
                    Reply(oReader, BigEndian(oUser.Index, 2))
                ElseIf bData.Length = 2 Then
                    Dim iFID As Integer = (CInt(bData(0)) << 8) Or bData(1)
                    If oReader.SF500Data.ContainsKey(iFID) Then
                        Reply(oReader, oReader.SF500Data(iFID))
                    Else
                        Refuse(oReader, ERR_EMPTY)
                    End If
                Else
                    Dim iFID As Integer = (CInt(bData(0)) << 8) Or bData(1)
                    If oReader.Templates.ContainsKey(iFID) Then
                        oReader.SF500Data(iFID) = bData.Skip(2).Take(2 + bData(3)).ToArray()
                        Reply(oReader)
                    Else
                        Refuse(oReader, PT_STATUS_NO_TEMPLATE)
                    End If
                End If
            Case &HD1
                Dim oFIDs As List(Of Integer)
                If bNet Then
                    Dim iIndex As Integer = If(oUser Is Nothing, -1, oUser.Index)
                    oFIDs = oReader.UserFingers.Where(Function(f) f.Value(0) = iIndex).Select(Function(f) f.Key).ToList()
                    If oUser IsNot Nothing Then oReader.Users.Remove(oUser)
                ElseIf bData.Length = 2 Then
                    Dim iFID As Integer = (CInt(bData(0)) << 8) Or bData(1)
                    oFIDs = If(iFID = &HFFFF, oReader.Templates.Keys.ToList(), New List(Of Integer) From {iFID})
                    If iFID = &HFFFF Then oReader.Users.Clear()
                Else
                    oFIDs = oReader.SF500Data.Where(Function(f) MatchSF500(f.Value, bData)).Select(Function(f) f.Key).ToList()
                End If
                Dim bDeleted As Boolean = oUser IsNot Nothing OrElse (bData.Length = 2 AndAlso bData(0) = &HFF AndAlso bData(1) = &HFF)
                For Each iFID In oFIDs
                    bDeleted = oReader.Templates.Remove(iFID) Or bDeleted
                    oReader.SF500Data.Remove(iFID)
                    oReader.UserFingers.Remove(iFID)
                Next
                If bDeleted Then Reply(oReader) Else Refuse(oReader, PT_STATUS_NO_TEMPLATE)
            Case &HD2
                If bNet Then
                    oReader.FindList = New Queue(Of Integer)(oReader.UserFingers.Where(Function(f) oUser IsNot Nothing AndAlso f.Value(0) = oUser.Index).Select(Function(f) f.Key).OrderBy(Function(k) k))
                End If
                If bNet OrElse bData.Length = 0 Then
                    If oReader.FindList.Count = 0 Then
                        Refuse(oReader, PT_STATUS_NO_TEMPLATE)
                    Else
                        Dim iFID As Integer = oReader.FindList.Dequeue()
                        Reply(oReader, New Byte() {CByte(oReader.UserFingers(iFID)(1))}.Concat(BigEndian(iFID, 2)).ToArray())
                    End If
                Else
                    FindSF500(oReader, bData, 0)
                End If
            Case &HD3
                Reply(oReader, BigEndian(oReader.Templates.Count, 2))
            Case &HD4
                oReader.NextUser = 0
                Reply(oReader, CByte(Math.Min(oReader.Users.Count, 255)))
            Case &HD5
                If bData.Length > 0 Then
                    FindSF500(oReader, bData, oReader.LastFindFID)
                ElseIf oReader.NextUser < oReader.Users.Count Then
                    Reply(oReader, oReader.Users(oReader.NextUser).Record)
                    oReader.NextUser += 1
                Else
                    Reply(oReader, 255)
                End If
            Case &HD6
                Dim iIndex As Integer = (CInt(bData(0)) << 24) Or (CInt(bData(1)) << 16) Or (CInt(bData(2)) << 8) Or bData(3)
                oUser = oReader.Users.Find(Function(u) u.Index = iIndex)
                If oUser Is Nothing Then Reply(oReader, 255) Else Reply(oReader, oUser.Record)
            Case &HD7
                If oUser Is Nothing Then
                    Refuse(oReader, PT_STATUS_NO_TEMPLATE)
                Else
                    Dim iCount As Integer = oReader.UserFingers.Values.Where(Function(f) f(0) = oUser.Index).Count()
                    Reply(oReader, BigEndian(oUser.Index, 2).Concat(BigEndian(iCount, 2)).ToArray())
                End If
            Case Else
                Refuse(oReader, ERR_ILLEGAL)
        End Select
    End Sub

    Private Function MatchSF500(ByVal bStored() As Byte, ByVal bSearch() As Byte) As Boolean
        ' bSearch holds finger number (1-based, 0 for any finger), length and data.
        Dim iLen As Integer = Math.Min(bSearch(1), bSearch.Length - 2)
        Return (bSearch(0) = 0 OrElse bSearch(0) = bStored(0)) AndAlso bStored(1) = iLen AndAlso
               bStored.Skip(2).Take(iLen).SequenceEqual(bSearch.Skip(2).Take(iLen))
    End Function

    Private Sub FindSF500(ByVal oReader As Reader, ByVal bSearch() As Byte, ByVal iAfter As Integer)
        Dim iFID As Integer = oReader.SF500Data.Where(Function(f) f.Key > iAfter AndAlso MatchSF500(f.Value, bSearch)).Select(Function(f) f.Key).DefaultIfEmpty(-1).Min()
        If iFID < 0 Then
            Refuse(oReader, PT_STATUS_NO_TEMPLATE)
        Else
            oReader.LastFindFID = iFID
            Reply(oReader, BigEndian(iFID, 2))
        End If
    End Sub
End Module
