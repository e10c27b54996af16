' Stand-in for the Mifare card reader (PGM-T0487) with a Mifare 1K card in its field (devices, not
' rebuilt here): a console program that listens on a loopback TCP port and answers GNetPlus frames.
' The card holds 16 sectors of 4 blocks; a blank card has the factory keys (FFFFFFFFFFFF) and the
' transport access bits. Every login is checked against the trailer's keys, every read and write
' against the trailer's access bits, and a trailer write changes keys and bits.
' The commands are those written at the top of the MifareReader class (src/CYTEREN.NCF.Mifare).
'
' Usage: MifareReaderStandIn --port N [--card FILE] [--uid 1A2B3C4D]
'   --card keeps the card's 1024 bytes in FILE between runs (a blank card when FILE is missing).
' Lines on standard input: "remove" (take the card away), "put" (put it back), "quit".
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports CYTEREN.NCF

Module MifareReaderStandIn
    Const ACK As Byte = &H6
    Const NAK As Byte = &H15
    Const TRANSFER As Byte = &H12
    Const ERR_AUTHENTICATION As Byte = &HCC
    Const ERR_NOT_AUTHENTICATED As Byte = &HD2
    Const ERR_ACCESS As Byte = &HDE
    Const ERR_NO_TAG As Byte = &HE7
    Const ERR_WRONG_PARAMETER As Byte = &HEF
    Const ERR_ILLEGAL As Byte = &HE4
    Const KEY_A As Byte = &H60
    Const KEY_B As Byte = &H61

    ' Rights per access code (C1 + 2*C2 + 4*C3): for data blocks who may read and write; for a
    ' trailer who may write the access bits and keys and who may read key B.
    Private ReadOnly DATA_READ() As String = {"AB", "AB", "AB", "AB", "AB", "B", "B", ""}
    Private ReadOnly DATA_WRITE() As String = {"AB", "B", "", "B", "", "", "B", ""}
    Private ReadOnly TRAILER_WRITE() As String = {"", "", "", "", "A", "B", "B", ""}
    Private ReadOnly KEYB_READ() As String = {"A", "", "A", "", "A", "", "", ""}

    Private m_bCard(1023) As Byte
    Private m_szCardFile As String
    Private m_bPresent As Boolean = True
    Private m_bAutoMode As Boolean
    Private m_iAuthSector As Integer = -1
    Private m_bAuthKey As Byte
    Private ReadOnly m_oLock As New Object
    Private m_oStream As NetworkStream

    Sub Main(ByVal args() As String)
        Dim iPort As Integer = 0
        Dim szUID As String = "1A2B3C4D"
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : iPort = CInt(args(i + 1))
                Case "--card" : m_szCardFile = args(i + 1)
                Case "--uid" : szUID = args(i + 1)
            End Select
        Next
        If m_szCardFile IsNot Nothing AndAlso File.Exists(m_szCardFile) Then
            m_bCard = File.ReadAllBytes(m_szCardFile)
        Else
            BlankCard(szUID)
        End If
        Dim oListener As New TcpListener(IPAddress.Loopback, iPort)
        oListener.Start()
        Console.WriteLine("Mifare reader stand-in PGM-T0487 on " & oListener.LocalEndpoint.ToString())
        Dim oInput As New Thread(AddressOf ReadConsole) With {.IsBackground = True}
        oInput.Start()
        Do
            Dim oClient = oListener.AcceptTcpClient()
            Dim oServe As New Thread(Sub() Serve(oClient)) With {.IsBackground = True}
            oServe.Start()
        Loop
    End Sub

    Private Sub BlankCard(ByVal szUID As String)
        For i As Integer = 0 To 3
            m_bCard(i) = CByte("&H" & szUID.Substring(i * 2, 2))
            m_bCard(4) = m_bCard(4) Xor m_bCard(i)
        Next
        m_bCard(5) = &H8
        m_bCard(6) = &H4
        m_bCard(7) = &H0
        For iSector As Integer = 0 To 15
            Dim iTrailer As Integer = iSector * 64 + 48
            For i As Integer = 0 To 5
                m_bCard(iTrailer + i) = &HFF
                m_bCard(iTrailer + 10 + i) = &HFF
            Next
            m_bCard(iTrailer + 6) = &HFF
            m_bCard(iTrailer + 7) = &H7
            m_bCard(iTrailer + 8) = &H80
            m_bCard(iTrailer + 9) = &H69
        Next
    End Sub

    Private Sub ReadConsole()
        Dim szLine As String = Console.ReadLine()
        Do While szLine IsNot Nothing
            SyncLock m_oLock
                Select Case szLine.Trim()
                    Case "remove"
                        m_bPresent = False
                        m_iAuthSector = -1
                        If m_bAutoMode Then Send(TRANSFER, New Byte() {0})
                    Case "put"
                        m_bPresent = True
                        If m_bAutoMode Then Send(TRANSFER, New Byte() {1})
                    Case "quit"
                        Environment.Exit(0)
                End Select
            End SyncLock
            szLine = Console.ReadLine()
        Loop
    End Sub

    Private Sub Serve(ByVal oClient As TcpClient)
        Dim oPkg As New GNetPlusPackage
        Dim oStream As NetworkStream = oClient.GetStream()
        Try
            Dim iByte As Integer = oStream.ReadByte()
            Do While iByte >= 0
                If oPkg.GNetPlusAppend(CByte(iByte)) Then
                    SyncLock m_oLock
                        ' Answers go back on the connection the command came on; card events go
                        ' to the last one used.
                        m_oStream = oStream
                        Handle(oPkg.QueryFunc, oPkg.Datas)
                    End SyncLock
                    oPkg.ClearPackage()
                ElseIf oPkg.IsFullSize OrElse (oPkg.GetSize() = 1 AndAlso iByte <> 1) Then
                    oPkg.ClearPackage()
                End If
                iByte = oStream.ReadByte()
            Loop
        Catch ex As Exception
        End Try
        oClient.Close()
    End Sub

    Private Sub Send(ByVal bFunc As Byte, ByVal bData() As Byte)
        If m_oStream Is Nothing Then Return
        Dim oPkg As New GNetPlusPackage
        oPkg.QueryFunc = bFunc
        oPkg.Datas = bData
        Dim bFrame = oPkg.getBuffer()
        Try
            m_oStream.Write(bFrame, 0, bFrame.Length)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Reply(ParamArray bData() As Byte)
        Send(ACK, bData)
    End Sub

    Private Sub Refuse(ByVal bCode As Byte)
        Send(NAK, New Byte() {bCode})
    End Sub

    ''' <summary>
    ''' The access code of a block of the sector, from the trailer's three access bytes; -1 when
    ''' the bytes are not consistent.
    ''' </summary>
    Private Function AccessCode(ByVal iSector As Integer, ByVal iBlock As Integer) As Integer
        Dim iTrailer As Integer = iSector * 64 + 48
        Dim iC1 As Integer = m_bCard(iTrailer + 7) >> 4, iC2 As Integer = m_bCard(iTrailer + 8) And &HF, iC3 As Integer = m_bCard(iTrailer + 8) >> 4
        If (iC1 Xor (m_bCard(iTrailer + 6) And &HF)) <> &HF OrElse (iC2 Xor (m_bCard(iTrailer + 6) >> 4)) <> &HF OrElse (iC3 Xor (m_bCard(iTrailer + 7) And &HF)) <> &HF Then Return -1
        Return ((iC1 >> iBlock) And 1) Or (((iC2 >> iBlock) And 1) << 1) Or (((iC3 >> iBlock) And 1) << 2)
    End Function

    Private Function Allowed(ByVal szRights() As String, ByVal iSector As Integer, ByVal iBlock As Integer) As Boolean
        Dim iCode As Integer = AccessCode(iSector, iBlock)
        Return iCode >= 0 AndAlso szRights(iCode).Contains(If(m_bAuthKey = KEY_A, "A", "B"))
    End Function

    Private Sub SaveCard()
        If m_szCardFile IsNot Nothing Then File.WriteAllBytes(m_szCardFile, m_bCard)
    End Sub

    Private Sub Handle(ByVal bFunc As Byte, ByVal bData() As Byte)
        Select Case bFunc
            Case &H0
                Reply(0, &H80, 0)
                Return
            Case &H1
                Reply(Encoding.ASCII.GetBytes("PGM-T0487 Mifare reader stand-in V1.0"))
                Return
            Case &H1B
                Send(&H1B, Nothing)
                Return
            Case &H46
                m_bAutoMode = bData.Length > 0 AndAlso bData(0) = 1
                Reply()
                Return
        End Select
        If Not m_bPresent Then
            Refuse(ERR_NO_TAG)
            Return
        End If
        Select Case bFunc
            Case &H40, &H41
                m_iAuthSector = -1
                If bFunc = &H40 Then Reply(4, 0) Else Reply(4, 0, m_bCard(0), m_bCard(1), m_bCard(2), m_bCard(3))
            Case &H42
                Dim iSector As Integer = bData(0)
                If iSector > 15 OrElse bData.Length <> 8 OrElse (bData(1) <> KEY_A AndAlso bData(1) <> KEY_B) Then
                    Refuse(ERR_WRONG_PARAMETER)
                    Return
                End If
                Dim iKey As Integer = iSector * 64 + 48 + If(bData(1) = KEY_A, 0, 10)
                If m_bCard.Skip(iKey).Take(6).SequenceEqual(bData.Skip(2)) Then
                    m_iAuthSector = iSector
                    m_bAuthKey = bData(1)
                    Reply()
                Else
                    m_iAuthSector = -1
                    Refuse(ERR_AUTHENTICATION)
                End If
            Case &H43, &H44
                Dim iSector As Integer = bData(0), iBlock As Integer = bData(1)
                If iBlock > 3 OrElse (bFunc = &H44 AndAlso bData.Length <> 18) Then
                    Refuse(ERR_WRONG_PARAMETER)
                ElseIf m_iAuthSector <> iSector Then
                    Refuse(ERR_NOT_AUTHENTICATED)
                ElseIf bFunc = &H43 Then
                    ReadBlock(iSector, iBlock)
                Else
                    WriteBlock(iSector, iBlock, bData.Skip(2).ToArray())
                End If
            Case Else
                Refuse(ERR_ILLEGAL)
        End Select
    End Sub

    Private Sub ReadBlock(ByVal iSector As Integer, ByVal iBlock As Integer)
        Dim bBlock() As Byte = m_bCard.Skip(iSector * 64 + iBlock * 16).Take(16).ToArray()
        If iBlock = 3 Then
            ' Key A never reads back; key B only where the access bits let it.
            Array.Clear(bBlock, 0, 6)
            If Not Allowed(KEYB_READ, iSector, 3) Then Array.Clear(bBlock, 10, 6)
            Reply(bBlock)
        ElseIf Allowed(DATA_READ, iSector, iBlock) Then
            Reply(bBlock)
        Else
            Refuse(ERR_ACCESS)
        End If
    End Sub

    Private Sub WriteBlock(ByVal iSector As Integer, ByVal iBlock As Integer, ByVal bBlock() As Byte)
        Dim bAllowed As Boolean
        If iSector = 0 AndAlso iBlock = 0 Then
            bAllowed = False
        ElseIf iBlock = 3 Then
            bAllowed = Allowed(TRAILER_WRITE, iSector, 3)
        Else
            bAllowed = Allowed(DATA_WRITE, iSector, iBlock)
        End If
        If Not bAllowed Then
            Refuse(ERR_ACCESS)
            Return
        End If
        Array.Copy(bBlock, 0, m_bCard, iSector * 64 + iBlock * 16, 16)
        SaveCard()
        Reply()
    End Sub
End Module
