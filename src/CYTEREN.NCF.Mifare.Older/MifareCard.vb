''' <summary>
''' Holds an in-memory image of a card's sectors and blocks, together with per-sector keys,
''' per-block access codes and the session state of the currently selected card. Setting CardClass
''' and then CardID sizes and clears the image through setCardType. Its zone arrays drive
''' getBlockIndex, the one place that turns a sector and block number into a byte offset and an
''' absolute block number. Data enters through setBlock, setValue, setKEY and setAccessCondition and
''' leaves through getBlock, getSectorBlock, getValue and getKey, while the permission checks use
''' each block's lock code as a row of the m_bAccess table built in the constructor. Overloads
''' without a sector argument work on nCurSectorNum and do nothing unless the caller has set
''' bIsAuthenticated.
''' </summary>
Public Class MifareCard
    ''' <summary>
    ''' Class codes matched by getCardClassStr; setCardType lays out memory only for MIFARE_1K and
    ''' MIFARE_4K, and any other value leaves the card with no sectors.
    ''' </summary>
    Public Enum CardTypeConstants
        MIFARE_None = &H0
        MIFARE_UltraLight = &H4400
        MIFARE_1K = &H400
        MIFARE_4K = &H200
        MIFARE_DESFire = &H4403
        MIFARE_ProX = &H407
    End Enum
    ''' <summary>
    ''' KEY_NONE is 0 and means "not given" in the key-taking methods, which then fall back to
    ''' nCurKeyType when authenticated; KEY_A and KEY_B are two distinct nonzero codes.
    ''' </summary>
    Public Enum KeyTypeConstants As Byte
        KEY_NONE = 0
        KEY_A = Asc("`")
        KEY_B = Asc("a")
    End Enum
    ''' <summary>
    ''' Whether key A and whether key B may perform one operation.
    ''' </summary>
    Public Structure KEY_ACCESS
        Dim KEY_A As Boolean
        Dim KEY_B As Boolean
    End Structure
    ''' <summary>
    ''' One row of permissions; its ten fields follow the order of the ten comma-separated columns
    ''' in the table built by setAccessArray.
    ''' </summary>
    Public Structure AccessType
        Public DATA_READABLE As KEY_ACCESS
        Public DATA_WRITABLE As KEY_ACCESS
        Public VALUE_INCRABLE As KEY_ACCESS
        Public VALUE_DECRABLE As KEY_ACCESS
        Public ACCESS_READABLE As KEY_ACCESS
        Public ACCESS_WRITABLE As KEY_ACCESS
        Public KEYA_READABLE As KEY_ACCESS
        Public KEYA_WRITABLE As KEY_ACCESS
        Public KEYB_READABLE As KEY_ACCESS
        Public KEYB_WRITABLE As KEY_ACCESS
    End Structure

    ''' <summary>
    ''' Twelve-character key text that setCardType writes into every sector's key A and key B slot
    ''' when it allocates a layout.
    ''' </summary>
    Public Const DEFAULT_NEWCARD_KEY As String = "FFFFFFFFFFFF"
    Private m_szID As String
    Private m_bytID As Byte()
    ''' <summary>
    ''' Changed only through CardClass or setCardType; setCardType resets it to MIFARE_None unless
    ''' the type has a layout.
    ''' </summary>
    Private m_nCardClass As CardTypeConstants
    'Current Selected Card
    Public bIsSelected As Boolean
    ''' <summary>
    ''' Gate for every overload that works on the current sector; this class only ever clears it (in
    ''' setCardType), so the caller must set it after a successful login.
    ''' </summary>
    Public bIsAuthenticated As Boolean
    ''' <summary>
    ''' Key type used when a method gets KEY_NONE while authenticated.
    ''' </summary>
    Public nCurKeyType As KeyTypeConstants
    ''' <summary>
    ''' Sector used by the overloads that take no sector number, and by setAccessCondition and
    ''' setValue.
    ''' </summary>
    Public nCurSectorNum As Integer
    Public bHaltStatus As Boolean

    'card data
    Private m_bytFullBlock As Byte()
    ''' <summary>
    ''' Zone arrays: entry i of m_nSectorCount, m_nBlockCount and m_nBlockSize together describe one
    ''' run of equally shaped sectors; getBlockIndex and setCardType walk them in order.
    ''' </summary>
    Private m_nSectorCount As Integer()
    Private m_nBlockCount As Integer()
    Private m_nBlockSize As Integer()
    ''' <summary>
    ''' Per absolute block, whether its bytes in m_bytFullBlock hold data stored by setBlock;
    ''' getBlock and getSectorBlock return nothing for blocks still False.
    ''' </summary>
    Private m_bHasRead As Boolean()
    ''' <summary>
    ''' Per absolute block, an access code used as a row index into m_bAccess, so it must lie from 0
    ''' to 7.
    ''' </summary>
    Private m_bytLock As Byte()
    ''' <summary>
    ''' Per absolute block, whether setAccessCondition has filled its m_bytLock entry.
    ''' </summary>
    Private m_bAccHasRead As Boolean()
    Private m_bytGPB As Byte() ' general purpose byte per sector
    ''' <summary>
    ''' Per-sector key text, 12 characters each as enforced by setKEY.
    ''' </summary>
    Private m_szKeyA As String()
    Private m_szKeyB As String()
    Private m_bAccess As AccessType()
    Public Event OnCardChange()
    ''' <summary>
    ''' Builds the fixed permission table once; card buffers stay unallocated until CardID or
    ''' setHalt calls setCardType.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Call setAccessArray()
        bHaltStatus = False
    End Sub
    ''' <summary>
    ''' Fills m_bAccess(0..7) from a text table: each row is one access code, and each of its ten
    ''' fields lists which keys may do the matching AccessType operation.
    ''' </summary>
    Private Sub setAccessArray()
        'KEY A/B TABLE
        ReDim m_bAccess(7)

        Dim szAccessCondition As String() = New String(7) { _
            "AB,AB,AB,AB,A ,  ,   ,A  ,A  ,A  ", _
            "AB, B,  ,  ,AB,  ,   , B ,   , B ", _
            "AB,  ,  ,  ,A ,  ,   ,   ,A  ,   ", _
            "AB, B, B,AB,AB,  ,   ,   ,   ,   ", _
            "AB,  ,  ,AB,A ,A ,   ,A  ,A  ,A  ", _
            " B,  ,  ,  ,AB, B,   ,   ,   ,   ", _
            " B, B,  ,  ,AB, B,   , B ,   , B ", _
            "  ,  ,  ,  ,AB,  ,   ,   ,   ,   "}
        Dim szTemp As String()

        For i As Integer = 0 To 7
            ' Each row splits into exactly ten fields; the spaces inside fields only pad the
            ' columns.
            szTemp = szAccessCondition(i).Split(",")

            ' InStr returns the letter's position or 0, which converts to True or False; for row 0
            ' the fifth field "A " gives ACCESS_READABLE.KEY_A True and KEY_B False.
            m_bAccess(i).DATA_READABLE.KEY_A = InStr(szTemp(0), "A")
            m_bAccess(i).DATA_READABLE.KEY_B = InStr(szTemp(0), "B")
            m_bAccess(i).DATA_WRITABLE.KEY_A = InStr(szTemp(1), "A")
            m_bAccess(i).DATA_WRITABLE.KEY_B = InStr(szTemp(1), "B")
            m_bAccess(i).VALUE_INCRABLE.KEY_A = InStr(szTemp(2), "A")
            m_bAccess(i).VALUE_INCRABLE.KEY_B = InStr(szTemp(2), "B")
            m_bAccess(i).VALUE_DECRABLE.KEY_A = InStr(szTemp(3), "A")
            m_bAccess(i).VALUE_DECRABLE.KEY_B = InStr(szTemp(3), "B")
            m_bAccess(i).ACCESS_READABLE.KEY_A = InStr(szTemp(4), "A")
            m_bAccess(i).ACCESS_READABLE.KEY_B = InStr(szTemp(4), "B")
            m_bAccess(i).ACCESS_WRITABLE.KEY_A = InStr(szTemp(5), "A")
            m_bAccess(i).ACCESS_WRITABLE.KEY_B = InStr(szTemp(5), "B")
            m_bAccess(i).KEYA_READABLE.KEY_A = InStr(szTemp(6), "A")
            m_bAccess(i).KEYA_READABLE.KEY_B = InStr(szTemp(6), "B")
            m_bAccess(i).KEYA_WRITABLE.KEY_A = InStr(szTemp(7), "A")
            m_bAccess(i).KEYA_WRITABLE.KEY_B = InStr(szTemp(7), "B")
            m_bAccess(i).KEYB_READABLE.KEY_A = InStr(szTemp(8), "A")
            m_bAccess(i).KEYB_READABLE.KEY_B = InStr(szTemp(8), "B")
            m_bAccess(i).KEYB_WRITABLE.KEY_A = InStr(szTemp(9), "A")
            m_bAccess(i).KEYB_WRITABLE.KEY_B = InStr(szTemp(9), "B")
        Next
    End Sub
    Public Property CardID() As Byte()
        Get
            Return (m_bytID)
        End Get
        Set(ByVal value As Byte())
            ' Assigning Nothing is ignored entirely; any other value reallocates the image for the
            ' current CardClass, so CardClass must be set first.
            Dim bIsCardChange As Boolean = False
            If Not value Is Nothing Then
                If Not m_bytID Is Nothing Then
                    ' Compares the dash-separated hex text of both arrays, so any byte or length
                    ' difference counts as a change.
                    bIsCardChange = BitConverter.ToString(m_bytID) <> BitConverter.ToString(value)
                Else
                    bIsCardChange = True
                End If
                'Reset the card properties
                Call setCardType(m_nCardClass)
                m_bytID = value
                m_szID = ""
                For i As Integer = 0 To value.Length - 1
                    ' Two upper-case hex digits per byte with no separator: bytes 0A and 1B give
                    ' "0A1B".
                    m_szID = m_szID + Right("0" + Hex(value(i)), 2)
                Next
                ' Raised only when the ID differs from the previous one, after the reset and the
                ' new ID are already in place.
                If bIsCardChange Then RaiseEvent OnCardChange()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Nothing until CardID is first set to a non-null array.
    ''' </summary>
    Public Function getIDStr() As String
        Return m_szID
    End Function
    ''' <summary>
    ''' Reverses a copy of the ID so the first ID byte becomes most significant; on a little-endian
    ''' machine ID bytes 01 02 03 04 give &amp;H01020304. Returns 0 when no ID is set;
    ''' BitConverter.ToInt32 needs at least four bytes.
    ''' </summary>
    Public Function getIDInt() As Integer
        Dim nValue As Integer = 0
        If Not m_bytID Is Nothing Then
            Dim bytTemp(0 To m_bytID.Length - 1) As Byte
            Array.Copy((m_bytID), (bytTemp), m_bytID.Length)
            Array.Reverse(bytTemp)
            nValue = BitConverter.ToInt32(bytTemp, 0)
        End If
        Return nValue
    End Function
    ''' <summary>
    ''' Only stores the code; the layout follows it at the next CardID assignment.
    ''' </summary>
    Public Property CardClass() As CardTypeConstants
        Get
            Return (m_nCardClass)
        End Get
        Set(ByVal value As CardTypeConstants)
            m_nCardClass = value
        End Set
    End Property
    ''' <summary>
    ''' "Unknow" covers MIFARE_None and any unlisted code.
    ''' </summary>
    Public Function getCardClassStr() As String
        Dim szTypeStr As String
        Select Case CInt(m_nCardClass)
            Case CardTypeConstants.MIFARE_UltraLight
                szTypeStr = "MIFARE ultralight"
            Case CardTypeConstants.MIFARE_1K
                szTypeStr = "MIFARE 1K"
            Case CardTypeConstants.MIFARE_4K
                szTypeStr = "MIFARE 4K"
            Case CardTypeConstants.MIFARE_DESFire
                szTypeStr = "MIFARE DESFire"
            Case CardTypeConstants.MIFARE_ProX
                szTypeStr = "MIFARE ProX"
            Case Else
                szTypeStr = "Unknow"
        End Select
        Return szTypeStr
    End Function
    ''' <summary>
    ''' hasRead comes back False and the result is Nothing when the block was never stored by
    ''' setBlock. Example on a 1K layout: sector 2 block 1 is byte offset 2*64 + 16 = 144 and
    ''' absolute block 9.
    ''' </summary>
    Public Function getBlock(ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByRef hasRead As Boolean = False) As Byte()
        Dim bytReturn As Byte() = Nothing
        Dim nIndex As Integer, nBlkSize As Integer, nAbsBlkNum As Integer
        nIndex = getBlockIndex(SectorNum, BlockNum, nBlkSize, , nAbsBlkNum)

        hasRead = m_bHasRead(nAbsBlkNum)

        If hasRead Then
            ReDim bytReturn(nBlkSize - 1)
            Array.Copy(m_bytFullBlock, nIndex, bytReturn, 0, nBlkSize)
        End If
        Return bytReturn
    End Function
    ''' <summary>
    ''' Reads from the current sector; returns Nothing when not authenticated.
    ''' </summary>
    Public Function getBlock(ByVal BlockNum As Integer) As Byte()
        Dim bytReturn As Byte() = Nothing
        If bIsAuthenticated Then bytReturn = getBlock(nCurSectorNum, BlockNum)
        Return bytReturn
    End Function
    ''' <summary>
    ''' Copies consecutive blocks of one sector into a single array and stops at the first block
    ''' never stored; bytes after that point stay zero, and hasRead is then False.
    ''' </summary>
    Public Function getSectorBlock(ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByVal BlockCount As Integer = 0, Optional ByRef hasRead As Boolean = False) As Byte()
        Dim bytReturn As Byte() = Nothing, nValue As Integer, nAbsBlkNum As Integer, nSectBlkCount As Integer
        Dim i As Integer, nIndex As Integer, nBlkSize As Integer
        nIndex = getBlockIndex(SectorNum, BlockNum, nBlkSize, nSectBlkCount, nAbsBlkNum)
        ' A zero or too large count is cut to the blocks from BlockNum up to, but not including,
        ' the sector's last block: on a 4-block sector BlockNum 0 yields 3 blocks, 48 bytes.
        If BlockCount = 0 OrElse (BlockNum + BlockCount + 1) > nSectBlkCount Then
            BlockCount = nSectBlkCount - BlockNum - 1
        End If
        ReDim bytReturn(nBlkSize * BlockCount - 1)

        For i = 0 To BlockCount - 1
            hasRead = m_bHasRead(nAbsBlkNum + i)
            If hasRead Then
                Array.Copy(m_bytFullBlock, nIndex + (i * nBlkSize), bytReturn, (i * nBlkSize), nBlkSize)
            Else
                Exit For
            End If
        Next
        Return bytReturn
    End Function
    ''' <summary>
    ''' Returns False without storing when not authenticated.
    ''' </summary>
    Public Function setBlock(ByVal BlockNum As Integer, ByVal BlockValue As Byte()) As Boolean
        Dim bIsSet As Boolean = False
        If bIsAuthenticated Then bIsSet = setBlock(nCurSectorNum, BlockNum, BlockValue)
        Return bIsSet
    End Function
    ''' <summary>
    ''' Stores only when the array length equals the block size (16 in both layouts), and marks the
    ''' block as read so getBlock will return it.
    ''' </summary>
    Public Function setBlock(ByVal SectorNum As Integer, ByVal BlockNum As Integer, ByVal BlockValue As Byte()) As Boolean
        Dim bIsSet As Boolean = False
        If Not BlockValue Is Nothing Then
            Dim nBlkSize As Integer, nAbsBlkNum As Integer, nIndex As Integer
            nIndex = getBlockIndex(SectorNum, BlockNum, nBlkSize, , nAbsBlkNum)
            If BlockValue.Length = nBlkSize Then
                Array.Copy(BlockValue, 0, m_bytFullBlock, nIndex, nBlkSize)
                m_bHasRead(nAbsBlkNum) = True
                bIsSet = True
            End If
        End If
        Return bIsSet
    End Function
    ''' <summary>
    ''' Returns 0 and leaves bIsValue untouched when the block fails isValueFormat; otherwise the
    ''' first four bytes are decoded by BitConverter in the machine's byte order.
    ''' </summary>
    Public Function getValue(ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByRef bIsValue As Boolean = False) As Integer
        Dim nIndex As Integer, nBlkSize As Integer, bytValue As Byte()
        Dim nValue As Integer
        If isValueFormat(SectorNum, BlockNum) Then
            nIndex = getBlockIndex(SectorNum, BlockNum, nBlkSize)
            ReDim bytValue(4)
            Array.Copy(m_bytFullBlock, nIndex, bytValue, 0, 4)
            nValue = BitConverter.ToInt32(bytValue, 0)
            bIsValue = True
        End If
        Return nValue
    End Function
    Public Function getValue(ByVal BlockNum As Integer, Optional ByRef bIsValue As Boolean = False) As Integer
        Dim nValue As Integer
        If bIsAuthenticated Then nValue = getValue(nCurSectorNum, BlockNum, bIsValue)
        Return nValue
    End Function
    ''' <summary>
    ''' Builds a 16-byte value block from the value, its bitwise complement and the value again,
    ''' then address, complement, address, complement. Example: nValue 1 at sector 2 block 1 gives
    ''' 01 00 00 00 FE FF FF FF 01 00 00 00 03 FC 03 FC.
    ''' </summary>
    Public Function setValue(ByVal BlockNum As Integer, ByVal nValue As Integer) As Byte()
        Dim bytReturn As Byte() = New Byte(15) {}, bytValue As Byte(), my_byte As Byte, i As Integer
        If bIsAuthenticated Then
            ' The address byte is the sector number plus the block number, the same sum that
            ' isValueFormat checks.
            Dim bytBlockAdr As Byte = nCurSectorNum + BlockNum
            bytValue = BitConverter.GetBytes(nValue)
            For i = 0 To 3
                bytReturn(i) = bytValue(i)
                bytReturn(i + 4) = Not (bytValue(i))
                bytReturn(i + 8) = bytValue(i)
            Next
            ' The loop leaves i at 4, so these four writes land on bytes 12 to 15.
            bytReturn(i + 8) = bytBlockAdr
            bytReturn(i + 9) = Not (bytBlockAdr)
            bytReturn(i + 10) = bytBlockAdr
            bytReturn(i + 11) = Not (bytBlockAdr)
            ' Stored in the current sector; the array is returned even when not authenticated, and
            ' it is then all zero and not stored.
            setBlock(BlockNum, bytReturn)
        End If
        Return bytReturn
    End Function
    Public Function getSectorCount() As Integer
        '=================================================================================
        'Get total sector count.
        '=================================================================================
        Dim nTotalSectorCount As Integer = 0
        ' Zero before any layout exists or after a type without one; 16 for 1K and 32 + 8 = 40 for
        ' 4K.
        If Not m_nSectorCount Is Nothing Then
            For i As Integer = 0 To m_nSectorCount.Length - 1
                nTotalSectorCount += m_nSectorCount(i)
            Next
        End If
        Return nTotalSectorCount
    End Function
    Public Function getSectorSize(ByVal SecNum As Integer, Optional ByRef BlockCount As Integer = 0, Optional ByRef BlockSize As Integer = 0) As Integer
        '=================================================================================
        'Return - Sector size
        '=================================================================================
        Dim nSecSize As Integer = 0, nBlkSize As Integer, nBlkCount As Integer
        getBlockIndex(SecNum, 0, nBlkSize, nBlkCount)
        BlockCount = nBlkCount
        BlockSize = nBlkSize
        ' Excludes the sector's last block: 16 * (4 - 1) = 48 bytes for a 4-block sector and 16 *
        ' 15 = 240 for a 16-block sector.
        nSecSize = nBlkSize * (nBlkCount - 1)
        Return nSecSize
    End Function
    Private Function getBlockIndex(ByVal SecNum As Integer, ByVal BlkNum As Integer, Optional ByRef BlkSize As Integer = 0, Optional ByRef BlkTotalCount As Integer = 0, Optional ByRef BlkCount As Integer = 0) As Integer
        '=================================================================================
        'Return	- FullBlock array index
        ' BlkSize - Block size in bytes
        ' BlkTotalCount - Block count of the sector
        ' BlkCount - Absolute block number
        '=================================================================================
        Dim i As Integer, nSecCount As Integer = 0, nBlkCount As Integer = 0, nTotalSize As Integer = 0, nIndex As Integer

        ' Walks the zones in order, adding up the sectors, blocks and bytes of earlier zones until
        ' SecNum falls inside one; a SecNum beyond every zone leaves the ByRef outputs unchanged
        ' and returns 0.
        If Not m_nSectorCount Is Nothing Then
            For i = 0 To m_nSectorCount.Length - 1
                If SecNum < (m_nSectorCount(i) + nSecCount) Then
                    ' Example on 4K, sector 33 block 2: zone 0 is passed (32 sectors, 128 blocks,
                    ' 2048 bytes), so the index is 2048 + 1*(16*16) + 2*16 = 2336 and the absolute
                    ' block is 128 + 16 + 2 = 146.
                    nIndex = nTotalSize + ((SecNum - nSecCount) * (m_nBlockCount(i) * m_nBlockSize(i))) + (BlkNum * m_nBlockSize(i))
                    BlkSize = m_nBlockSize(i)
                    BlkTotalCount = m_nBlockCount(i)
                    BlkCount = nBlkCount + (SecNum - nSecCount) * (m_nBlockCount(i)) + BlkNum
                    Exit For
                Else
                    nSecCount += m_nSectorCount(i)
                    nBlkCount += (m_nSectorCount(i) * m_nBlockCount(i))
                    nTotalSize += (m_nSectorCount(i) * m_nBlockCount(i) * m_nBlockSize(i))
                End If
            Next
        End If
        Return nIndex
    End Function
    ''' <summary>
    ''' Drops all card data, clears authentication and halt state, then allocates fresh buffers for
    ''' nType's layout; types other than 1K and 4K end as MIFARE_None with empty arrays.
    ''' </summary>
    Private Sub setCardType(ByVal nType As CardTypeConstants)
        Dim i As Integer, nSecCount As Integer = 0, nBlkCount As Integer = 0, nTotalSize As Integer = 0
        m_bytFullBlock = Nothing : m_nSectorCount = Nothing : m_nBlockCount = Nothing : m_nBlockSize = Nothing
        m_bHasRead = Nothing : m_bytLock = Nothing : m_bAccHasRead = Nothing : m_szKeyA = Nothing : m_szKeyB = Nothing : m_bytGPB = Nothing
        bIsAuthenticated = False ' Remove authenticated status
        bHaltStatus = False ' Set Halt status to false 

        m_nCardClass = CardTypeConstants.MIFARE_None
        Select Case nType
            Case CardTypeConstants.MIFARE_1K
                '======================================================
                ReDim m_nSectorCount(0) : m_nSectorCount(0) = 16
                ReDim m_nBlockCount(0) : m_nBlockCount(0) = 4
                ReDim m_nBlockSize(0) : m_nBlockSize(0) = 16
                '======================================================
            Case CardTypeConstants.MIFARE_4K
                '=====================================================
                ReDim m_nSectorCount(1) : m_nSectorCount(0) = 32 : m_nSectorCount(1) = 8
                ReDim m_nBlockCount(1) : m_nBlockCount(0) = 4 : m_nBlockCount(1) = 16
                ReDim m_nBlockSize(1) : m_nBlockSize(0) = 16 : m_nBlockSize(1) = 16
                '======================================================
        End Select
        If Not m_nSectorCount Is Nothing Then
            For i = 0 To m_nSectorCount.Length - 1
                nSecCount += m_nSectorCount(i)
                nBlkCount += (m_nSectorCount(i) * m_nBlockCount(i))
                nTotalSize += (m_nSectorCount(i) * m_nBlockCount(i) * m_nBlockSize(i))
            Next
            ' New arrays hold False and 0, so every block starts unread with access code 0.
            ReDim m_bytFullBlock(nTotalSize - 1) : ReDim m_bHasRead(nBlkCount - 1) : ReDim m_bytLock(nBlkCount - 1) : ReDim m_bAccHasRead(nBlkCount - 1)
            ReDim m_szKeyA(nSecCount - 1) : ReDim m_szKeyB(nSecCount - 1) : ReDim m_bytGPB(nSecCount - 1)

            For i = 0 To m_szKeyA.Length - 1
                m_szKeyA(i) = DEFAULT_NEWCARD_KEY : m_szKeyB(i) = DEFAULT_NEWCARD_KEY
            Next

            ' The class is recorded only after the buffers exist.
            m_nCardClass = nType
        Else
            ' Empty arrays rather than Nothing, so loops over their Length run zero times.
            ReDim m_nSectorCount(-1) : ReDim m_nBlockCount(-1) : ReDim m_nBlockSize(-1) : ReDim m_bytFullBlock(-1) : ReDim m_bHasRead(-1)
            ReDim m_bytLock(-1) : ReDim m_bAccHasRead(-1) : ReDim m_szKeyA(-1) : ReDim m_szKeyB(-1) : ReDim m_bytGPB(-1)
        End If
    End Sub
    ''' <summary>
    ''' Reverts to MIFARE_None, dropping all card data and leaving bHaltStatus False, as setCardType
    ''' sets it.
    ''' </summary>
    Public Sub setHalt()
        Call setCardType(CardTypeConstants.MIFARE_None)
    End Sub
    ''' <summary>
    ''' Copies the access bytes (from iStart, iLength of them or the whole array) and gives every
    ''' block of the current sector a lock code; does nothing with fewer than four bytes or without
    ''' authentication.
    ''' </summary>
    Public Sub setAccessCondition(ByVal bytAccess As Byte(), Optional ByVal iStart As Integer = 0, Optional ByVal iLength As Integer = -1)
        If Not bytAccess Is Nothing Then
            If bytAccess.Length >= 4 Then
                If bIsAuthenticated Then
                    Dim bytTemp As Byte(), i As Integer, nTempIndex As Integer, nBytesPerBlock As Integer, nBlkTotalCount As Integer
                    If iLength = -1 Then iLength = bytAccess.Length
                    ReDim bytTemp(iLength - 1)
                    Array.Copy(bytAccess, iStart, bytTemp, 0, iLength)

                    ' Only the sector's block count and the absolute number of its block 0 are
                    ' needed here.
                    Call getBlockIndex(nCurSectorNum, 0, , nBlkTotalCount, nTempIndex)

                    For i = 0 To nBlkTotalCount - 1
                        ' Blocks per lock byte: (4-1)/3 = 1 for a 4-block sector, so bytes 0-3 map
                        ' to blocks 0-3; (16-1)/3 = 5 for a 16-block sector, so byte 0 covers
                        ' blocks 0-4, byte 1 blocks 5-9, byte 2 blocks 10-14 and byte 3 the last
                        ' block.
                        nBytesPerBlock = CInt((nBlkTotalCount - 1) / 3)
                        m_bAccHasRead(nTempIndex + i) = True
                        ' Each byte becomes a row index into m_bAccess, so the caller must pass
                        ' values from 0 to 7.
                        m_bytLock(nTempIndex + i) = bytTemp(i \ nBytesPerBlock)
                    Next

                    ' A fifth byte is kept as the sector's general purpose byte.
                    If iLength > 4 Then m_bytGPB(nCurSectorNum) = bytTemp(4)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Current sector, block 0; False without authentication.
    ''' </summary>
    Public Function hasReadAccess() As Boolean
        Dim bIsAccess As Boolean = False
        If bIsAuthenticated Then bIsAccess = hasReadAccess(nCurSectorNum, 0)
        Return bIsAccess
    End Function
    ''' <summary>
    ''' Tells whether setAccessCondition has loaded access codes for the block, not whether reading
    ''' is allowed; isReadable answers that.
    ''' </summary>
    Public Function hasReadAccess(ByVal SectorNum As Integer, ByVal BlockNum As Integer) As Boolean
        Dim bIsAccess As Boolean, nBlkIndex As Integer
        Call getBlockIndex(SectorNum, BlockNum, , , nBlkIndex)
        bIsAccess = m_bAccHasRead(nBlkIndex)
        Return bIsAccess
    End Function
    ''' <summary>
    ''' Stores a key only if it is exactly 12 characters (Nothing counts as length 0) and the sector
    ''' exists; a key type still KEY_NONE after defaulting sets both keys. Returns True if either
    ''' was stored.
    ''' </summary>
    Public Function setKEY(ByVal KeyValue As String, Optional ByVal KeyType As KeyTypeConstants = KeyTypeConstants.KEY_NONE, Optional ByVal SectorNum As Integer = -1) As Boolean
        Dim bIsSet As Boolean = False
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
                    bIsSet = True
                End If
            Case KeyTypeConstants.KEY_B
                If Not m_szKeyB Is Nothing AndAlso SectorNum < m_szKeyB.Length AndAlso Len(KeyValue) = 12 Then
                    m_szKeyB(SectorNum) = KeyValue
                    bIsSet = True
                End If
            Case KeyTypeConstants.KEY_NONE
                If Not m_szKeyA Is Nothing AndAlso SectorNum < m_szKeyA.Length AndAlso Len(KeyValue) = 12 Then
                    m_szKeyA(SectorNum) = KeyValue
                    bIsSet = True
                End If
                If Not m_szKeyB Is Nothing AndAlso SectorNum < m_szKeyB.Length AndAlso Len(KeyValue) = 12 Then
                    m_szKeyB(SectorNum) = KeyValue
                    bIsSet = True
                End If
        End Select
        Return bIsSet
    End Function
    ''' <summary>
    ''' KEY_A or KEY_B returns that key; KEY_NONE after defaulting returns key A followed by key B,
    ''' 24 characters. Without authentication the default sector -1 yields an empty string.
    ''' </summary>
    Public Function getKey(Optional ByVal SectorNum As Integer = -1, Optional ByVal KeyType As KeyTypeConstants = KeyTypeConstants.KEY_NONE) As String
        Dim szKey As String = ""
        If bIsAuthenticated Then
            If SectorNum = -1 Then SectorNum = nCurSectorNum
            If KeyType = KeyTypeConstants.KEY_NONE Then KeyType = nCurKeyType
        End If
        If Not m_szKeyA Is Nothing AndAlso SectorNum >= 0 AndAlso SectorNum < m_szKeyA.Length Then
            Select Case KeyType
                Case KeyTypeConstants.KEY_A
                    szKey = m_szKeyA(SectorNum)
                Case KeyTypeConstants.KEY_B
                    szKey = m_szKeyB(SectorNum)
                Case Else
                    szKey = m_szKeyA(SectorNum) & m_szKeyB(SectorNum)
            End Select
        End If
        Return szKey
    End Function
    ''' <summary>
    ''' Returns 0 when no layout exists or the sector is past the end.
    ''' </summary>
    Public Function getGPB(ByVal SectorNum As Integer) As Byte
        Dim bytGPB As Byte
        If Not m_bytGPB Is Nothing AndAlso SectorNum < m_bytGPB.Length Then bytGPB = m_bytGPB(SectorNum)
        Return bytGPB
    End Function
    ''' <summary>
    ''' Current sector; 0 without authentication.
    ''' </summary>
    Public Function getGPB() As Byte
        Dim bytGPB As Byte
        If bIsAuthenticated Then bytGPB = getGPB(nCurSectorNum)
        Return bytGPB
    End Function
    ''' <summary>
    ''' Current sector, block 0; False without authentication.
    ''' </summary>
    Public Function isValueOptable(ByVal opt As MifareReader.bMifareOptConstants) As Boolean
        Dim bIsOptable As Boolean = False, nKeyIndex As Integer
        If bIsAuthenticated Then bIsOptable = isValueOptable(opt, nCurSectorNum, 0)
        Return bIsOptable
    End Function
    ''' <summary>
    ''' Looks up the block's lock code in m_bAccess: MIFARE_OPT_INC reads the increment column and
    ''' every other opt reads the decrement column. If no key type is given and none is current,
    ''' neither case matches and the result is False.
    ''' </summary>
    Public Function isValueOptable(ByVal opt As MifareReader.bMifareOptConstants, ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByVal KeyAB As KeyTypeConstants = KeyTypeConstants.KEY_NONE) As Boolean
        Dim bIsOptable As Boolean = False, nBlkIndex As Integer
        Call getBlockIndex(SectorNum, BlockNum, , , nBlkIndex)
        If KeyAB = KeyTypeConstants.KEY_NONE Then
            If bIsAuthenticated Then KeyAB = nCurKeyType
        End If
        If opt = MifareReader.bMifareOptConstants.MIFARE_OPT_INC Then
            Select Case KeyAB
                Case KeyTypeConstants.KEY_A
                    bIsOptable = m_bAccess(m_bytLock(nBlkIndex)).VALUE_INCRABLE.KEY_A
                Case KeyTypeConstants.KEY_B
                    bIsOptable = m_bAccess(m_bytLock(nBlkIndex)).VALUE_INCRABLE.KEY_B
            End Select
        Else
            Select Case KeyAB
                Case KeyTypeConstants.KEY_A
                    bIsOptable = m_bAccess(m_bytLock(nBlkIndex)).VALUE_DECRABLE.KEY_A
                Case KeyTypeConstants.KEY_B
                    bIsOptable = m_bAccess(m_bytLock(nBlkIndex)).VALUE_DECRABLE.KEY_B
            End Select
        End If
        Return bIsOptable
    End Function
    ''' <summary>
    ''' Current sector, block 0, current key; False without authentication.
    ''' </summary>
    Public Function isReadable() As Boolean
        Dim bIsReadable As Boolean = False, nKeyIndex As Integer
        If bIsAuthenticated Then bIsReadable = isReadable(nCurSectorNum, 0)
        Return bIsReadable
    End Function
    ''' <summary>
    ''' isKeyAB picks what is read: 1 checks key A, 2 checks key B; otherwise the sector's last
    ''' block checks the access-bits column and any other block checks the data column. Example:
    ''' block 3 of a 4-block sector with isKeyAB 0 uses ACCESS_READABLE.
    ''' </summary>
    Public Function isReadable(ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByVal KeyAB As KeyTypeConstants = KeyTypeConstants.KEY_NONE, Optional ByVal isKeyAB As Integer = 0) As Boolean
        Dim bIsReadable As Boolean = False, nBlkIndex As Integer, nBlkTotalCount As Integer
        Call getBlockIndex(SectorNum, BlockNum, , nBlkTotalCount, nBlkIndex)
        If KeyAB = KeyTypeConstants.KEY_NONE Then
            If bIsAuthenticated Then KeyAB = nCurKeyType
        End If
        ' With no key type given and none current, nothing is looked up and the result is False.
        If KeyAB <> KeyTypeConstants.KEY_NONE Then
            If isKeyAB = 1 Then
                Select Case KeyAB
                    Case KeyTypeConstants.KEY_A
                        bIsReadable = m_bAccess(m_bytLock(nBlkIndex)).KEYA_READABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        bIsReadable = m_bAccess(m_bytLock(nBlkIndex)).KEYA_READABLE.KEY_B
                End Select
            ElseIf isKeyAB = 2 Then
                Select Case KeyAB
                    Case KeyTypeConstants.KEY_A
                        bIsReadable = m_bAccess(m_bytLock(nBlkIndex)).KEYB_READABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        bIsReadable = m_bAccess(m_bytLock(nBlkIndex)).KEYB_READABLE.KEY_B
                End Select
            ElseIf BlockNum = nBlkTotalCount - 1 Then
                Select Case KeyAB
                    Case KeyTypeConstants.KEY_A
                        bIsReadable = m_bAccess(m_bytLock(nBlkIndex)).ACCESS_READABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        bIsReadable = m_bAccess(m_bytLock(nBlkIndex)).ACCESS_READABLE.KEY_B
                End Select
            Else
                Select Case KeyAB
                    Case KeyTypeConstants.KEY_A
                        bIsReadable = m_bAccess(m_bytLock(nBlkIndex)).DATA_READABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        bIsReadable = m_bAccess(m_bytLock(nBlkIndex)).DATA_READABLE.KEY_B
                End Select
            End If
        End If
        Return bIsReadable
    End Function
    ''' <summary>
    ''' Current sector, block 0, current key; False without authentication.
    ''' </summary>
    Public Function isWritable() As Boolean
        Dim bIsWritable As Boolean = False, nKeyIndex As Integer
        If bIsAuthenticated Then bIsWritable = isWritable(nCurSectorNum, 0)
        Return bIsWritable
    End Function
    ''' <summary>
    ''' Same selection as isReadable against the writable columns: 1 for key A, 2 for key B, the
    ''' last block for access bits, other blocks for data.
    ''' </summary>
    Public Function isWritable(ByVal SectorNum As Integer, ByVal BlockNum As Integer, Optional ByVal KeyAB As KeyTypeConstants = KeyTypeConstants.KEY_NONE, Optional ByVal isKeyAB As Integer = 0) As Boolean
        Dim bIsWritable As Boolean = False, nBlkIndex As Integer, nBlkTotalCount As Integer
        Call getBlockIndex(SectorNum, BlockNum, , nBlkTotalCount, nBlkIndex)
        If KeyAB = KeyTypeConstants.KEY_NONE Then
            If bIsAuthenticated Then KeyAB = nCurKeyType
        End If
        If KeyAB <> KeyTypeConstants.KEY_NONE Then
            If isKeyAB = 1 Then
                Select Case KeyAB
                    Case KeyTypeConstants.KEY_A
                        bIsWritable = m_bAccess(m_bytLock(nBlkIndex)).KEYA_WRITABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        bIsWritable = m_bAccess(m_bytLock(nBlkIndex)).KEYA_WRITABLE.KEY_B
                End Select
            ElseIf isKeyAB = 2 Then
                Select Case KeyAB
                    Case KeyTypeConstants.KEY_A
                        bIsWritable = m_bAccess(m_bytLock(nBlkIndex)).KEYB_WRITABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        bIsWritable = m_bAccess(m_bytLock(nBlkIndex)).KEYB_WRITABLE.KEY_B
                End Select
            ElseIf BlockNum = nBlkTotalCount - 1 Then
                Select Case KeyAB
                    Case KeyTypeConstants.KEY_A
                        bIsWritable = m_bAccess(m_bytLock(nBlkIndex)).ACCESS_WRITABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        bIsWritable = m_bAccess(m_bytLock(nBlkIndex)).ACCESS_WRITABLE.KEY_B
                End Select
            Else
                Select Case KeyAB
                    Case KeyTypeConstants.KEY_A
                        bIsWritable = m_bAccess(m_bytLock(nBlkIndex)).DATA_WRITABLE.KEY_A
                    Case KeyTypeConstants.KEY_B
                        bIsWritable = m_bAccess(m_bytLock(nBlkIndex)).DATA_WRITABLE.KEY_B
                End Select
            End If
        End If
        Return bIsWritable
    End Function
    ''' <summary>
    ''' Needs more than 12 bytes; each of bytes 0-3 must equal the complement of the byte four
    ''' places later and equal the byte eight places later.
    ''' </summary>
    Public Function isValueFormat(ByVal bytValue As Byte(), Optional ByRef nValue As Integer = 0) As Boolean
        Dim bIsValueFormat As Boolean = False, i As Integer
        If Not bytValue Is Nothing Then
            If bytValue.Length > 12 Then
                For i = 3 To 0 Step -1
                    If bytValue(i) = (Not bytValue(i + 4)) And bytValue(i) = bytValue(i + 8) Then
                        ' Walking from byte 3 down to 0 while shifting left puts byte 0 lowest: 01
                        ' 00 00 00 decodes to 1.
                        nValue = nValue << 8
                        nValue = nValue Or bytValue(i)
                        bIsValueFormat = True
                    Else
                        bIsValueFormat = False
                        Exit For
                    End If
                Next
            End If
        End If

        Return bIsValueFormat
    End Function
    ''' <summary>
    ''' Rejects the sector's last block, then requires the four trailing bytes to combine to the
    ''' address byte before checking the value pattern; nValue is reset to 0 first.
    ''' </summary>
    Public Function isValueFormat(ByVal SectorNum As Integer, ByVal BlkNum As Integer, Optional ByRef nValue As Integer = 0) As Boolean
        Dim bIsValueFormat As Boolean = False, bytValue As Byte(), bytBlockAdr As Byte
        Dim nBlkSize As Integer, nBlkCount As Integer, nIndex As Integer
        nValue = 0
        nIndex = getBlockIndex(SectorNum, BlkNum, nBlkSize, nBlkCount)
        If BlkNum < nBlkCount - 1 Then
            ReDim bytValue(nBlkSize - 1)
            Array.Copy(m_bytFullBlock, nIndex, bytValue, 0, nBlkSize)
            bytBlockAdr = SectorNum + BlkNum
            ' For a block built by setValue at address 3 the tail is 03 FC 03 FC: Not FC = 03, And
            ' 03 = 03, And Not FC = 03, And 03 = 03, which equals the address.
            If (Not (bytValue(nBlkSize - 1)) And bytValue(nBlkSize - 2) And Not (bytValue(nBlkSize - 3)) And bytValue(nBlkSize - 4)) = bytBlockAdr Then
                bIsValueFormat = isValueFormat(bytValue, nValue)
            End If
        End If
        Return bIsValueFormat
    End Function
End Class
