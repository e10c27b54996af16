''' <summary>
''' The Mifare card writer on the GNetPlus protocol. It keeps the MifareCard it was given in step
''' with the card in the field: class and serial on select, the authenticated sector and key type
''' on login, each block read or written, access conditions and the keys that worked.
''' Commands to the reader (data bytes after the function code):
'''   &amp;H40 Request   [mode]                          -> ATQA, 2 bytes high first (&amp;H0400: 1K)
'''   &amp;H41 Select    -                               -> ATQA (2 bytes) and serial (4 bytes)
'''   &amp;H42 Login     [sector, key type &amp;H60/&amp;H61, key (6 bytes)]
'''   &amp;H43 Read      [sector, block]                 -> 16 bytes
'''   &amp;H44 Write     [sector, block, 16 bytes]
'''   &amp;H46 Auto mode [1 on / 0 off]: while on, the reader sends transfer packets [1] when a card
'''                  comes into the field and [0] when it leaves.
''' A refused command answers NAK with the error code (&amp;HE7 no card, &amp;HCC authentication,
''' &amp;HD2 not authenticated, &amp;HDE access denied).
''' </summary>
Public Class MifareReader
    Inherits GNetPlusProtocol

    Public Enum iCARD_EVENTS
        iCardRemove = 0
        iCardPresent = 1
    End Enum

    ''' <summary>
    ''' Value operations; MifareCard checks any other as a decrement.
    ''' </summary>
    Public Enum bMifareOptConstants As Byte
        MIFARE_OPT_INC = &HC1
    End Enum

    Public Event OnCardEvent(ByVal iEvent As iCARD_EVENTS)

    Private Const BLOCK_SIZE As Integer = 16
    Private ReadOnly m_oCard As MifareCard
    Private ReadOnly m_szTryKeys As New List(Of String)

    Public Sub New(ByVal oCard As MifareCard)
        If Environment.OSVersion.Platform = PlatformID.WinCE Then
            setCommPort(New CECommPort)
        Else
            setCommPort(New WinCommPort)
        End If
        m_oCard = oCard
    End Sub

    Public ReadOnly Property CommPort() As clsCommPort
        Get
            Return CType(m_oCommPort, clsCommPort)
        End Get
    End Property

    Public Sub mfAddTryKey(ByVal szKey As String)
        If Len(szKey) = 12 AndAlso Not m_szTryKeys.Contains(szKey) Then m_szTryKeys.Add(szKey)
    End Sub

    Public Sub mfRemoveAllTryKey()
        m_szTryKeys.Clear()
    End Sub

    Public Function mfAutoMode(ByVal bEnable As Boolean) As Boolean
        Return Query(&H46, CByte(IIf(bEnable, 1, 0)))
    End Function

    ''' <summary>
    ''' The card type of the card answering in the field, 0 when none answers.
    ''' </summary>
    Public Function mfRequestEx(Optional ByVal bMode As Byte = 0) As Integer
        Dim iType As Integer = 0
        ' A request starts the card over: any login to a sector is gone.
        m_oCard.bIsAuthenticated = False
        If Query(&H40, bMode) Then GetReplyValue(iType)
        Return iType
    End Function

    ''' <summary>
    ''' Selects the card in the field into MifareCard; returns its class, 0 when none answers.
    ''' </summary>
    Public Function mfSelectCardEx() As Integer
        Dim bData() As Byte = Nothing
        If Query(&H41) AndAlso GetReplyValue(bData) AndAlso bData IsNot Nothing AndAlso bData.Length = 6 Then
            ' The same card selected again keeps what is known of it: its keys and blocks.
            If m_oCard.CardClass = MifareCard.CardTypeConstants.MIFARE_None OrElse m_oCard.getIDStr() <> BitConverter.ToString(bData, 2).Replace("-", "") Then
                m_oCard.CardClass = CType((CInt(bData(0)) << 8) Or bData(1), MifareCard.CardTypeConstants)
                m_oCard.CardID = bData.Skip(2).ToArray()
            End If
            m_oCard.bIsAuthenticated = False
            m_oCard.bIsSelected = True
            Return m_oCard.CardClass
        End If
        m_oCard.setHalt()
        m_oCard.bIsSelected = False
        Return 0
    End Function

    Private Shared Function KeyBytes(ByVal szKey As String) As Byte()
        Dim bKey(5) As Byte
        For i As Integer = 0 To 5
            bKey(i) = CByte("&H" & szKey.Substring(i * 2, 2))
        Next
        Return bKey
    End Function

    Private Function mfLogin(ByVal iSector As Integer, ByVal iKeyType As MifareCard.KeyTypeConstants, ByVal szKey As String) As Boolean
        Dim bParam(7) As Byte
        bParam(0) = CByte(iSector)
        bParam(1) = iKeyType
        Array.Copy(KeyBytes(szKey), 0, bParam, 2, 6)
        m_oCard.bIsAuthenticated = False
        If Not Query(&H42, bParam) Then Return False
        m_oCard.bIsAuthenticated = True
        m_oCard.nCurSectorNum = iSector
        m_oCard.nCurKeyType = iKeyType
        m_oCard.setKEY(szKey, iKeyType, iSector)
        Return True
    End Function

    Private Function TrailerBlock(ByVal iSector As Integer) As Integer
        Dim iBlocks As Integer
        m_oCard.getSectorSize(iSector, iBlocks)
        Return iBlocks - 1
    End Function

    Private Function IsAllowed(ByVal iSector As Integer, ByVal iBlock As Integer, ByVal iKeyType As MifareCard.KeyTypeConstants, ByVal bWrite As Boolean) As Boolean
        If bWrite Then Return m_oCard.isWritable(iSector, iBlock, iKeyType)
        Return m_oCard.isReadable(iSector, iBlock, iKeyType)
    End Function

    ''' <summary>
    ''' Logs in to the sector with a key that may read (or write) the block: szKey when given,
    ''' else the card's own keys, the try keys and the factory key. A block below 0 means the
    ''' sector trailer.
    ''' </summary>
    Private Function mfGetAccess(ByVal iSector As Integer, ByVal iBlock As Integer, ByVal szKey As String, ByVal bWrite As Boolean, Optional ByVal iOnlyType As MifareCard.KeyTypeConstants = MifareCard.KeyTypeConstants.KEY_NONE) As Boolean
        If m_oCard.CardClass = MifareCard.CardTypeConstants.MIFARE_None Then mfSelectCardEx()
        If m_oCard.CardClass = MifareCard.CardTypeConstants.MIFARE_None Then Return False
        If iBlock < 0 Then iBlock = TrailerBlock(iSector)
        If m_oCard.bIsAuthenticated AndAlso m_oCard.nCurSectorNum = iSector AndAlso m_oCard.hasReadAccess(iSector, iBlock) _
            AndAlso (szKey & "" = "" OrElse szKey = m_oCard.getKey(iSector, m_oCard.nCurKeyType)) _
            AndAlso (iOnlyType = MifareCard.KeyTypeConstants.KEY_NONE OrElse iOnlyType = m_oCard.nCurKeyType) _
            AndAlso IsAllowed(iSector, iBlock, m_oCard.nCurKeyType, bWrite) Then Return True
        For Each iKeyType In {MifareCard.KeyTypeConstants.KEY_A, MifareCard.KeyTypeConstants.KEY_B}
            If iOnlyType <> MifareCard.KeyTypeConstants.KEY_NONE AndAlso iKeyType <> iOnlyType Then Continue For
            Dim szKeys As New List(Of String)
            If szKey & "" <> "" Then
                szKeys.Add(szKey)
            Else
                szKeys.Add(m_oCard.getKey(iSector, iKeyType))
                szKeys.AddRange(m_szTryKeys)
                szKeys.Add(MifareCard.DEFAULT_NEWCARD_KEY)
            End If
            For Each szTry In szKeys.Distinct()
                If Len(szTry) = 12 AndAlso mfLogin(iSector, iKeyType, szTry) AndAlso mfGetAccessCondition() _
                    AndAlso IsAllowed(iSector, iBlock, iKeyType, bWrite) Then Return True
            Next
        Next
        Return False
    End Function

    Public Function mfGetReadable(ByVal iSector As Integer, ByVal iBlock As Integer, Optional ByVal szKey As String = "") As Boolean
        Return mfGetAccess(iSector, iBlock, szKey, False)
    End Function

    Public Function mfGetWritable(ByVal iSector As Integer, ByVal iBlock As Integer, Optional ByVal szKey As String = "") As Boolean
        Return mfGetAccess(iSector, iBlock, szKey, True)
    End Function

    ''' <summary>
    ''' Reads the trailer of the logged-in sector and hands its access codes (C1 + 2*C2 + 4*C3
    ''' per block) and general purpose byte to MifareCard.
    ''' </summary>
    Public Function mfGetAccessCondition() As Boolean
        Dim bTrailer() As Byte = Nothing
        If Not m_oCard.bIsAuthenticated Then Return False
        Dim iSector As Integer = m_oCard.nCurSectorNum
        If Not mfReadBlock(iSector, TrailerBlock(iSector), bTrailer) Then Return False
        Dim iC1 As Integer = bTrailer(7) >> 4, iC2 As Integer = bTrailer(8) And &HF, iC3 As Integer = bTrailer(8) >> 4
        If (iC1 Xor (bTrailer(6) And &HF)) <> &HF OrElse (iC2 Xor (bTrailer(6) >> 4)) <> &HF OrElse (iC3 Xor (bTrailer(7) And &HF)) <> &HF Then Return False
        Dim bAccess(4) As Byte
        For i As Integer = 0 To 3
            bAccess(i) = CByte(((iC1 >> i) And 1) Or (((iC2 >> i) And 1) << 1) Or (((iC3 >> i) And 1) << 2))
        Next
        bAccess(4) = bTrailer(9)
        m_oCard.setAccessCondition(bAccess)
        Return True
    End Function

    ''' <summary>
    ''' Writes the trailer of the logged-in sector: key A, the access codes of blocks 0 to 3
    ''' (C1 + 2*C2 + 4*C3), the general purpose byte and key B.
    ''' </summary>
    Public Function mfAccessCondition(ByVal szKeyA As String, ByVal szKeyB As String, ByVal bCB0 As Byte, ByVal bCB1 As Byte, ByVal bCB2 As Byte, ByVal bCB3 As Byte, Optional ByVal bGPB As Byte = 0) As Boolean
        If Not m_oCard.bIsAuthenticated OrElse Len(szKeyA) <> 12 OrElse Len(szKeyB) <> 12 Then Return False
        Dim iSector As Integer = m_oCard.nCurSectorNum
        Dim bCodes() As Byte = {bCB0, bCB1, bCB2, bCB3}
        Dim iC1, iC2, iC3 As Integer
        For i As Integer = 0 To 3
            iC1 = iC1 Or ((bCodes(i) And 1) << i)
            iC2 = iC2 Or (((bCodes(i) >> 1) And 1) << i)
            iC3 = iC3 Or (((bCodes(i) >> 2) And 1) << i)
        Next
        Dim bTrailer(BLOCK_SIZE - 1) As Byte
        Array.Copy(KeyBytes(szKeyA), 0, bTrailer, 0, 6)
        bTrailer(6) = CByte(((iC2 Xor &HF) << 4) Or (iC1 Xor &HF))
        bTrailer(7) = CByte((iC1 << 4) Or (iC3 Xor &HF))
        bTrailer(8) = CByte((iC3 << 4) Or iC2)
        bTrailer(9) = bGPB
        Array.Copy(KeyBytes(szKeyB), 0, bTrailer, 10, 6)
        If Not mfWriteBlock(iSector, TrailerBlock(iSector), bTrailer) Then Return False
        m_oCard.setKEY(szKeyA, MifareCard.KeyTypeConstants.KEY_A, iSector)
        m_oCard.setKEY(szKeyB, MifareCard.KeyTypeConstants.KEY_B, iSector)
        m_oCard.setAccessCondition(New Byte() {bCB0, bCB1, bCB2, bCB3, bGPB})
        Return True
    End Function

    Private Function mfReadBlock(ByVal iSector As Integer, ByVal iBlock As Integer, ByRef bBlock() As Byte) As Boolean
        If Not (Query(&H43, New Byte() {CByte(iSector), CByte(iBlock)}) AndAlso GetReplyValue(bBlock) AndAlso bBlock.Length = BLOCK_SIZE) Then
            m_oCard.bIsAuthenticated = False
            Return False
        End If
        m_oCard.setBlock(iSector, iBlock, bBlock)
        Return True
    End Function

    Private Function mfWriteBlock(ByVal iSector As Integer, ByVal iBlock As Integer, ByVal bBlock() As Byte) As Boolean
        Dim bParam(BLOCK_SIZE + 1) As Byte
        bParam(0) = CByte(iSector)
        bParam(1) = CByte(iBlock)
        Array.Copy(bBlock, 0, bParam, 2, BLOCK_SIZE)
        If Not Query(&H44, bParam) Then
            m_oCard.bIsAuthenticated = False
            Return False
        End If
        m_oCard.setBlock(iSector, iBlock, bBlock)
        Return True
    End Function

    ''' <summary>
    ''' Reads a block with whatever key may read it; the 16 bytes (or iLength of them) land in
    ''' bData from iStart on.
    ''' </summary>
    Public Function mfReadEx(ByVal bSector As Byte, ByVal bBlock As Byte, ByRef bData() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Return mfReadWith(bSector, MifareCard.KeyTypeConstants.KEY_NONE, "", bBlock, bData, iLength, iStart)
    End Function

    Public Function mfReadEx(ByVal bSector As Byte, ByVal iKeyType As MifareCard.KeyTypeConstants, ByVal szKey As String, ByVal bBlock As Byte, ByRef bData() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Return mfReadWith(bSector, iKeyType, szKey, bBlock, bData, iLength, iStart)
    End Function

    Private Function mfReadWith(ByVal iSector As Integer, ByVal iKeyType As MifareCard.KeyTypeConstants, ByVal szKey As String, ByVal iBlock As Integer, ByRef bData() As Byte, ByVal iLength As Integer, ByVal iStart As Integer) As Boolean
        Dim bBlock() As Byte = Nothing
        If Not (mfGetAccess(iSector, iBlock, szKey, False, iKeyType) AndAlso mfReadBlock(iSector, iBlock, bBlock)) Then Return False
        If iLength < 0 OrElse iLength > BLOCK_SIZE Then iLength = BLOCK_SIZE
        If bData Is Nothing OrElse bData.Length < iStart + iLength Then ReDim Preserve bData(iStart + iLength - 1)
        Array.Copy(bBlock, 0, bData, iStart, iLength)
        Return True
    End Function

    ''' <summary>
    ''' Writes iLength bytes of bData from iStart on (all when -1, at most 16) into a block, the
    ''' rest of the block zero, with whatever key may write it.
    ''' </summary>
    Public Function mfWriteEx(ByVal bSector As Byte, ByVal bBlock As Byte, ByVal bData() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Return mfWriteWith(bSector, MifareCard.KeyTypeConstants.KEY_NONE, "", bBlock, bData, iLength, iStart)
    End Function

    Public Function mfWriteEx(ByVal bSector As Byte, ByVal iKeyType As MifareCard.KeyTypeConstants, ByVal szKey As String, ByVal bBlock As Byte, ByVal bData() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Return mfWriteWith(bSector, iKeyType, szKey, bBlock, bData, iLength, iStart)
    End Function

    Private Function mfWriteWith(ByVal iSector As Integer, ByVal iKeyType As MifareCard.KeyTypeConstants, ByVal szKey As String, ByVal iBlock As Integer, ByVal bData() As Byte, ByVal iLength As Integer, ByVal iStart As Integer) As Boolean
        If bData Is Nothing Then Return False
        If iLength < 0 Then iLength = bData.Length - iStart
        Dim bBlock(BLOCK_SIZE - 1) As Byte
        Array.Copy(bData, iStart, bBlock, 0, Math.Min(iLength, BLOCK_SIZE))
        Return mfGetAccess(iSector, iBlock, szKey, True, iKeyType) AndAlso mfWriteBlock(iSector, iBlock, bBlock)
    End Function

    ''' <summary>
    ''' Card events arrive as transfer packets: [1] a card came into the field, [0] it left.
    ''' </summary>
    Protected Overrides Sub doReceiverEvent(ByVal bValue() As Byte)
        MyBase.doReceiverEvent(bValue)
        If bValue.Length <> 1 Then Return
        If bValue(0) = 0 Then
            m_oCard.setHalt()
            m_oCard.bIsSelected = False
            RaiseEvent OnCardEvent(iCARD_EVENTS.iCardRemove)
        Else
            RaiseEvent OnCardEvent(iCARD_EVENTS.iCardPresent)
        End If
    End Sub
End Class
