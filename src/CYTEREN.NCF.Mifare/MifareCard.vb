''' <summary>
''' Keeps an in-memory image of a MIFARE card, sized by card class, with per-block read flags,
''' per-block access-condition codes, per-sector keys and general-purpose bytes, and answers
''' permission questions from a fixed eight-row access table. Assigning CardID rebuilds the layout
''' for the stored CardClass, so CardClass must be set first. After that, setBlock,
''' setAccessCondition and setKEY fill the cache, and the get and is methods read it back. Every
''' location goes through getBlockIndex, which turns a sector and block number into a byte offset
''' and a flat block index across one or two layout regions. Overloads without a sector number use
''' nCurSectorNum and nCurKeyType, and most give Nothing, False or zero unless bIsAuthenticated is
''' True.
''' </summary>
<DebuggerNonUserCode()>
Public Class MifareCard
    ''' <summary>
    ''' Twelve characters, the same length setKEY requires; setCardType puts it into every KeyA and
    ''' KeyB slot.
    ''' </summary>
    Public Const DEFAULT_NEWCARD_KEY As String = "FFFFFFFFFFFF"

    Private m_szID As String        '卡號 
    Private m_bytID() As Byte       '卡號
    Private m_nCardClass As CardTypeConstants '卡種
#Region "current status"
    Public bIsSelected As Boolean '卡片是否已被Select, True 表示卡片已被Select, 可以讀寫資料
    Public bIsAuthenticated As Boolean 'Sector是否被認證, True 表示已認證, 可以讀寫資料
    Public nCurKeyType As KeyTypeConstants '認證時, 所使用的 Key 是 KeyA 還是 KeyB
    Public nCurSectorNum As Integer  '所在的Sector
    Public bHaltStatus As Boolean
#End Region
#Region "Card ale"
    ''' <summary>
    ''' Flat byte image of every block, laid out region after region in the order of m_nSectorCount;
    ''' getBlockIndex gives each block's byte offset into it.
    ''' </summary>
    Private m_bytFullBlock() As Byte '所有資料, 包括Data & Access condition
    ''' <summary>
    ''' m_nSectorCount, m_nBlockCount and m_nBlockSize are parallel arrays with one entry per layout
    ''' region: one region for 1K, two for 4K, none for any other class.
    ''' </summary>
    Private m_nSectorCount() As Integer
    Private m_nBlockCount() As Integer '每個Sector 有幾個Block
    Private m_nBlockSize() As Integer '每個Block 多少byte
    ''' <summary>
    ''' Indexed by flat block index; setBlock sets an entry to True, and getBlock and getSectorBlock
    ''' return no data for a block whose entry is False.
    ''' </summary>
    Private m_bHasRead() As Boolean     '每個Block 的存取指令, 是否有(可以)執行讀取或寫入
    ''' <summary>
    ''' Holds a row number of m_bAccess for each block; the is... checks index m_bAccess with it, so
    ''' only values 0 to 7 can be looked up.
    ''' </summary>
    Private m_bytLock() As Byte           '每個Block 的 Access condition
    Private m_bAccHasRead() As Boolean '每個Block 的 Access condition 是否已讀取
    Private m_bytGPB() As Byte          '每個 Sector 的 General Purpose byte

    Private m_szKeyA() As String '每個 Sector 的 KeyA
    Private m_szKeyB() As String '每個 Sector 的 KeyB

    ''' <summary>
    ''' Filled once by setAccessArray; each row says, for every operation, whether Key A and Key B
    ''' allow it.
    ''' </summary>
    Private m_bAccess() As AccessType '0~7 pre-define access-condition, 比對 m_bytLock 得出使用者可執行的指令
    '共用旗標 0:可執行 1:需A認證(or 不可執行)
    '       2:需B認證(or 不可執行) 3:需A or B認證
#End Region

#Region "Get/Set Card Status"
    ''' <summary>
    ''' Only the access table is built here; the layout arrays stay Nothing until CardID is
    ''' assigned, so methods that index them need a card ID first.
    ''' </summary>
    Public Sub New()
        setAccessArray() 'initialize Access object
        bHaltStatus = False
    End Sub
    ''' <summary>
    ''' Builds m_bAccess from text. Each of the eight strings has ten comma-separated fields in the
    ''' order of the AccessType members, and a field grants a key when it contains that key's
    ''' letter.
    ''' </summary>
    Private Sub setAccessArray()
        ReDim m_bAccess(7)
        Dim m_bAccString(7) As String, m_bStr() As String

        ' Example: row 0's first field "AB" sets DATA_READABLE for both keys, while its sixth
        ' field is blank, so ACCESS_WRITABLE stays False for both.
        m_bAccString(0) = "AB,AB,AB,AB,A ,  ,   ,A  ,A  ,A  "
        m_bAccString(1) = "AB, B,  ,  ,AB,  ,   , B ,   , B "
        m_bAccString(2) = "AB,  ,  ,  ,A ,  ,   ,   ,A  ,   "
        m_bAccString(3) = "AB, B, B,AB,AB,  ,   ,   ,   ,   "
        m_bAccString(4) = "AB,  ,  ,AB,A ,A ,   ,A  ,A  ,A  "
        m_bAccString(5) = " B,  ,  ,  ,AB, B,   ,   ,   ,   "
        m_bAccString(6) = " B, B,  ,  ,AB, B,   , B ,   , B "
        m_bAccString(7) = "  ,  ,  ,  ,AB,  ,   ,   ,   ,   "
        For m_nIndex As Integer = 0 To 7
            m_bStr = m_bAccString(m_nIndex).Split(","c)
            With m_bAccess(m_nIndex)
                .DATA_READABLE.KEY_A = InStr(m_bStr(0), "A") > 0
                .DATA_READABLE.KEY_B = InStr(m_bStr(0), "B") > 0
                .DATA_WRITABLE.KEY_A = InStr(m_bStr(1), "A") > 0
                .DATA_WRITABLE.KEY_B = InStr(m_bStr(1), "B") > 0
                .VALUE_INCRABLE.KEY_A = InStr(m_bStr(2), "A") > 0
                .VALUE_INCRABLE.KEY_B = InStr(m_bStr(2), "B") > 0
                .VALUE_DECRABLE.KEY_A = InStr(m_bStr(3), "A") > 0
                .VALUE_DECRABLE.KEY_B = InStr(m_bStr(3), "B") > 0
                .ACCESS_READABLE.KEY_A = InStr(m_bStr(4), "A") > 0
                .ACCESS_READABLE.KEY_B = InStr(m_bStr(4), "B") > 0
                .ACCESS_WRITABLE.KEY_A = InStr(m_bStr(5), "A") > 0
                .ACCESS_WRITABLE.KEY_B = InStr(m_bStr(5), "B") > 0
                .KEYA_READABLE.KEY_A = InStr(m_bStr(6), "A") > 0
                .KEYA_READABLE.KEY_B = InStr(m_bStr(6), "B") > 0
                .KEYA_WRITABLE.KEY_A = InStr(m_bStr(7), "A") > 0
                .KEYA_WRITABLE.KEY_B = InStr(m_bStr(7), "B") > 0
                .KEYB_READABLE.KEY_A = InStr(m_bStr(8), "A") > 0
                .KEYB_READABLE.KEY_B = InStr(m_bStr(8), "B") > 0
                .KEYB_WRITABLE.KEY_A = InStr(m_bStr(9), "A") > 0
                .KEYB_WRITABLE.KEY_B = InStr(m_bStr(9), "B") > 0
            End With
        Next
    End Sub
    ''' <summary>
    ''' The getter hands out the stored array itself; the setter ignores Nothing.
    ''' </summary>
    Public Overloads Property CardID() As Byte()
        Get
            Return m_bytID
        End Get
        Set(ByVal Value() As Byte)
            Dim m_i As Integer, m_bCardChange As Boolean = False
            If Not Value Is Nothing Then
                If m_bytID Is Nothing Then
                    m_bCardChange = True
                Else
                    ' Change is detected by comparing hex strings, so re-reading the same ID keeps
                    ' OnCardChange silent, though the cache below is still reset.
                    m_bCardChange = Not (BitConverter.ToString(m_bytID) = BitConverter.ToString(Value))
                End If

                ' Re-applying the class already stored wipes all cached blocks, access codes and
                ' keys, restores default keys and clears bIsAuthenticated; a class other than 1K
                ' or 4K leaves CardClass as MIFARE_None.
                setCardType(m_nCardClass)
                m_bytID = Value
                m_szID = ""
                ' Each byte becomes two uppercase hex digits with its leading zero kept, e.g.
                ' {&H0A, &HFF} gives "0AFF".
                For m_i = 0 To Value.Length - 1
                    m_szID &= Right("0" & Hex(Value(m_i)), 2)
                Next
                ' Raised after the new ID and the emptied cache are in place, so handlers already
                ' see both.
                If m_bCardChange Then RaiseEvent OnCardChange()
            End If
        End Set
    End Property
    Public Function getIDStr() As String
        Return m_szID
    End Function
    ''' <summary>
    ''' Reads the ID as a big-endian number: the bytes are reversed and BitConverter reads them
    ''' little-endian on a little-endian machine, so {&amp;H12,&amp;H34,&amp;H56,&amp;H78} gives
    ''' &amp;H12345678. With a longer ID only its last four bytes count, and with no ID the result
    ''' is 0.
    ''' </summary>
    Public Function getIDInt() As Int32
        Dim m_bIDBytRev() As Byte, m_nID As Int32 = 0

        If Not m_bytID Is Nothing Then
            ReDim m_bIDBytRev(m_bytID.Length - 1)
            Array.Copy(m_bytID, m_bIDBytRev, m_bytID.Length)
            Array.Reverse(m_bIDBytRev)
            m_nID = BitConverter.ToInt32(m_bIDBytRev, 0)
        End If
        Return m_nID
    End Function

    Public Event OnCardChange()
    Public Property CardClass() As CardTypeConstants
        Get
            Return m_nCardClass
        End Get
        Set(ByVal Value As CardTypeConstants)
            m_nCardClass = Value
        End Set
    End Property
    ''' <summary>
    ''' MIFARE_None and any value not listed give "Unknow".
    ''' </summary>
    Public Function getCardClassStr() As String
        With Me
            Select Case m_nCardClass
                Case CardTypeConstants.MIFARE_UltraLight
                    Return "MIFARE ultralight"
                Case CardTypeConstants.MIFARE_1K
                    Return "MIFARE 1K"
                Case CardTypeConstants.MIFARE_4K
                    Return "MIFARE 4K"
                Case CardTypeConstants.MIFARE_DESFire
                    Return "MIFARE DESFire"
                Case CardTypeConstants.MIFARE_ProX
                    Return "MIFARE ProX"
                Case Else
                    Return "Unknow"
            End Select
        End With
    End Function
#End Region
#Region "Read/Write Data"
    ''' <summary>
    ''' Finds offset, size and flat index through getBlockIndex and copies one block out of
    ''' m_bytFullBlock; returns Nothing, with hasRead False, when that block has not been filled by
    ''' setBlock.
    ''' </summary>
    Public Overloads Function getBlock(ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByRef hasRead As Boolean = False) As Byte()
        '取出某Block的資料
        Dim m_nStartPos As Integer, m_bytBlockValue() As Byte, m_nBlockIndex As Integer
        Dim m_nBlockSize As Integer
        m_bytBlockValue = Nothing
        m_nStartPos = getBlockIndex(SectorNum, BlockNum, m_nBlockSize, , m_nBlockIndex)
        hasRead = m_bHasRead(m_nBlockIndex)
        If hasRead Then
            ReDim m_bytBlockValue(m_nBlockSize - 1)
            Array.Copy(m_bytFullBlock, m_nStartPos, m_bytBlockValue, 0, m_nBlockSize)
        End If
        Return m_bytBlockValue

    End Function
    ''' <summary>
    ''' Without authentication returns Nothing and never touches the cache.
    ''' </summary>
    Public Overloads Function getBlock(ByVal BlockNum As Integer) As Byte()
        '取出某Block的資料
        If Me.bIsAuthenticated Then
            Return Me.getBlock(nCurSectorNum, BlockNum)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Copies consecutive blocks of one sector starting at BlockNum. When BlockCount is 0, or the
    ''' span would reach the sector's last block, the count is cut back so the copy stops just
    ''' before that last block.
    ''' </summary>
    Public Function getSectorBlock(ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByVal BlockCount As Integer = 0, Optional ByRef hasRead As Boolean = False) As Byte()
        '取出某Sector多個Block的資料
        Dim m_nStartPos As Integer, m_bytBlockValue() As Byte, m_nBlockIndex As Integer, m_bReadAll As Boolean
        Dim m_nCount As Integer, m_nBlockTotalCount As Integer, m_nBlockSize As Integer
        m_bytBlockValue = Nothing
        m_nStartPos = getBlockIndex(SectorNum, BlockNum, m_nBlockSize, m_nBlockTotalCount, m_nBlockIndex)
        ' Example on a four-block 1K sector: BlockNum 1 with BlockCount 2 gives 1+2+1 = 4 <= 4, so
        ' two blocks are kept; BlockCount 0 from block 0 becomes 4-0-1 = 3 blocks, 48 bytes.
        m_bReadAll = Not (BlockCount <> 0 AndAlso BlockNum + BlockCount + 1 <= m_nBlockTotalCount)
        If m_bReadAll Then BlockCount = m_nBlockTotalCount - BlockNum - 1
        ReDim m_bytBlockValue(m_nBlockSize * BlockCount - 1)
        For m_nCount = 0 To BlockCount - 1
            ' hasRead ends as the flag of the last block checked; blocks after the first unfilled
            ' one stay zero in the returned array, which keeps the full requested length.
            hasRead = m_bHasRead(m_nBlockIndex + m_nCount)
            If hasRead Then
                Array.Copy(m_bytFullBlock, m_nStartPos + m_nCount * m_nBlockSize, m_bytBlockValue, m_nCount * m_nBlockSize, m_nBlockSize)
            Else '如果有一個無法讀取, 則放棄
                Exit For
            End If

        Next
        Return m_bytBlockValue
    End Function
    ''' <summary>
    ''' Without authentication returns False and writes nothing.
    ''' </summary>
    Public Function setBlock(ByVal BlockNum As Integer, ByVal BlockValue() As Byte) As Boolean
        '寫入某Block的資料
        Dim m_bSetOK As Boolean = False
        If bIsAuthenticated Then
            Return Me.setBlock(nCurSectorNum, BlockNum, BlockValue)
        Else
            Return m_bSetOK
        End If
    End Function
    ''' <summary>
    ''' Writes to the cache only, with no access condition checked. Fails when BlockValue is Nothing
    ''' or its length differs from the block size, which is 16 in both layouts.
    ''' </summary>
    Public Function setBlock(ByVal SectorNum As Integer, ByVal BlockNum As Integer, ByVal BlockValue() As Byte) As Boolean
        '寫入某Block的資料
        Dim nStartPos As Integer, nBlockSize As Integer, m_nBlockIndex As Integer
        Dim m_bSetOK As Boolean = False
        If Not BlockValue Is Nothing Then
            nStartPos = getBlockIndex(SectorNum, BlockNum, nBlockSize, , m_nBlockIndex)
            If BlockValue.Length = nBlockSize Then
                Array.Copy(BlockValue, 0, m_bytFullBlock, nStartPos, nBlockSize)
                ' Marking the block as filled is what lets getBlock and getSectorBlock return it
                ' later.
                m_bHasRead(m_nBlockIndex) = True
                m_bSetOK = True
            End If
        End If
        Return m_bSetOK
    End Function
    ''' <summary>
    ''' Reads the first four bytes of a block as a little-endian Int32, but only after isValueFormat
    ''' accepts the block; otherwise returns 0 and leaves bIsValue as passed.
    ''' </summary>
    Public Overloads Function getValue(ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByRef bIsValue As Boolean = False) As Integer
        Dim bytValue() As Byte, nStartPos As Integer, nValue As Integer
        If isValueFormat(SectorNum, BlockNum) Then
            nStartPos = getBlockIndex(SectorNum, BlockNum)
            ReDim bytValue(4)
            Array.Copy(m_bytFullBlock, nStartPos, bytValue, 0, 4)
            nValue = BitConverter.ToInt32(bytValue, 0)
            bIsValue = True
        End If
        Return nValue
    End Function
    ''' <summary>
    ''' Without authentication falls through and returns 0, leaving bIsValue as passed.
    ''' </summary>
    Public Overloads Function getValue(ByVal BlockNum As Integer, Optional ByRef bIsValue As Boolean = False) As Integer
        If bIsAuthenticated Then
            Return getValue(nCurSectorNum, BlockNum, bIsValue)
        End If
    End Function
    ''' <summary>
    ''' Builds a 16-byte value block for the current sector and stores it through setBlock. Bytes
    ''' 0-3 hold the value little-endian, 4-7 their bitwise inverse and 8-11 a copy; bytes 12-15
    ''' hold an address byte, its inverse, the byte again and its inverse. Without authentication
    ''' returns 16 zero bytes and stores nothing.
    ''' </summary>
    Public Function setValue(ByVal BlockNum As Integer, ByVal nValue As Integer) As Byte()
        Dim bytValue() As Byte, bytData() As Byte, m_bblNum As Byte, i As Integer
        ReDim bytValue(15)
        If bIsAuthenticated Then
            bytData = BitConverter.GetBytes(nValue)
            ' The address byte is current sector number plus block number, the same sum
            ' isValueFormat(SectorNum, BlkNum) compares against.
            m_bblNum = nCurSectorNum + BlockNum
            For i = 0 To 3
                bytValue(i) = bytData(i)                        '真正的資料內容
                bytValue(i + 4) = CByte(Not bytData(i))         '同上資料, 但每個byte均取反向
                bytValue(i + 8) = bytData(i)                    '同上資料, 重複用作確認
            Next
            ' After the loop i is 4, so these land at indexes 12 to 15. Example: nValue 1 in
            ' sector 2, block 1 gives 01 00 00 00 FE FF FF FF 01 00 00 00 03 FC 03 FC.
            bytValue(i + 8) = m_bblNum                  '真正的資料內容
            bytValue(i + 9) = CByte(Not m_bblNum)       '同上資料, 但每個byte均取反向
            bytValue(i + 10) = m_bblNum                 '同上資料, 重複用作確認
            bytValue(i + 11) = CByte(Not m_bblNum)      '同上資料, 但每個byte均取反向
            Me.setBlock(BlockNum, bytValue)
        End If
        Return bytValue
    End Function
    ''' <summary>
    ''' Sums the sector count of each region: 16 for 1K, 32 + 8 = 40 for 4K, and 0 when no layout is
    ''' set.
    ''' </summary>
    Public Function getSectorCount() As Integer
        '取得所有sector的總數
        Dim m_i As Integer, m_nTotalSector As Integer = 0

        If Not m_nSectorCount Is Nothing Then
            For m_i = 0 To m_nSectorCount.Length - 1
                m_nTotalSector += m_nSectorCount(m_i)
            Next
        End If
        Return m_nTotalSector
    End Function
    ''' <summary>
    ''' Returns the bytes in a sector's blocks excluding its last block: 16 × (4 − 1) = 48 for a 1K
    ''' sector and 16 × (16 − 1) = 240 for a 4K sector past the first 32. BlockSize comes back as
    ''' one block's size.
    ''' </summary>
    Public Function getSectorSize(ByVal SecNum As Integer, Optional ByRef BlockCount As Integer = 0, Optional ByRef BlockSize As Integer = 0) As Integer
        '取得Sector的大小, 回傳為Bytes數, BlockCount 表示此Sector的block數, BlockSize 表示每個Block的大小
        Dim m_nTotalSize As Integer = 0
        getBlockIndex(SecNum, 0, m_nTotalSize, BlockCount)

        BlockSize = m_nTotalSize
        m_nTotalSize = m_nTotalSize * (BlockCount - 1)
        Return m_nTotalSize
    End Function
    ''' <summary>
    ''' Walks the regions in order, accumulating sector, block and byte starting points until SecNum
    ''' falls inside one, then adds the offset within it. Example on 4K, sector 33 block 2: the
    ''' first region covers 32 sectors, 128 blocks and 2048 bytes, so the offset is 2048 + 1×16×16 +
    ''' 2×16 = 2336, BlkTotalCount 16 and flat index 128 + 16 + 2 = 146.
    ''' </summary>
    Private Function getBlockIndex(ByVal SecNum As Integer, ByVal BlkNum As Integer, Optional ByRef BlkSize As Integer = 0, Optional ByRef BlkTotalCount As Integer = 0, Optional ByRef BlkCount As Integer = 0) As Integer
        'ByRef BlkSize As Integer 單一block的bytes數
        'ByRef BlkTotalCount As Integer 此Sector的block數
        'ByRef BlkCount As Integer 所在為第幾個Block
        Dim m_nSectorStartIndex As Integer = 0, ret As Integer
        Dim m_nBlockIndex As Integer = 0, m_nBlockStartIndex As Integer = 0, m_nTmpBlockCount As Integer = 0
        Dim m_i As Integer
        If Not m_nSectorCount Is Nothing Then
            For m_i = 0 To m_nSectorCount.Length - 1
                If SecNum < m_nSectorCount(m_i) + m_nSectorStartIndex Then
                    ret = m_nBlockStartIndex + (SecNum - m_nSectorStartIndex) * m_nBlockCount(m_i) * m_nBlockSize(m_i) + BlkNum * m_nBlockSize(m_i)
                    BlkSize = m_nBlockSize(m_i)
                    BlkTotalCount = m_nBlockCount(m_i)
                    BlkCount = m_nTmpBlockCount + (SecNum - m_nSectorStartIndex) * m_nBlockCount(m_i) + BlkNum
                    Exit For
                Else
                    m_nSectorStartIndex += m_nSectorCount(m_i)
                    m_nTmpBlockCount += m_nSectorCount(m_i) * m_nBlockCount(m_i)
                    m_nBlockStartIndex += m_nSectorCount(m_i) * m_nBlockCount(m_i) * m_nBlockSize(m_i)
                End If
            Next
        End If
        ' When SecNum lies past the last region or no layout is set, returns 0 and leaves the
        ' ByRef outputs as they were passed in; BlkNum is never range-checked.
        Return ret
    End Function
    ''' <summary>
    ''' Clears all per-card state, then sizes every array from the region table. 1K gets 16 sectors
    ''' of 4 blocks (1024 bytes, 64 blocks); 4K gets 32 sectors of 4 blocks plus 8 of 16 (4096
    ''' bytes, 256 blocks, 40 sectors).
    ''' </summary>
    Private Sub setCardType(ByVal nType As CardTypeConstants)
        '設定卡片種類
        Dim m_i As Integer, m_nTmpBlockTotalNum As Integer, m_nTmpSectorTotalNum As Integer, m_nFullBlockSize As Integer
        m_bytFullBlock = Nothing
        m_nSectorCount = Nothing
        m_nBlockCount = Nothing
        m_nBlockSize = Nothing
        m_bHasRead = Nothing
        m_bytLock = Nothing
        m_bAccHasRead = Nothing
        m_szKeyA = Nothing
        m_szKeyB = Nothing
        m_bytGPB = Nothing
        bIsAuthenticated = False
        bHaltStatus = False
        ' The class stays MIFARE_None unless the Select below finds a layout for nType.
        m_nCardClass = CardTypeConstants.MIFARE_None
        Select Case nType
            Case CardTypeConstants.MIFARE_1K
                m_nSectorCount = New Integer() {16}
                m_nBlockCount = New Integer() {4}
                m_nBlockSize = New Integer() {16}
            Case CardTypeConstants.MIFARE_4K
                m_nSectorCount = New Integer() {32, 8}
                m_nBlockCount = New Integer() {4, 16}
                m_nBlockSize = New Integer() {16, 16}
        End Select
        If Not m_nSectorCount Is Nothing Then
            For m_i = 0 To m_nSectorCount.Length - 1
                m_nTmpSectorTotalNum += m_nSectorCount(m_i)
                m_nTmpBlockTotalNum += m_nSectorCount(m_i) * m_nBlockCount(m_i)
                m_nFullBlockSize += m_nSectorCount(m_i) * m_nBlockCount(m_i) * m_nBlockSize(m_i)

            Next
            ReDim m_bytFullBlock(m_nFullBlockSize - 1)
            ReDim m_bHasRead(m_nTmpBlockTotalNum - 1)
            ReDim m_bytLock(m_nTmpBlockTotalNum - 1)
            ReDim m_bAccHasRead(m_nTmpBlockTotalNum - 1)
            ReDim m_szKeyA(m_nTmpSectorTotalNum - 1)
            ReDim m_szKeyB(m_nTmpSectorTotalNum - 1)
            ReDim m_bytGPB(m_nTmpSectorTotalNum - 1)
            For m_i = 0 To m_szKeyA.Length - 1
                m_szKeyA(m_i) = DEFAULT_NEWCARD_KEY
                m_szKeyB(m_i) = DEFAULT_NEWCARD_KEY
            Next
            Me.m_nCardClass = nType
        Else
            ' With no layout every array is empty rather than Nothing, so getSectorCount returns 0
            ' and the length checks in setKEY, getKey and getGPB turn down every sector.
            ReDim m_nSectorCount(-1)
            ReDim m_nBlockCount(-1)
            ReDim m_nBlockSize(-1)
            ReDim m_bytFullBlock(-1)
            ReDim m_bHasRead(-1)
            ReDim m_bytLock(-1)
            ReDim m_bAccHasRead(-1)
            ReDim m_szKeyA(-1)
            ReDim m_szKeyB(-1)
            ReDim m_bytGPB(-1)
        End If
    End Sub
    ''' <summary>
    ''' Drops the layout and all cached data by re-running setCardType with no class, which also
    ''' sets bIsAuthenticated and bHaltStatus to False and CardClass to MIFARE_None.
    ''' </summary>
    Public Sub setHalt()
        Me.setCardType(CardTypeConstants.MIFARE_None)
    End Sub
#End Region
#Region "Access Condition"
    ''' <summary>
    ''' Stores access codes for every block of the current sector from the first four bytes of the
    ''' copied slice, plus a fifth byte as the sector's general-purpose byte. Needs authentication
    ''' and at least four bytes in bytAccess; iStart and iLength pick the slice, and iLength -1
    ''' means the whole array.
    ''' </summary>
    Public Sub setAccessCondition(ByVal bytAccess() As Byte, Optional ByVal iStart As Integer = 0, Optional ByVal iLength As Integer = -1)
        Dim nOffset As Integer, m_i As Integer
        If Not bytAccess Is Nothing _
                AndAlso bytAccess.Length >= 4 _
                AndAlso bIsAuthenticated Then
            Dim bytLen As Integer
            Dim bytTemp() As Byte
            Dim nBlockCount As Integer = 0
            If iLength = -1 Then iLength = bytAccess.Length
            ReDim bytTemp(iLength - 1)
            Array.Copy(bytAccess, iStart, bytTemp, 0, iLength)
            getBlockIndex(nCurSectorNum, 0, , nBlockCount, nOffset)
            For m_i = 0 To nBlockCount - 1
                ' bytLen is how many blocks share one byte: (4-1)/3 = 1 on a four-block sector,
                ' (16-1)/3 = 5 on a sixteen-block sector.
                bytLen = CInt((nBlockCount - 1) / 3)  '一個byte取出的數量
                m_bAccHasRead(nOffset + m_i) = True      '目前已讀取
                ' Integer division maps blocks to bytes: with four blocks each takes its own byte;
                ' with sixteen, blocks 0-4 take byte 0, 5-9 byte 1, 10-14 byte 2 and the last
                ' block byte 3.
                m_bytLock(nOffset + m_i) = bytTemp(m_i \ bytLen)
            Next
            If iLength > 4 Then m_bytGPB(nCurSectorNum) = bytTemp(4)
        End If
    End Sub
    ''' <summary>
    ''' Without authentication returns False.
    ''' </summary>
    Public Function hasReadAccess() As Boolean
        If bIsAuthenticated Then
            Return hasReadAccess(nCurSectorNum, 0)
        End If
    End Function
    ''' <summary>
    ''' True once setAccessCondition has run for the sector that holds this block.
    ''' </summary>
    Public Function hasReadAccess(ByVal SectorNum As Integer, ByVal BlockNum As Integer) As Boolean
        Dim nOffset As Integer
        hasReadAccess = False
        getBlockIndex(SectorNum, BlockNum, , , nOffset)
        hasReadAccess = m_bAccHasRead(nOffset)
    End Function

#End Region
#Region "Key"
    ''' <summary>
    ''' Stores a 12-character key for a sector. When authenticated, SectorNum -1 and KEY_NONE
    ''' default to the current sector and key type. A KEY_NONE that stays unresolved writes the same
    ''' value to both Key A and Key B. Returns False for a sector outside the layout or a key of any
    ''' other length.
    ''' </summary>
    Public Function setKEY(ByVal KeyValue As String, Optional ByVal KeyType As KeyTypeConstants = KeyTypeConstants.KEY_NONE, Optional ByVal SectorNum As Integer = -1) As Boolean
        Dim m_bSetOK As Boolean = False
        If bIsAuthenticated Then
            If SectorNum = -1 Then SectorNum = nCurSectorNum
            If KeyType = KeyTypeConstants.KEY_NONE Then KeyType = nCurKeyType
        End If
        ' Without a login no current sector stands in for the default, so nothing is stored.
        If SectorNum < 0 Then Return False
        Select Case KeyType
            Case KeyTypeConstants.KEY_A
                If Not m_szKeyA Is Nothing AndAlso SectorNum < m_szKeyA.Length AndAlso Len(KeyValue) = 12 Then
                    m_szKeyA(SectorNum) = KeyValue
                    m_bSetOK = True
                End If
            Case KeyTypeConstants.KEY_B
                If Not m_szKeyB Is Nothing AndAlso SectorNum < m_szKeyB.Length AndAlso Len(KeyValue) = 12 Then
                    m_szKeyB(SectorNum) = KeyValue
                    m_bSetOK = True
                End If
            Case KeyTypeConstants.KEY_NONE
                If Not m_szKeyA Is Nothing AndAlso SectorNum < m_szKeyA.Length AndAlso Len(KeyValue) = 12 Then
                    m_szKeyA(SectorNum) = KeyValue
                    m_bSetOK = True
                End If
                If Not m_szKeyB Is Nothing AndAlso SectorNum < m_szKeyB.Length AndAlso Len(KeyValue) = 12 Then
                    m_szKeyB(SectorNum) = KeyValue
                    m_bSetOK = True
                End If
        End Select
        Return m_bSetOK
    End Function
    ''' <summary>
    ''' KEY_A and KEY_B return one 12-character key; any other type returns Key A followed by Key B,
    ''' 24 characters. A sector outside 0 to sector count − 1 gives "".
    ''' </summary>
    Public Function getKey(Optional ByVal SectorNum As Integer = -1, Optional ByVal KeyType As KeyTypeConstants = KeyTypeConstants.KEY_NONE) As String
        getKey = ""
        If bIsAuthenticated Then
            If SectorNum = -1 Then SectorNum = nCurSectorNum
            If KeyType = KeyTypeConstants.KEY_NONE Then KeyType = nCurKeyType
        End If
        If Not m_szKeyA Is Nothing AndAlso SectorNum >= 0 AndAlso SectorNum < m_szKeyA.Length Then
            Select Case CByte(KeyType)
                Case KeyTypeConstants.KEY_A
                    getKey = m_szKeyA(SectorNum)
                Case KeyTypeConstants.KEY_B
                    getKey = m_szKeyB(SectorNum)
                Case Else
                    getKey = m_szKeyA(SectorNum) & m_szKeyB(SectorNum)
            End Select
        End If

    End Function
    ''' <summary>
    ''' Returns the byte stored by setAccessCondition, or 0 when no layout covers the sector.
    ''' </summary>
    Public Overloads Function getGPB(ByVal SectorNum As Integer) As Byte
        If Not m_bytGPB Is Nothing AndAlso SectorNum < m_bytGPB.Length Then
            Return m_bytGPB(SectorNum)
        End If
    End Function
    ''' <summary>
    ''' Without authentication returns 0.
    ''' </summary>
    Public Overloads Function getGPB() As Byte
        If bIsAuthenticated Then
            Return getGPB(nCurSectorNum)
        End If

    End Function
#End Region
#Region "check read/write Access"
    ''' <summary>
    ''' Checks block 0 of the current sector with the current key type; False without
    ''' authentication.
    ''' </summary>
    Public Overloads Function isValueOptable(ByVal opt As MifareReader.bMifareOptConstants) As Boolean
        Dim m_bIsOpt As Boolean = False '預設不可執行
        If bIsAuthenticated Then
            Return isValueOptable(opt, nCurSectorNum, 0, 0)
        Else
            Return m_bIsOpt
        End If
    End Function
    ''' <summary>
    ''' Reads the increment column of the block's access row for MIFARE_OPT_INC and the decrement
    ''' column for any other opt. The key is KeyAB, or nCurKeyType when KeyAB is KEY_NONE and the
    ''' card is authenticated; if no key type results, no case matches and False is returned.
    ''' </summary>
    Public Overloads Function isValueOptable(ByVal opt As MifareReader.bMifareOptConstants, ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByVal KeyAB As KeyTypeConstants = KeyTypeConstants.KEY_NONE) As Boolean
        Dim m_bIsOpt As Boolean = False '預設不可執行
        Dim nOffset As Integer, m_Size As Integer
        getBlockIndex(SectorNum, BlockNum, , m_Size, nOffset)
        If KeyAB = KeyTypeConstants.KEY_NONE Then If bIsAuthenticated Then KeyAB = nCurKeyType

        If opt = MifareReader.bMifareOptConstants.MIFARE_OPT_INC Then
            Select Case CByte(KeyAB)        'A key/B key/忽略 認証
                Case KeyTypeConstants.KEY_A
                    Return m_bAccess(m_bytLock(nOffset)).VALUE_INCRABLE.KEY_A
                Case KeyTypeConstants.KEY_B
                    Return m_bAccess(m_bytLock(nOffset)).VALUE_INCRABLE.KEY_B
            End Select
        Else
            Select Case CByte(KeyAB)        'A key/B key/忽略 認証
                Case KeyTypeConstants.KEY_A
                    Return m_bAccess(m_bytLock(nOffset)).VALUE_DECRABLE.KEY_A
                Case KeyTypeConstants.KEY_B
                    Return m_bAccess(m_bytLock(nOffset)).VALUE_DECRABLE.KEY_B
            End Select
        End If
    End Function
    ''' <summary>
    ''' Checks block 0 of the current sector; False without authentication.
    ''' </summary>
    Public Overloads Function isReadable() As Boolean
        Dim m_bIsOpt As Boolean = False '預設不可執行
        If bIsAuthenticated Then
            Return isReadable(nCurSectorNum, 0)
        Else
            Return m_bIsOpt
        End If
    End Function
    ''' <summary>
    ''' isKeyAB chooses the column: 1 asks about reading Key A, 2 about reading Key B; otherwise the
    ''' sector's last block uses the access-bits column and every other block the data column.
    ''' Example on 1K: block 3 takes the access-bits column because 4 − 1 = 3. With no key type
    ''' resolved the result is False.
    ''' </summary>
    Public Overloads Function isReadable(ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByVal KeyAB As KeyTypeConstants = KeyTypeConstants.KEY_NONE, Optional ByVal isKeyAB As Integer = 0) As Boolean
        Dim m_bIsOpt As Boolean = False '預設不可執行
        Dim nOffset As Integer, m_Size As Integer
        ' m_Size receives the sector's block count, not a byte size.
        getBlockIndex(SectorNum, BlockNum, , m_Size, nOffset)
        If KeyAB = KeyTypeConstants.KEY_NONE Then If bIsAuthenticated Then KeyAB = nCurKeyType
        If KeyAB <> KeyTypeConstants.KEY_NONE Then
            If isKeyAB = 1 Then '檢查KeyA是否可讀取
                Select Case CByte(KeyAB)        'A key/B key/忽略 認証
                    Case KeyTypeConstants.KEY_A
                        Return m_bAccess(m_bytLock(nOffset)).KEYA_READABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        Return m_bAccess(m_bytLock(nOffset)).KEYA_READABLE.KEY_B
                End Select
            ElseIf isKeyAB = 2 Then '檢查KeyB是否可讀取
                Select Case CByte(KeyAB)        'A key/B key/忽略 認証
                    Case KeyTypeConstants.KEY_A
                        Return m_bAccess(m_bytLock(nOffset)).KEYB_READABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        Return m_bAccess(m_bytLock(nOffset)).KEYB_READABLE.KEY_B
                End Select
            ElseIf BlockNum = m_Size - 1 Then
                Select Case CByte(KeyAB)        'A key/B key/忽略 認証
                    Case KeyTypeConstants.KEY_A
                        Return m_bAccess(m_bytLock(nOffset)).ACCESS_READABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        Return m_bAccess(m_bytLock(nOffset)).ACCESS_READABLE.KEY_B
                End Select
            Else
                Select Case CByte(KeyAB)        'A key/B key/忽略 認証
                    Case KeyTypeConstants.KEY_A
                        Return m_bAccess(m_bytLock(nOffset)).DATA_READABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        Return m_bAccess(m_bytLock(nOffset)).DATA_READABLE.KEY_B
                End Select
            End If
        End If
    End Function
    ''' <summary>
    ''' Checks block 0 of the current sector; False without authentication.
    ''' </summary>
    Public Overloads Function isWritable() As Boolean
        Dim m_bIsOpt As Boolean = False '預設不可執行
        If bIsAuthenticated Then
            Return isWritable(nCurSectorNum, 0)
        Else
            Return m_bIsOpt
        End If
    End Function
    ''' <summary>
    ''' Mirrors isReadable over the write columns, with the same isKeyAB choices, last-block rule
    ''' and False when no key type is resolved.
    ''' </summary>
    Public Overloads Function isWritable(ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByVal KeyAB As KeyTypeConstants = KeyTypeConstants.KEY_NONE, Optional ByVal isKeyAB As Integer = 0) As Boolean
        Dim m_bIsOpt As Boolean = False '預設不可執行
        Dim nOffset As Integer, m_Size As Integer
        getBlockIndex(SectorNum, BlockNum, , m_Size, nOffset)
        If KeyAB = KeyTypeConstants.KEY_NONE Then If bIsAuthenticated Then KeyAB = nCurKeyType
        If KeyAB <> KeyTypeConstants.KEY_NONE Then
            If isKeyAB = 1 Then '檢查KeyA是否可寫入
                Select Case CByte(KeyAB)        'A key/B key/忽略 認証
                    Case KeyTypeConstants.KEY_A
                        Return m_bAccess(m_bytLock(nOffset)).KEYA_WRITABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        Return m_bAccess(m_bytLock(nOffset)).KEYA_WRITABLE.KEY_B
                End Select
            ElseIf isKeyAB = 2 Then '檢查KeyB是否可寫入
                Select Case CByte(KeyAB)        'A key/B key/忽略 認証
                    Case KeyTypeConstants.KEY_A
                        Return m_bAccess(m_bytLock(nOffset)).KEYB_WRITABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        Return m_bAccess(m_bytLock(nOffset)).KEYB_WRITABLE.KEY_B
                End Select
            ElseIf BlockNum = m_Size - 1 Then
                Select Case CByte(KeyAB)        'A key/B key/忽略 認証
                    Case KeyTypeConstants.KEY_A
                        Return m_bAccess(m_bytLock(nOffset)).ACCESS_WRITABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        Return m_bAccess(m_bytLock(nOffset)).ACCESS_WRITABLE.KEY_B
                End Select
            Else
                Select Case CByte(KeyAB)        'A key/B key/忽略 認証
                    Case KeyTypeConstants.KEY_A
                        Return m_bAccess(m_bytLock(nOffset)).DATA_WRITABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        Return m_bAccess(m_bytLock(nOffset)).DATA_WRITABLE.KEY_B
                End Select
            End If
        End If
    End Function
    ''' <summary>
    ''' Accepts a block when each of bytes 0-3 equals the inverse of the byte four places later and
    ''' equals the byte eight places later; fewer than 13 bytes gives False. Going from byte 3 down
    ''' to 0 and shifting left by eight each time combines the bytes little-endian, so 01 00 00 00
    ''' gives 1. On a failed byte nValue keeps what was combined so far.
    ''' </summary>
    Public Overloads Function isValueFormat(ByVal bytValue() As Byte, Optional ByRef nValue As Int32 = 0) As Boolean
        If Not bytValue Is Nothing AndAlso bytValue.Length > 12 Then
            For m_i As Integer = 3 To 0 Step -1
                If bytValue(m_i) = CByte(Not bytValue(m_i + 4)) And bytValue(m_i) = bytValue(m_i + 8) Then
                    nValue = nValue << 8
                    nValue = nValue Or bytValue(m_i)
                Else
                    Return False
                End If
            Next
            Return True
        End If
    End Function
    ''' <summary>
    ''' Reads the block from the cache without checking its filled flag and turns down the sector's
    ''' last block. It then compares the trailing address bytes with CByte(SectorNum + BlkNum) and
    ''' runs the byte check above; any failed test gives False. nValue is set to 0 first.
    ''' </summary>
    Public Overloads Function isValueFormat(ByVal SectorNum As Integer, ByVal BlkNum As Integer, Optional ByRef nValue As Int32 = 0) As Boolean
        Dim nOffset As Integer, nStartPos As Integer, m_bytBlk() As Byte
        Dim nCount As Integer, nSize As Integer

        nValue = 0
        nStartPos = getBlockIndex(SectorNum, BlkNum, nSize, nCount)
        If BlkNum < nCount - 1 Then
            ReDim m_bytBlk(nSize - 1)
            Array.Copy(m_bytFullBlock, nStartPos, m_bytBlk, 0, nSize)
            Dim m_bblNum As Byte = CByte(SectorNum + BlkNum)
            ' Not binds tighter than And, so this ANDs inverted byte 15, byte 14, inverted byte 13
            ' and byte 12. With setValue's layout for address 3, Not FC, 03, Not FC and 03 are all
            ' 03, which matches.
            If (Not m_bytBlk(nSize - 1) And m_bytBlk(nSize - 2) And Not m_bytBlk(nSize - 3) And m_bytBlk(nSize - 4)) = m_bblNum Then
                Return isValueFormat(m_bytBlk, nValue)
            End If
        End If
    End Function
    ''' <summary>
    ''' One row of the access table: for each operation a KEY_ACCESS pair says whether Key A and Key
    ''' B allow it.
    ''' </summary>
    Structure AccessType
        Dim DATA_READABLE As KEY_ACCESS
        Dim DATA_WRITABLE As KEY_ACCESS
        Dim VALUE_INCRABLE As KEY_ACCESS
        Dim VALUE_DECRABLE As KEY_ACCESS
        Dim ACCESS_READABLE As KEY_ACCESS
        Dim ACCESS_WRITABLE As KEY_ACCESS
        Dim KEYA_READABLE As KEY_ACCESS
        Dim KEYA_WRITABLE As KEY_ACCESS
        Dim KEYB_READABLE As KEY_ACCESS
        Dim KEYB_WRITABLE As KEY_ACCESS
    End Structure
#End Region

    ''' <summary>
    ''' KEY_NONE doubles as "use nCurKeyType" in the optional parameters above when the card is
    ''' authenticated.
    ''' </summary>
    Public Enum KeyTypeConstants As Byte
        KEY_NONE = 0 '無需 認証
        KEY_A = &H60
        KEY_B = &H61
    End Enum
    ''' <summary>
    ''' Only MIFARE_1K and MIFARE_4K get a block layout in setCardType; every other value leaves the
    ''' card empty.
    ''' </summary>
    Public Enum CardTypeConstants
        MIFARE_None = 0
        MIFARE_UltraLight = &H4400
        MIFARE_1K = &H400
        MIFARE_4K = &H200
        MIFARE_DESFire = &H4403
        MIFARE_ProX = &H407
    End Enum
    Public Structure KEY_ACCESS
        Dim KEY_A As Boolean
        Dim KEY_B As Boolean
    End Structure
End Class
