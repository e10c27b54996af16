Imports System.Text

''' <summary>
''' Keeps an in-memory copy of a card's MAD directory, read through a MifareReader and a MifareCard,
''' and uses it to find, size, read, write, assign, remove and format the sectors that belong to an
''' application ID. madInitial is the entry point the other members depend on: it reads the general
''' purpose byte and the directory blocks into m_szAIDs, one four-hex-digit entry per sector. When
''' the card's Key B grants write access to sector 0, it also writes the directory straight back.
''' The data methods find sectors through madGetNextSectorNum, whose cursor fields persist between
''' calls and, as called here, yield one adjacent run of sectors per AID. Assign, remove and format
''' change m_szAIDs first, and then writeDirectory stores it with a fresh CRC. Reader events are
''' re-raised unchanged, and a card change clears the initialised flag so the directory is read
''' again on next use.
''' </summary>
Public Class MAD
    '// Declaration =================================================================
    Protected WithEvents m_oReader As MifareReader
    ''' <summary>
    ''' Both fields are WithEvents so the handlers at the end can forward the reader's events and
    ''' reset m_bIsInitial when the card raises OnCardChange. The constructors store the caller's
    ''' reader and card objects, so keys and cached data set here are visible to the caller.
    ''' </summary>
    Protected WithEvents m_oCard As MifareCard

    '// Types ======================================================================

    Private Enum AID_CODE As UInt16
        ''' <summary>
        ''' Directory entries are compared as four-digit hex strings built by HexStr, so FREE
        ''' matches "0000" and DEFECT matches "0001". madFormat marks sectors it could not clear as
        ''' DEFECT and every freed sector as FREE.
        ''' </summary>
        FREE = &H0&
        DEFECT = &H1&
        RESERVED = &H2&
        ADD_INFO = &H3&
        HOLDER_INFO = &H4&
        NOT_APPLICABLE = &H5&
    End Enum
    ''' <summary>
    ''' The low values fit the two high bits of an ASCII record header parsed by madGetACSIIData.
    ''' NONE is not read from a header; it tells madGetACSIIData to return records of every type.
    ''' </summary>
    Public Enum ASCII_DATA_TYPE As Byte
        SURNAME = &H0
        GIVEN_NAME = &H1
        SEX = &H2
        USER_DATA = &H3
        NONE = &HFF
    End Enum

    '// Internal Variable ==========================================================
    Private m_szAIDs() As String
    ''' <summary>
    ''' madInitial decodes these three from sector 0's general purpose byte: bit 7 sets m_bIsMAD,
    ''' bit 6 sets m_bIsMultiApp and bits 0-1 give the version, so &amp;HC1 means a
    ''' multi-application version 1 directory. m_szAIDs, declared above, holds one entry per sector
    ''' indexed by sector number with the high byte first, and entries 0 and 16 stand for the
    ''' directory's own sectors.
    ''' </summary>
    Private m_bIsMAD As Boolean
    Private m_bIsMultiApp As Boolean
    Private m_nMADVersion As Integer
    Private m_nPublisherSector As Integer
    Private m_bIsMADAdmin As Boolean
    ''' <summary>
    ''' Set only after madInitial has read a valid directory. The properties and several methods
    ''' call madInitial while this is False, and m_oCard_OnCardChange clears it so that a new card
    ''' is read again.
    ''' </summary>
    Private m_bIsInitial As Boolean
    ''' <summary>
    ''' Holds the inverse of withoutEvnet. Only the first constructor sets it to True.
    ''' </summary>
    Private m_bRasieEvent As Boolean
    ''' <summary>
    ''' Progress counter for madFormat. A format zeroes it when it starts and sets it to 1 after the
    ''' first removal; from then on each madRemoveAID call raises a Format progress event and
    ''' increments it.
    ''' </summary>
    Private m_iFormatMad As Integer

    '// Const =====================================================================
    Private Const DEFAULT_NEWCARD_KEY As String = "FFFFFFFFFFFF"
    ''' <summary>
    ''' madInitial gives this Key A to both directory sectors, and every sector that madFormat frees
    ''' or madRemoveAID releases gets it too. It is also the default user key for madAssignAID.
    ''' </summary>
    Private Const MAD_USER_KEY As String = "A0A1A2A3A4A5"

    '==============================================================================

    '// Public Variable ==========================================================
    Private szMadAdminKey As String
    ''' <summary>
    ''' Sector numbers of the two directory sectors. They are also the m_szAIDs indexes that
    ''' enumeration and searches skip. writeDirectory passes MAD_2_DIR_SECTOR as the 16-byte slice
    ''' written to each block.
    ''' </summary>
    Public Const MAD_1_DIR_SECTOR As Integer = 0
    Public Const MAD_2_DIR_SECTOR As Integer = 16
    '//============================================================================

    '// Constant ==================================================================
    '// Use to Initial MAD Application
    Public Const APP_CONDITION_CB012 As Integer = 6 ' 00001:00001:00001:00110
    ''' <summary>
    ''' The APP_CONDITION values equal the condition bytes 6,6,6,6 that the shorter madAssignAID
    ''' overloads pass. The MAD_ADMIN values match the bytes 1,1,1,6 that madRemoveAID and madFormat
    ''' write to freed sectors.
    ''' </summary>
    Public Const APP_CONDITION_CB3 As Integer = 6   ' 00000:00000:00000:00110
    '// Use to Initial MAD Administrator Application
    Public Const MAD_ADMIN_CONDITION_CB012 As Integer = 1 ' 00001:00001:00001:00001
    Public Const MAD_ADMIN_CONDITION_CB3 As Integer = 6   ' 00000:00000:00000:00110
    '// Use to Initial New Mifare Card
    Public Const DEFAULT_NEWCARD_CONDITION_CB012 As Integer = 0 '00000:00000:00000:00000
    Public Const DEFAULT_NEWCARD_CONDITION_CB3 As Integer = 4   '00000:00000:00000:00100
    '// Event =====================================================================
    Public Event OnComm()
    Public Event OnCardEvent(ByVal iEvent As MifareReader.iCARD_EVENTS)
    Public Event OnGNetEvent(ByVal szEvent As String)
    Public Event OnGNetPlus(ByVal lEvent As Long)
    Public Event OnPort(ByVal iAction As ICommunicationPort.CommPortEventConstants, ByVal CommPort As Short)
    ''' <summary>
    ''' Carries errors and progress. The progress events raised here pass an operation name
    ''' (SetData, AssignAID or Format) and a percentage in iMessage.
    ''' </summary>
    Public Event OnMessages(ByVal iMsgType As MessageType, ByVal szMessage As String, ByVal iMessage As Integer)
    Public Enum MessageType As Integer
        MsgError = 0
        MsgProgress = 1
    End Enum
    '//============================================================================

    '// Constructor ==============================================================
    Public Sub New(ByRef oReader As MifareReader, ByRef oCard As MifareCard)
        ' szMadAdminKey starts at DEFAULT_NEWCARD_KEY and is replaced by the card's Key B only
        ' when madInitial reads a directory. The flags are cleared first because madInitial reads
        ' the card only while m_bIsInitial is False. A failed read leaves the object
        ' uninitialised, and later calls retry.
        m_oReader = oReader
        m_oCard = oCard
        szMadAdminKey = DEFAULT_NEWCARD_KEY
        m_bIsInitial = False
        m_bIsMADAdmin = False
        madInitial()
        ' Only this constructor sets the flag, so an object built with an admin key reports
        ' withoutEvnet as True.
        m_bRasieEvent = True
    End Sub
    '//============================================================================

    '// Constructor ==============================================================
    Public Sub New(ByRef oReader As MifareReader, ByRef oCard As MifareCard, ByVal szAdminKey As String)
        ' Differs from the first constructor by going through madInitial(szAdminKey), which sets
        ' szAdminKey as Key B of sector 0 on the card object before the directory is read.
        ' m_nMADVersion is still 0 at that point, so sector 16's Key B is not set by this call.
        m_oReader = oReader
        m_oCard = oCard
        szMadAdminKey = DEFAULT_NEWCARD_KEY
        m_bIsInitial = False
        m_bIsMADAdmin = False
        madInitial(szAdminKey)
    End Sub
    '//============================================================================

    '// Public Method ============================================================
    Public Function madInitial(ByVal szKey As String) As Boolean
        ' Returns whatever madInitial() returns. If the object is already initialised,
        ' madInitial() rereads nothing and returns False.
        madSetAdminKey(szKey)
        Return madInitial()
    End Function
    ''' <summary>
    ''' Reads the directory only when bRemake is True or nothing has been read yet. Otherwise it
    ''' does nothing and returns False, so True means a successful read happened in this call; for
    ''' an admin key, True also needs the write-back to succeed. A card without a valid directory
    ''' leaves m_bIsInitial False, so later property reads retry.
    ''' </summary>
    Public Function madInitial(Optional ByVal bRemake As Boolean = False) As Boolean
        Dim bResult, bReadResult As Boolean
        Dim bDatum As Byte
        Dim bytData() As Byte
        Dim nSector, nBlock, nPos, nMaxSector, nIdx As Integer
        bResult = False
        If bRemake = True OrElse m_bIsInitial = False Then
            '// Checking Card Type (Empty card or unknow card type is not support)
            '====================================================================
            If m_oCard.CardClass = MifareCard.CardTypeConstants.MIFARE_None Then m_oReader.mfSelectCardEx()
            If m_oCard.CardClass <> MifareCard.CardTypeConstants.MIFARE_None Then
                '// Reading GPB of MAD Directory =================================
                If m_oCard.hasReadAccess(0, 3) = True Then bResult = True Else If m_oReader.mfGetReadable(0, 3, MAD_USER_KEY) Then If m_oReader.mfGetAccessCondition() Then bResult = True
                If bResult Then
                    bResult = False
                    bDatum = m_oCard.getGPB(0)
                    ' A zero GPB is treated as a card without a directory, so the flags keep their
                    ' previous values and initialisation fails.
                    If bDatum <> 0 Then
                        m_bIsMAD = ((bDatum And &H80) = &H80)
                        m_bIsMultiApp = ((bDatum And &H40) = &H40)
                        m_nMADVersion = bDatum And &H3
                        bResult = True
                    End If
                End If
                '// ==============================================================
                '====================================================================
                If bResult = True AndAlso m_bIsMAD = True AndAlso (m_nMADVersion = 1 OrElse m_nMADVersion = 2) Then
                    m_oCard.setKEY(MAD_USER_KEY, MifareCard.KeyTypeConstants.KEY_A, 0)
                    If m_nMADVersion = 2 Then
                        ReDim m_szAIDs(39)
                        m_oCard.setKEY(MAD_USER_KEY, MifareCard.KeyTypeConstants.KEY_A, MAD_2_DIR_SECTOR)
                    Else
                        ReDim m_szAIDs(MAD_2_DIR_SECTOR - 1)
                    End If
                    '// Reading 1-2 Sector of MAD Directory
                    '============================================================
                    For nSector = 1 To m_nMADVersion
                        If nSector = 2 Then
                            nMaxSector = MAD_2_DIR_SECTOR
                        Else
                            nMaxSector = MAD_1_DIR_SECTOR
                        End If
                        '// Reading 0-2 Block of MAD Directory Sector
                        '========================================================
                        For nBlock = 0 To 2
                            ' Block 0 of sector 0 is the manufacturer block, so the first
                            ' directory sector contributes only blocks 1 and 2.
                            If nSector = 1 And nBlock = 0 Then Continue For
                            bytData = CType(m_oCard.getBlock(nMaxSector, nBlock, bReadResult), Byte())
                            ' The card object's cached block is used when present; otherwise the
                            ' block is read from the card. A failed read abandons the whole
                            ' directory.
                            If bReadResult = False Then bReadResult = m_oReader.mfReadEx(CType(nMaxSector, Byte), CType(nBlock, Byte), bytData, -1, 0)
                            If bReadResult Then
                                '// Analysing AID data
                                '================================================
                                nPos = 0
                                ' Each 16-byte block holds eight 2-byte entries stored low byte
                                ' first, and the string keeps the high byte first. Sector 0 block
                                ' 1 fills entries 0-7 and block 2 fills 8-15; sector 16 blocks 0-2
                                ' fill 16-23, 24-31 and 32-39. Entry 0 therefore holds the
                                ' directory's first two bytes rather than an AID. For example,
                                ' bytes 02 01 at positions 4-5 of sector 0 block 2 become entry 10
                                ' as "0102".
                                Do
                                    If nSector = 2 Then
                                        nIdx = CType((nBlock + 2) * 8 + (nPos) / 2, Integer)
                                    Else
                                        nIdx = CType((nBlock - 1) * 8 + (nPos) / 2, Integer)
                                    End If
                                    m_szAIDs(nIdx) = HexStr(bytData(nPos + 1), 2) & HexStr(bytData(nPos), 2)
                                    nPos = nPos + 2
                                Loop Until nPos > 15
                                '================================================
                            Else
                                bResult = False
                                Exit For
                            End If
                        Next nBlock
                        If bResult = False Then
                            Exit For
                        End If
                    Next nSector
                    If bResult Then
                        '// Reading MAD Administrator Key
                        szMadAdminKey = m_oCard.getKey(0, MifareCard.KeyTypeConstants.KEY_B)
                        If m_oReader.mfGetWritable(0, 0, szMadAdminKey) Then
                            m_bIsMADAdmin = True
                        Else
                            m_bIsMADAdmin = False
                        End If
                    End If
                Else
                    bResult = False
                End If
            End If
            If bResult Then
                ' The directory is written back only with the MAD admin key; a read-only card is
                ' still initialised from what was read.
                If m_bIsMADAdmin Then bResult = writeDirectory()
                m_bIsInitial = True
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' These properties read the card lazily. If that read fails, they return the values left from
    ''' the last successful read, or the defaults.
    ''' </summary>
    Public ReadOnly Property madIsMAD() As Boolean
        Get
            If m_bIsInitial = False Then madInitial()
            Return m_bIsMAD
        End Get
    End Property

    Public ReadOnly Property madIsMultiApp() As Boolean
        Get
            If m_bIsInitial = False Then madInitial()
            Return m_bIsMultiApp
        End Get
    End Property

    Public ReadOnly Property madVersion() As Integer
        Get
            If m_bIsInitial = False Then madInitial()
            Return m_nMADVersion
        End Get
    End Property

    ''' <summary>
    ''' Returns each distinct AID once, in sector order, skipping the two directory entries and
    ''' counting FREE entries in iFreeCount. Duplicates are caught by searching the comma-joined
    ''' result string. With nothing loaded, it returns Nothing and leaves iFreeCount untouched.
    ''' Example: entries 0000, 1234, 1234, 0000 for sectors 1-4 give {"1234"} and iFreeCount 2.
    ''' </summary>
    Public Function madEnumAID(Optional ByRef iFreeCount As Integer = 0) As String()
        Dim nIdx As Integer
        Dim sResult As String
        Dim sValue As String
        Dim sResults() As String = Nothing

        sResult = ""
        If Not m_szAIDs Is Nothing Then
            iFreeCount = 0
            For nIdx = 0 To m_szAIDs.Length - 1
                If nIdx = MAD_1_DIR_SECTOR OrElse nIdx = MAD_2_DIR_SECTOR Then Continue For
                sValue = m_szAIDs(nIdx)
                If sValue = HexStr(CType(AID_CODE.FREE, Long), 4) Then
                    iFreeCount = iFreeCount + 1
                    Continue For
                End If
                If InStr(sResult, m_szAIDs(nIdx)) = 0 Then
                    If sResult <> "" Then sResult += ","
                    sResult += m_szAIDs(nIdx)
                End If
            Next nIdx
            If sResult <> "" Then
                sResults = sResult.Split(CType(",", Char))
            Else
                ' ReDim to -1 gives a zero-length array, so a card with only free sectors yields
                ' an empty array that callers such as madFormat can test with Length.
                ReDim sResults(-1)
            End If
        End If
        Return sResults
    End Function

    ''' <summary>
    ''' Search cursor shared by every caller of madGetNextSectorNum: the last sector returned and
    ''' the AID it was found for. Searches for two AIDs that are interleaved reset each other's
    ''' position.
    ''' </summary>
    Dim m_nLastSectorNum As Integer
    Dim m_szLastFindAID As String
    ''' <summary>
    ''' Returns the next sector whose directory entry equals searchAID, or -1. The scan restarts at
    ''' the beginning, or at the end when isEndToBegin is set, whenever isFirst is set, the AID
    ''' changes or the last result was -1. Otherwise it resumes beside the last hit. Because -1 is
    ''' stored as the cursor, calling again after -1 starts over, so loops must stop at the first
    ''' -1.
    ''' </summary>
    Public Function madGetNextSectorNum(ByVal searchAID As String, _
    Optional ByVal isFirst As Boolean = False, _
    Optional ByVal isEndToBegin As Boolean = False, _
    Optional ByVal isContinue As Boolean = True) As Integer
        Dim nIdx, nResult, nLast As Integer
        nResult = -1
        ' madInitial is called on every search but rereads the card only when nothing has been
        ' loaded.
        madInitial()
        If Not m_szAIDs Is Nothing Then
            If isFirst = False AndAlso m_nLastSectorNum <> -1 Then
                '// Continue
                If m_szLastFindAID <> searchAID Then
                    '// Find another AID, Reset NextSector pointer
                    m_nLastSectorNum = -1
                End If
            Else
                '// New Find
                m_nLastSectorNum = -1
            End If
            nLast = m_nLastSectorNum
            ' Going backwards, a fresh search starts from m_szAIDs.Length, so the first index
            ' examined is the last sector.
            If isEndToBegin Then
                If m_nLastSectorNum = -1 Then
                    m_nLastSectorNum = m_szAIDs.Length
                End If
                For nIdx = m_nLastSectorNum - 1 To 0 Step -1
                    If nIdx <> MAD_1_DIR_SECTOR And nIdx <> MAD_2_DIR_SECTOR Then
                        If m_szAIDs(nIdx) = searchAID Then
                            nResult = nIdx
                            Exit For
                        End If
                    End If
                Next nIdx
            Else
                '// Start to End
                For nIdx = m_nLastSectorNum + 1 To m_szAIDs.Length - 1
                    If nIdx <> MAD_1_DIR_SECTOR And nIdx <> MAD_2_DIR_SECTOR Then
                        If m_szAIDs(nIdx) = searchAID Then
                            nResult = nIdx
                            Exit For
                        End If
                    End If
                Next nIdx
            End If
        End If
        ' With isContinue, a hit that is not next to the previous one ends the run. For an AID in
        ' sectors 3, 4 and 7, the calls return 3, 4 and then -1, because |4 - 7| is 3. nLast is
        ' taken before the scan, and it is -1 on the first call of a search, so that call always
        ' passes.
        If isContinue AndAlso nLast <> -1 AndAlso Math.Abs(nLast - nResult) <> 1 Then
            nResult = -1
        End If
        m_nLastSectorNum = nResult
        m_szLastFindAID = searchAID
        Return nResult
    End Function

    ''' <summary>
    ''' Sums the byte size that getSectorSize reports for each sector in the AID's adjacent run. An
    ''' unknown AID gives 0.
    ''' </summary>
    Public Function madGetAIDSize(ByVal szAID As String) As Long
        Dim result As Long
        Dim sectorNo As Integer

        ' AID available for more than one sector or only one sector
        sectorNo = Me.madGetNextSectorNum(searchAID:=szAID, isFirst:=True, isEndToBegin:=False, isContinue:=True)
        Do Until sectorNo = -1
            result = result + Me.m_oCard.getSectorSize(sectorNo, 0, 0)
            sectorNo = Me.madGetNextSectorNum(searchAID:=szAID, isFirst:=False, isEndToBegin:=False, isContinue:=True)
        Loop
        Return result
    End Function
    ''' <summary>
    ''' Reads the AID's adjacent run of sectors into bytData, starting offset bytes into the run.
    ''' With size 0 the result grows sector by sector to the end of the run. With size above 0, a
    ''' buffer of exactly size bytes is filled, and later sectors are still read but not copied.
    ''' Returns False and leaves bytData unchanged if the AID has no sectors or any sector cannot be
    ''' read.
    ''' </summary>
    Public Function madGetDATA(ByVal szAID As String, _
        ByRef bytData() As Byte, _
        Optional ByVal offset As Integer = 0, _
        Optional ByVal size As Integer = 0) As Boolean
        Dim currentSector, i As Integer
        Dim bytJoined() As Byte
        Dim SectorTrailerBlk As Integer
        Dim Hasnext As Boolean
        Dim bHasRead As Boolean
        Dim ActualSize As Integer
        Hasnext = False
        Dim sectorData() As Byte
        Dim Data() As Byte = Nothing
        ActualSize = 0
        If size > 0 Then
            ReDim Data(size - 1)
        End If
        currentSector = madGetNextSectorNum(szAID, True, False, True)
        Do Until currentSector = -1
            ' getSectorBlock returns the card object's cached data for the sector. When that is
            ' incomplete, every block except the trailer is read from the card with a Nothing
            ' buffer, and the cache is then asked again.
            sectorData = Me.m_oCard.getSectorBlock(currentSector, 0, 0, bHasRead)
            If Not bHasRead Then
                'Not enought data to read the sector
                Me.m_oCard.getSectorSize(currentSector, SectorTrailerBlk, 0)
                For i = 0 To (SectorTrailerBlk - 2)
                    Me.m_oReader.mfReadEx(CType(currentSector, Byte), CType(i, Byte), Nothing, -1, 0)
                Next
                sectorData = Me.m_oCard.getSectorBlock(currentSector, 0, 0, bHasRead)
            End If
            If bHasRead Then
                If offset < sectorData.Length Then
                    ' Only the size-0 case reaches this branch, since a positive size preallocated
                    ' Data. The first sector's bytes from offset onward become the start of the
                    ' result.
                    If Data Is Nothing Then
                        ReDim Data(sectorData.Length - offset - 1)
                        Array.Copy(sourceArray:=sectorData, _
                                   sourceIndex:=offset, _
                                   destinationArray:=Data, _
                                   destinationIndex:=0, _
                                   length:=Data.Length)
                        offset = 0
                    Else
                        If size > 0 Then
                            ' Copies only what still fits. With size 10 and offset 5 in a 48-byte
                            ' sector, bytes 5-14 are copied and ActualSize becomes 10; after that,
                            ' later sectors add nothing.
                            If sectorData.Length + ActualSize - offset > size Then
                                If size - ActualSize + offset > 0 Then
                                    Array.Copy(sourceArray:=sectorData, _
                                     sourceIndex:=offset, _
                                     destinationArray:=Data, _
                                     destinationIndex:=ActualSize, _
                                     length:=size - ActualSize)
                                    ActualSize = size
                                End If
                            Else
                                Array.Copy(sourceArray:=sectorData, _
                                     sourceIndex:=offset, _
                                     destinationArray:=Data, _
                                     destinationIndex:=ActualSize, _
                                     length:=sectorData.Length - offset)
                                ActualSize = ActualSize + (sectorData.Length - offset)
                            End If
                            offset = 0
                        Else
                            ' Without a size, the result is rebuilt by concatenation. offset is
                            ' already 0 here, because the first copied sector cleared it.
                            ReDim bytJoined(Data.Length + sectorData.Length - 1)
                            Array.Copy(sourceArray:=Data, _
                                   sourceIndex:=0, _
                                   destinationArray:=bytJoined, _
                                   destinationIndex:=0, _
                                   length:=Data.Length)
                            Array.Copy(sourceArray:=sectorData, _
                                       sourceIndex:=offset, _
                                       destinationArray:=bytJoined, _
                                       destinationIndex:=Data.Length, _
                                       length:=sectorData.Length)
                            offset = 0
                            Data = bytJoined
                        End If
                    End If
                    Hasnext = True
                Else
                    ' Sectors that lie wholly inside the offset are skipped by subtracting their
                    ' length. With 48-byte sectors and offset 50, the first sector is passed and
                    ' copying starts at byte 2 of the second.
                    offset = offset - sectorData.Length
                End If
            Else
                Hasnext = False
                Exit Do
            End If
            currentSector = madGetNextSectorNum(szAID, False, False, True)
        Loop
        ' Hasnext reflects the last sector handled: a run that ends normally returns True, and a
        ' failed read returns False.
        If Hasnext Then
            bytData = Data
        End If
        Return Hasnext
    End Function

    ''' <summary>
    ''' Writes size bytes of bytData (all of it when size is 0) into the AID's adjacent run,
    ''' starting offset bytes in, block by block and skipping trailers. It first totals the run's
    ''' size and writes nothing if size + offset does not fit. Returns the result of the last block
    ''' write, or False when nothing was written.
    ''' </summary>
    Public Function madSetData(ByVal szAID As String, _
                               ByVal bytData() As Byte, _
                               Optional ByVal offset As Integer = 0, _
                               Optional ByVal size As Integer = 0, _
                               Optional ByVal preserve As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Dim dataResult() As Byte
        Dim dataBuffer() As Byte
        Dim nBlock, trailerBlk As Integer
        Dim currentSector, length, totalSize, blockSize, nWritten As Integer
        dataBuffer = Nothing
        dataResult = Nothing
        ' size may not exceed the array, because exactly the first size bytes of bytData are
        ' copied.
        If bytData IsNot Nothing AndAlso bytData.Length >= size Then
            If size = 0 Then
                size = bytData.Length
            End If
            currentSector = Me.madGetNextSectorNum(searchAID:=szAID, _
                                                   isFirst:=True, _
                                                   isEndToBegin:=False, _
                                                   isContinue:=True)
            Do Until currentSector = -1
                totalSize = totalSize + Me.m_oCard.getSectorSize(currentSector, 0, 0)
                currentSector = Me.madGetNextSectorNum(searchAID:=szAID, _
                                                   isFirst:=False, _
                                                   isEndToBegin:=False, _
                                                   isContinue:=True)

            Loop
            ' Each target block is read first, so the bytes before offset, and the bytes after the
            ' data when preserve is True, keep their card contents. A failed read starts the block
            ' from zeros instead.
            If totalSize >= size + offset Then
                currentSector = Me.madGetNextSectorNum(searchAID:=szAID, _
                                                   isFirst:=True, _
                                                   isEndToBegin:=False, _
                                                   isContinue:=True)
                nWritten = 0
                Do Until currentSector = -1
                    'Get the sector size
                    Me.m_oCard.getSectorSize(currentSector, trailerBlk, blockSize)
                    'Go with the block increments
                    For nBlock = 0 To (trailerBlk - 2)
                        'First check if this block needs to be modifed
                        'If not exceed the offset
                        If offset < blockSize Then
                            'If failed avoid restore the data
                            If Not Me.m_oReader.mfReadEx(CType(currentSector, Byte), CType(nBlock, Byte), dataResult, -1, 0) Then
                                'clear
                                dataResult = New Byte(blockSize - 1) {}
                            End If
                            'Check if the block is full
                            If blockSize < size - nWritten + offset Then
                                ' The remaining data plus offset overflows this block, so the
                                ' block is filled from offset to its end and the next block
                                ' continues at its start.
                                Array.Copy(sourceArray:=bytData, _
                                   sourceIndex:=nWritten, _
                                   destinationArray:=dataResult, _
                                   destinationIndex:=offset, _
                                   length:=blockSize - offset)
                                bResult = Me.m_oReader.mfWriteEx(CType(currentSector, Byte), _
                                                                 CType(nBlock, Byte), _
                                                                 dataResult, -1, 0)
                                If Not bResult Then
                                    Exit Do
                                End If
                                nWritten = nWritten + blockSize - offset
                                offset = 0
                            Else
                                'Fill up the block
                                length = size - nWritten
                                ' The remaining data fits in this block. Example with 16-byte
                                ' blocks, offset 20 and size 10: block 0 is skipped, leaving
                                ' offset 4, and block 1 then receives the 10 bytes at positions
                                ' 4-13.
                                Array.Copy(sourceArray:=bytData, _
                                   sourceIndex:=nWritten, _
                                            destinationArray:=dataResult, _
                                            destinationIndex:=offset, _
                                            length:=length)
                                ' Without preserve, the bytes after the data are zeroed. Once all
                                ' data is written, each later block of the run also reaches this
                                ' branch with length 0, so the rest of the run is written as
                                ' zeros. That zero gives madGetACSIIData a zero header to stop at.
                                If Not preserve Then
                                    'Fill up with zeros
                                    dataBuffer = New Byte(blockSize - 1) {}
                                    Array.Copy(sourceArray:=dataBuffer, _
                                           sourceIndex:=0, _
                                           destinationArray:=dataResult, _
                                           destinationIndex:=offset + length, _
                                                length:=blockSize - length - offset)
                                End If


                                bResult = Me.m_oReader.mfWriteEx(CType(currentSector, Byte), _
                                                                 CType(nBlock, Byte), _
                                                                 dataResult, -1, 0)
                                If Not bResult Then
                                    Exit Do
                                End If
                                nWritten = nWritten + length
                                offset = 0
                            End If
                        Else
                            offset = offset - blockSize
                        End If
                        ' Progress is the share of size written so far, reported once per block,
                        ' including skipped blocks.
                        RaiseEvent OnMessages(MessageType.MsgProgress, "SetData", CType((nWritten / size) * 100, Integer))
                    Next
                    currentSector = Me.madGetNextSectorNum(searchAID:=szAID, _
                                       isFirst:=False, _
                                       isEndToBegin:=False, _
                                       isContinue:=True)
                Loop
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Parses length-prefixed ASCII records stored in the AID's adjacent run; a record may cross
    ''' block and sector boundaries. Each record is a header byte (length L in bits 0-5, type in
    ''' bits 6-7), then L-1 text bytes, then a zero, and a zero header ends the list. With dataType
    ''' NONE, all records are returned in order, up to length of them when length is above 0.
    ''' Otherwise only the first record of that type is returned. szData and dataName are replaced
    ''' only on success.
    ''' </summary>
    Public Function madGetACSIIData(ByVal szAID As String, _
                                    ByRef szData() As String, _
                                    Optional ByVal dataType As MAD.ASCII_DATA_TYPE = MAD.ASCII_DATA_TYPE.NONE, _
                                    Optional ByVal length As Integer = 0, _
                                    Optional ByRef dataSize As Integer = 0, _
                                    Optional ByRef dataName() As MAD.ASCII_DATA_TYPE = Nothing) As Boolean
        Dim bResult As Boolean = False
        Dim blockResult As Boolean
        Dim String_Buff() As Byte
        Dim Array_Buff() As Byte
        Dim collectionData As New ArrayList
        Dim collectionDataName As New ArrayList
        Dim nByte, nBlock, blockCount, currentSector, Data_Byte, Data_Index As Integer
        Dim nAsciiEncoding As New ASCIIEncoding
        Dim headerData As ASCII_DATA_TYPE
        Data_Byte = 0
        Data_Index = 0
        String_Buff = Nothing
        currentSector = Me.madGetNextSectorNum(searchAID:=szAID, _
                                                   isFirst:=True, _
                                                   isEndToBegin:=False, _
                                                   isContinue:=True)
        Do Until currentSector = -1
            ' getSectorSize returns the block count here, and the last block is the trailer, so
            ' data blocks run from 0 to count-2.
            Me.m_oCard.getSectorSize(currentSector, blockCount, 0)
            'Go with the block increments
            For nBlock = 0 To (blockCount - 2) ' data range from 00 to 13 of 16 blocks  -- last 2 blocks, DONOT have information on card - information is zero.
                Array_Buff = Me.m_oCard.getBlock(currentSector, nBlock, blockResult)
                If Not blockResult Then
                    blockResult = Me.m_oReader.mfReadEx(CType(currentSector, Byte), CType(nBlock, Byte), Array_Buff, -1, 0)
                End If
                If blockResult Then
                    'Analyzing ASCII data
                    For nByte = 0 To Array_Buff.Length - 1 '15
                        ' Data_Byte doubles as parser state: 0 means the next byte is a header,
                        ' and any other value is the length of the record being read. Example:
                        ' header &H43 gives L = 3 and type 1 (GIVEN_NAME), so the bytes 'A', 'B'
                        ' and a zero complete the record "AB".
                        If Data_Byte = 0 Then
                            'HEADER
                            'BIT 0 - BIT 5 : LENGTH - ex.000001xx = 1 byte
                            '"000010xx = 2 bytes
                            Data_Byte = Array_Buff(nByte) And &H3F
                            'BIT 6 - BIT 7 : DATA TYPE - ex. range is 01 - surname
                            headerData = CType(CType(Array_Buff(nByte) And &HC0, Integer) >> 6, MAD.ASCII_DATA_TYPE)
                            ' A zero header, which madSetData leaves after the last record, ends
                            ' parsing. Records collected before it still make the call succeed.
                            If Data_Byte <= 0 Then 'while uses "Data_Byte - 2" for size of byte array it can't use 0b
                                'Stop reading
                                GoTo exitloop
                            End If
                            Data_Index = 0
                            'Setup new byte array with the size from header
                            ReDim String_Buff(Data_Byte - 2) ' Which is "Dim String_Buff(4)" 
                        Else
                            Data_Index = Data_Index + 1
                            ' A record ends at index L for ordinary lengths. When the length field
                            ' is &H3F, it ends at the first zero byte instead, which allows up to
                            ' 62 text bytes.
                            If ((Data_Byte <> &H3F) AndAlso (Data_Index = Data_Byte)) OrElse ((Data_Byte = &H3F) AndAlso (Array_Buff(nByte) = &H0)) Then
                                'End in 0
                                If (Array_Buff(nByte) = &H0) Then
                                    ' Add this header into array
                                    collectionDataName.Add(headerData)
                                    If dataType = ASCII_DATA_TYPE.NONE Then 'REQUEST ALL DATA -> will be similar as the old Lib/DLL version that will collect everything in data field and seperate by '|' 
                                        'End in 0  'get from BIT 6 to BIT 7(&H00B) then it will start the fisrt row
                                        '"000000xx = surname = String_Buff(0)    mapping to the first "Data_Index" ------ "000010xx = given name =String_Buff(1)
                                        collectionData.Add(nAsciiEncoding.GetString(String_Buff, 0, String_Buff.Length))
                                        Data_Byte = 0
                                        bResult = True
                                        If length > 0 AndAlso collectionData.Count = length Then
                                            GoTo exitloop
                                        End If
                                    Else
                                        ' For a specific type, records that do not match are only
                                        ' measured and skipped. The first match is returned alone
                                        ' and ends parsing.
                                        If headerData = dataType Then
                                            'this is assuming that when the data type matchs
                                            'End in 0  'get from BIT 6 to BIT 7(&H00B) then it will start the fisrt row
                                            '"000000xx = surname = String_Buff(0)    mapping to the first "Data_Index" ------ "000010xx = given name =String_Buff(1)
                                            collectionData.Add(nAsciiEncoding.GetString(String_Buff, 0, String_Buff.Length))
                                            Data_Byte = 0
                                            bResult = True
                                            GoTo exitloop
                                        End If
                                    End If
                                    ' dataSize adds to the caller's value, not from zero. It grows
                                    ' by the full length (header, text and zero) of each record
                                    ' that does not end parsing. For example, "AB" adds 4.
                                    dataSize = dataSize + String_Buff.Length + 2 'decipher the size of byte array that excludes 1 byte of header.
                                    ' A record of another type is passed: the next byte is a header.
                                    Data_Byte = 0
                                Else
                                    ' A record whose closing byte is not zero stops parsing, and
                                    ' the call fails.
                                    bResult = False 'this line will not be called if the card is compatible with the standard.  
                                    Exit Do
                                End If
                            Else ' continous to add more data 
                                'continous to add more data 
                                If Data_Index > String_Buff.Length Then
                                    ' Only the &H3F form can get here, when no zero arrives within
                                    ' 62 text bytes.
                                    bResult = False
                                    Exit Do
                                End If
                                String_Buff(Data_Index - 1) = Array_Buff(nByte)
                            End If
                        End If
                    Next
                Else
                    ' A block that is neither cached nor readable fails the whole call.
                    bResult = False
                    GoTo exitloop
                End If
            Next
            currentSector = Me.madGetNextSectorNum(searchAID:=szAID, _
                                               isFirst:=False, _
                                               isEndToBegin:=False, _
                                               isContinue:=True)
        Loop
exitloop:
        ' collectionDataName received one entry per completed record. In filtered mode, dataName
        ' therefore lists the types of every record up to and including the match, while szData
        ' holds only the match.
        If bResult Then
            szData = CType(collectionData.ToArray(GetType(String)), String())
            dataName = CType(collectionDataName.ToArray(GetType(MAD.ASCII_DATA_TYPE)), MAD.ASCII_DATA_TYPE())
        End If
        nAsciiEncoding = Nothing
        Return bResult
    End Function

    ''' <summary>
    ''' Encodes each non-empty string as a record in madGetACSIIData's format and writes the records
    ''' one after another from the start of the AID's run. Both arrays must be non-null and of equal
    ''' length, and length caps how far through the array processing goes. Returns False if no
    ''' record was written or a write failed.
    ''' </summary>
    Public Function madSetACSIIData(ByVal szAID As String, _
                                    ByVal szData() As String, _
                                    ByVal dataType() As MAD.ASCII_DATA_TYPE, _
                                    Optional ByVal length As Integer = 0) As Boolean
        Dim result As Boolean = False
        Dim dataArray(), bytRecord() As Byte
        Dim dataSize, recordIdx As Integer
        Dim oAsciiEncoding As ASCIIEncoding
        dataSize = 0
        oAsciiEncoding = New ASCIIEncoding
        If (szData IsNot Nothing And dataType IsNot Nothing) AndAlso _
        szData.Length = dataType.Length Then
            If length = 0 Then
                length = szData.Length
            End If
            For recordIdx = 0 To szData.Length - 1
                If szData(recordIdx) <> "" Then
                    dataArray = oAsciiEncoding.GetBytes(szData(recordIdx))
                    ' The record is two bytes longer than the text: the header, the text, and a
                    ' final byte that ReDim leaves zero as the terminator. Example: "AB" as
                    ' GIVEN_NAME becomes 43 41 42 00.
                    ReDim bytRecord(dataArray.Length + 1)
                    bytRecord(0) = CType(((dataArray.Length + 1) And &H3F) Or ((CType(dataType(recordIdx), Byte) << 6) And &HC0), Byte)
                    Array.Copy(sourceArray:=dataArray, _
                               sourceIndex:=0, _
                               destinationArray:=bytRecord, _
                               destinationIndex:=1, _
                               length:=dataArray.Length)
                    ' Each record goes to offset dataSize with preserve False, so everything after
                    ' it in the run is zeroed. The next record overwrites that zero, and the zero
                    ' left after the last record ends the list for readers.
                    If madSetData(szAID, bytRecord, dataSize, 0, False) Then
                        result = True
                        dataSize = dataSize + bytRecord.Length
                    Else
                        result = False
                        Exit For
                    End If
                    ' The stop test sits inside the non-empty branch, so it fires only when the
                    ' string at index length-1 is written. If that string is empty, processing
                    ' carries on past it.
                    If length > 0 AndAlso recordIdx = length - 1 Then Exit For
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' With no AID, sets Key B of the directory sectors on the card object and stores the key as
    ''' the admin key. Once the object is initialised, it also rechecks whether the key grants write
    ''' access to sector 0. With an AID, it sets Key B of each sector in that AID's adjacent run.
    ''' </summary>
    Public Sub madSetAdminKey(ByVal szKey As String, Optional ByVal szAID As String = "")
        Dim nSecNum As Integer
        If szAID = "" Then
            m_oCard.setKEY(szKey, MifareCard.KeyTypeConstants.KEY_B, 0)
            ' Sector 16 is set only for version 2, so before madInitial has read the GPB, only
            ' sector 0 gets the key.
            If m_nMADVersion = 2 Then m_oCard.setKEY(szKey, MifareCard.KeyTypeConstants.KEY_B, MAD_2_DIR_SECTOR)
            szMadAdminKey = szKey
            If m_bIsInitial Then
                If m_oReader.mfGetWritable(0, 0, szMadAdminKey) Then
                    m_bIsMADAdmin = True
                Else
                    m_bIsMADAdmin = False
                End If
            End If
        Else
            nSecNum = madGetNextSectorNum(szAID, True)
            Do Until nSecNum = -1
                m_oCard.setKEY(szKey, MifareCard.KeyTypeConstants.KEY_B, nSecNum)
                nSecNum = madGetNextSectorNum(szAID)
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Sets Key A on the card object for every sector in the AID's adjacent run. An empty AID does
    ''' nothing.
    ''' </summary>
    Public Sub madSetAppKey(ByVal szKey As String, Optional ByVal szAID As String = "")
        Dim nSecNum As Integer
        If szAID = "" Then Exit Sub
        nSecNum = madGetNextSectorNum(szAID, True)
        Do Until nSecNum = -1
            m_oCard.setKEY(szKey, MifareCard.KeyTypeConstants.KEY_A, nSecNum)
            nSecNum = madGetNextSectorNum(szAID)
        Loop
    End Sub
    '============================================================================

    '// Private Method ===========================================================
    Private Function HexStr(ByVal byt As Long, Optional ByVal iLen As Integer = 2) As String
        ' Left-pads the Hex output with zeros and keeps the rightmost iLen digits. HexStr(5, 4) is
        ' "0005", and HexStr(&H1234, 2) is "34".
        Return Right(StrDup(iLen, "0") + Hex(byt), iLen)
    End Function

    ''' <summary>
    ''' Bitwise CRC-8 over iLength bytes starting at iStart, most significant bit first. It starts
    ''' from &amp;HC7 and folds in &amp;H1D whenever the top bit shifts out. An iLength of -1, or
    ''' one larger than the bytes left, covers the buffer from iStart to its end. writeDirectory
    ''' passes start 1, so the CRC slot at byte 0 is excluded.
    ''' </summary>
    Public Shared Function madCRC8(ByRef bBuffer() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Integer
        Dim CRC As Byte = &HC7  ' Initialize CRC
        Dim iMaxLen As Integer  ' Store max length of byte buffer
        Dim iIndex As Integer
        Dim i As Integer

        iMaxLen = bBuffer.Length - iStart
        If iLength = -1 Or iLength > iMaxLen Then iLength = iMaxLen

        ' Loop all byte
        For iIndex = iStart To iStart + iLength - 1
            'XOR Byte value
            CRC = CRC Xor bBuffer(iIndex)
            For i = 0 To 7
                ' A left shift on a Byte drops the bit moved out, so the CRC stays within eight
                ' bits.
                If (CRC And &H80) <> 0 Then
                    'XOR Polynomial
                    CRC = (CRC << 1) Xor &H1D
                Else
                    CRC = (CRC << 1)
                End If
            Next
        Next

        Return CRC
    End Function

    ''' <summary>
    ''' Serialises m_szAIDs into directory blocks with a fresh CRC in byte 0 and writes them with
    ''' the admin key: 32 bytes to sector 0 blocks 1-2 and, for version 2, 48 bytes to sector 16
    ''' blocks 0-2. A block whose write permission cannot be obtained is skipped. The result is that
    ''' of the last write attempted, or False when no write happened or the directory is not a MAD.
    ''' </summary>
    Private Function writeDirectory() As Boolean
        Dim bResult As Boolean = False
        Dim bytData() As Byte
        Dim nSector As Integer
        If m_bIsMAD Then
            bytData = CType(getAIDArray(1), Byte())
            ' Byte 1 comes from m_szAIDs(0), so the CRC covers that byte plus the 30 entry bytes
            ' that follow it.
            bytData(0) = CType(madCRC8(bytData, 31, 1), Byte)
            For nSector = 1 To 2
                ' Require Information as following
                '1 : APP Condition (Byte 6)
                '2 : MAD Administrator Key (Key B) 
                '3 : User Specify Key (Key A)
                '4 : MAD Administrator Condition (Byte 6)
                If m_oReader.mfGetWritable(0, nSector, szMadAdminKey) Then
                    ' Block n of sector 0 takes the 16 bytes starting at (n-1)*16, so block 1 gets
                    ' bytes 0-15 and block 2 gets bytes 16-31.
                    bResult = CType(m_oReader.mfWriteEx(CType(0, Byte), CType(nSector, Byte), bytData, MAD_2_DIR_SECTOR, (nSector - 1) * MAD_2_DIR_SECTOR), Boolean)
                    If bResult = False Then Exit For
                End If
            Next nSector
            If bResult AndAlso m_nMADVersion = 2 Then
                bytData = CType(getAIDArray(2), Byte())
                ' The second directory has its own CRC over bytes 1-47, and the first of these
                ' comes from m_szAIDs(16).
                bytData(0) = CType(madCRC8(bytData, 47, 1), Byte)
                For nSector = 0 To 2
                    If m_oReader.mfGetWritable(MAD_2_DIR_SECTOR, nSector, szMadAdminKey) Then
                        bResult = CType(m_oReader.mfWriteEx(CType(MAD_2_DIR_SECTOR, Byte), CType(nSector, Byte), bytData, MAD_2_DIR_SECTOR, nSector * MAD_2_DIR_SECTOR), Boolean)
                        If bResult = False Then Exit For
                    End If
                Next nSector
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Inverse of madInitial's parsing: each four-digit entry becomes two bytes, low byte first,
    ''' and the "&amp;H" prefix lets the string conversion read hex. Version 1 uses entries 0-15 and
    ''' version 2 uses entries 16-39; any other value returns Nothing. Example: entry "0102" is
    ''' stored as 02 01.
    ''' </summary>
    Private Function getAIDArray(ByVal nMADVersion) As Byte()
        Dim bytData() As Byte
        Dim nIdx As Integer
        bytData = Nothing
        Select Case nMADVersion
            Case 1
                '16 Sector * 2 bytes
                ReDim bytData(31)
                For nIdx = 0 To 15
                    bytData(nIdx * 2) = CType("&H" & Right(m_szAIDs(nIdx), 2), Byte)
                    bytData((nIdx * 2) + 1) = CType("&H" & Left(m_szAIDs(nIdx), 2), Byte)
                Next nIdx
            Case 2
                '24 Sector * 2 bytes
                ReDim bytData(47)
                For nIdx = 0 To 23
                    bytData(nIdx * 2) = CType("&H" & Right(m_szAIDs(nIdx + MAD_2_DIR_SECTOR), 2), Byte)
                    bytData((nIdx * 2) + 1) = CType("&H" & Left(m_szAIDs(nIdx + MAD_2_DIR_SECTOR), 2), Byte)
                Next nIdx
        End Select
        Return bytData
    End Function

    ''' <summary>
    ''' Every overload ends in the twelve-argument madAssignAID. The ones without condition bytes
    ''' pass 6 for all four.
    ''' </summary>
    Public Function madAssignAID(ByVal szAID As String, ByVal nSecNum As Integer, ByVal isExpand As Boolean, ByVal szAdminKey As String, Optional ByVal szUserKey As String = MAD_USER_KEY) As Integer
        Return madAssignAID(szAID, nSecNum, 0, 0, 1, szAdminKey, szUserKey, isExpand)
    End Function

    Public Function madAssignAID(ByVal szAID As String, ByVal szAdminKey As String, Optional ByVal szUserKey As String = MAD_USER_KEY, Optional ByVal isExpand As Boolean = False) As Integer
        Return madAssignAID(szAID, -1, 0, 0, 1, szAdminKey, szUserKey, isExpand)
    End Function
    Public Function madAssignAID(ByVal szAID As String, ByVal nSecCount As Integer, ByVal szAdminKey As String, Optional ByVal szUserKey As String = MAD_USER_KEY) As Integer
        Return madAssignAID(szAID, -1, 0, 0, nSecCount, szAdminKey, szUserKey, False)
    End Function
    Public Function madAssignAID(ByVal szAID As String, ByVal nMinSize As Integer, ByVal nMaxSize As Integer, ByVal szAdminKey As String, Optional ByVal szUserKey As String = MAD_USER_KEY, Optional ByVal isExpand As Boolean = False) As Integer
        Return madAssignAID(szAID, -1, nMinSize, nMaxSize, 0, szAdminKey, szUserKey, False)
    End Function
    Public Function madAssignAID(ByVal szAID As String, ByVal nSecNum As Integer, ByVal nMinSize As Integer, ByVal nMaxSize As Integer, ByVal nSecCount As Integer, ByVal szAdminKey As String, Optional ByVal szUserKey As String = MAD_USER_KEY, Optional ByVal isExpand As Boolean = False) As Integer
        Return madAssignAID(szAID, nSecNum, nMinSize, nMaxSize, nSecCount, szAdminKey, CType(6, Byte), CType(6, Byte), CType(6, Byte), CType(6, Byte), szUserKey, isExpand)
    End Function
    Public Function madAssignAID(ByVal szAID As String, ByVal nSecCount As Integer, ByVal szAdminKey As String, ByVal szUserKey As String, ByVal bCB0 As Byte, ByVal bCB1 As Byte, ByVal bCB2 As Byte, ByVal bCB3 As Byte) As Integer
        Return madAssignAID(szAID, -1, 0, 0, nSecCount, szAdminKey, bCB0, bCB1, bCB2, bCB3, szUserKey, False)
    End Function
    Public Function madAssignAID(ByVal szAID As String, ByVal nMinSize As Integer, ByVal nMaxSize As Integer, ByVal szAdminKey As String, ByVal szUserKey As String, ByVal bCB0 As Byte, ByVal bCB1 As Byte, ByVal bCB2 As Byte, ByVal bCB3 As Byte) As Integer
        Return madAssignAID(szAID, -1, nMinSize, nMaxSize, 0, szAdminKey, bCB0, bCB1, bCB2, bCB3, szUserKey, False)
    End Function

    ''' <summary>
    ''' Claims free sectors for szAID, either until nSecCount sectors are assigned or, when a size
    ''' is given, until their total bytes reach nMaxSize. Each free sector is zeroed, its trailer is
    ''' made writable with the admin key and given szUserKey, szAdminKey and the condition bytes,
    ''' and only then is its directory entry set. Returns the number of sectors assigned, or 0 if
    ''' the directory write afterwards fails.
    ''' </summary>
    Public Function madAssignAID(ByVal szAID As String, ByVal nSecNum As Integer, ByVal nMinSize As Integer, ByVal nMaxSize As Integer, ByVal nSecCount As Integer, ByVal szAdminKey As String, ByVal bCB0 As Byte, ByVal bCB1 As Byte, ByVal bCB2 As Byte, ByVal bCB3 As Byte, Optional ByVal szUserKey As String = MAD_USER_KEY, Optional ByVal isExpand As Boolean = False) As Integer
        Dim bSuccess As Boolean
        Dim bResult As Boolean = False
        Dim nAssignCount, nTotalByte, nSecSize, nPercent As Integer
        If m_bIsInitial = False Then madInitial()
        If m_bIsInitial Then
            nAssignCount = 0
            nTotalByte = 0
            ' A missing maximum falls back to the minimum, and any positive size overrides the
            ' sector count. For example, nMinSize 100 with nMaxSize 0 gives size mode with a
            ' 100-byte target.
            If nMaxSize < nMinSize Then nMaxSize = nMinSize
            If nMaxSize > 0 Then nSecCount = 0
            ' bSuccess marks size mode and is also passed as isEndToBegin, so size mode takes free
            ' sectors from the end of the card and count mode takes them from the start. The
            ' default isContinue limits either mode to one adjacent run of free sectors, and
            ' resetting the cursor starts a fresh search.
            bSuccess = (nSecCount <= 0)
            m_nLastSectorNum = -1
            nSecNum = madGetNextSectorNum(HexStr(CType(AID_CODE.FREE, Long), 4), False, bSuccess)
            Do Until nSecNum = -1
                bResult = clearSector(nSecNum)
                If bResult Then
                    ' Trailer writes need write permission first. mfAccessCondition then applies
                    ' szUserKey, szAdminKey and the condition bytes, and a failure leaves the
                    ' sector unassigned while the search goes on.
                    If m_oReader.mfGetWritable(nSecNum, True, szMadAdminKey) Then
                        bResult = m_oReader.mfAccessCondition(szUserKey, szAdminKey, bCB0, bCB1, bCB2, bCB3)
                    Else
                        bResult = False
                    End If
                    If bResult Then
                        m_szAIDs(nSecNum) = szAID
                        nAssignCount = nAssignCount + 1
                        nSecSize = m_oCard.getSectorSize(nSecNum, 0, 0)
                        nTotalByte = nTotalByte + nSecSize
                    End If
                End If
                If bSuccess Then
                    ' Example: with 48-byte sectors and a 100-byte target, three sectors give 144
                    ' bytes and the loop stops, with the last report clamped to 100 percent.
                    nPercent = CType((nTotalByte / nMaxSize) * 100, Integer)
                    If nPercent > 100 Then nPercent = 100
                    RaiseEvent OnMessages(MessageType.MsgProgress, "AssignAID", nPercent)
                    If nTotalByte >= nMaxSize Then Exit Do
                Else
                    RaiseEvent OnMessages(MessageType.MsgProgress, "AssignAID", CType((nAssignCount / nSecCount) * 100, Integer))
                    If nAssignCount >= nSecCount Then Exit Do
                End If
                nSecNum = madGetNextSectorNum(HexStr(CType(AID_CODE.FREE, Long), 4), False, bSuccess)
            Loop
            If nAssignCount > 0 Then
                ' The directory is written once for all new entries. If that write fails, m_szAIDs
                ' and the sectors keep their changes, but the call reports 0.
                If writeDirectory() = False Then nAssignCount = 0
            End If
        End If
        Return nAssignCount
    End Function

    ''' <summary>
    ''' Frees each sector of the AID's adjacent run: it zeroes the data blocks, resets the trailer
    ''' to MAD_USER_KEY, the stored admin key and conditions 1,1,1,6, and marks the entry FREE. A
    ''' sector that cannot be zeroed stays assigned and the next one is tried, but a trailer that
    ''' cannot be reset stops the loop. The directory is rewritten only if the last sector handled
    ''' succeeded, and an unknown AID returns False.
    ''' </summary>
    Public Function madRemoveAID(ByVal szAID As String, ByVal szAdminKey As String) As Boolean
        Dim bResult As Boolean = False
        Dim nSector As Integer
        nSector = madGetNextSectorNum(szAID, True)
        Do Until nSector = -1
            bResult = clearSector(nSector)
            If bResult Then
                bResult = m_oReader.mfAccessCondition(MAD_USER_KEY, szMadAdminKey, 1, 1, 1, 6)
                If bResult Then
                    m_szAIDs(nSector) = HexStr(CType(AID_CODE.FREE, Long), 4)
                Else
                    Exit Do
                End If
            End If
            nSector = madGetNextSectorNum(szAID)
        Loop
        ' During a format, m_iFormatMad counts removed AIDs for the progress report. It stays
        ' nonzero after such a format until the next madFormat resets it.
        If m_iFormatMad > 0 Then
            RaiseEvent OnMessages(MessageType.MsgProgress, "Format", CType((m_iFormatMad / m_szAIDs.Length) * 100, Integer))
            m_iFormatMad = m_iFormatMad + 1
        End If
        If bResult Then
            bResult = writeDirectory()
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Formats only when mfRequestEx(0) reports a card. madInitial here reads the directory only if
    ''' it has not been read yet.
    ''' </summary>
    Public Overridable Function madFormatEx(Optional ByVal bForce As Boolean = True, Optional ByVal reserveSecNum As Integer = -1, Optional ByVal reserveAID As String = "0001") As Boolean
        Dim result As Boolean = False

        With m_oReader
            If .mfRequestEx(0) <> 0 Then
                Call madInitial()
                result = madFormat(0, bForce, reserveSecNum, reserveAID)
            End If
        End With
        Return result
    End Function
    ''' <summary>
    ''' Brings the card to an empty directory. On a card with a directory, every AID except
    ''' reserveAID is removed. A card without one is treated as new: each sector except
    ''' reserveSecNum is zeroed and given MAD_USER_KEY, the admin key and conditions 1,1,1,6, the
    ''' directory sectors also receive the GPB, and a directory of FREE and DEFECT entries is
    ''' written. With bForce False, the first failure stops the work. On success the directory is
    ''' reread.
    ''' </summary>
    Public Overridable Function madFormat(Optional ByRef iState As Integer = 0, Optional ByVal bForce As Boolean = True, Optional ByVal reserveSecNum As Integer = -1, Optional ByVal reserveAID As String = "0001") As Boolean
        Dim isGPB As Boolean = False
        Dim bGetWritable, bGetWritable0 As Boolean
        Dim gpb As Byte
        Dim madAdminKey As String
        Dim madAIDs() As String
        Dim nCount As Integer
        Dim madAIDLength As Integer
        Dim st As Integer
        Dim ct As Integer
        Dim classType As MifareCard.CardTypeConstants
        Dim madSector As Integer

        m_iFormatMad = 0

        ' Requires a known card type that is currently selected; otherwise the format fails and
        ' m_bIsMAD is cleared.
        If m_oCard.CardClass <> MifareCard.CardTypeConstants.MIFARE_None AndAlso _
        m_oCard.bIsSelected Then
            If m_bIsInitial = False Then madInitial()
            If m_bIsMAD Then
                ' madEnumAID lists each AID once, and madRemoveAID frees the adjacent run that
                ' starts at that AID's first sector.
                madAIDs = madEnumAID(0)
                If madAIDs.Length > 0 Then
                    For nCount = 0 To madAIDs.Length - 1
                        If madAIDs(nCount) = reserveAID Then
                            isGPB = True
                        Else
                            madSector = madGetNextSectorNum(madAIDs(nCount), True)
                            madAdminKey = m_oCard.getKey(madSector, MifareCard.KeyTypeConstants.KEY_B)
                            isGPB = madRemoveAID(madAIDs(nCount), madAdminKey)
                            m_iFormatMad = 1
                        End If
                        ' Without bForce, the first failed removal ends the loop and the format
                        ' fails.
                        If (Not bForce AndAlso isGPB = False) Then Exit For
                    Next
                Else
                    isGPB = True
                End If
            Else
                isGPB = True
                classType = m_oCard.CardClass
                ' The card class sets the directory size: a 1K card gets 16 entries and version 1,
                ' and a 4K card gets 40 entries and version 2. Other classes cannot be formatted
                ' this way.
                If classType = MifareCard.CardTypeConstants.MIFARE_1K Then
                    ReDim m_szAIDs(15)
                    m_nMADVersion = 1
                ElseIf classType = MifareCard.CardTypeConstants.MIFARE_4K Then
                    ReDim m_szAIDs(39)
                    m_nMADVersion = 2
                Else
                    isGPB = False
                End If
                If isGPB Then
                    bGetWritable0 = False : bGetWritable = False
                    For nCount = 0 To m_szAIDs.Length - 1
                        ' The reserved sector is neither cleared nor rekeyed. It is later recorded
                        ' under reserveAID padded to four digits, so "1" becomes "0001".
                        If nCount = reserveSecNum Then
                            isGPB = False
                        Else
                            isGPB = clearSector(nCount)
                        End If
                        ' getSectorSize returns the block count, so madAIDLength - 1 below is this
                        ' sector's trailer block.
                        st = nCount
                        Call m_oCard.getSectorSize(st, madAIDLength, 0)
                        If isGPB Then
                            isGPB = m_oReader.mfGetWritable(st, madAIDLength - 1, "")  ' Need to get write permission before try to change to default access condition (APP - TRUE)
                            If isGPB Then
                                ct = nCount
                                ' The two directory sectors keep their trailers for now, because
                                ' their access conditions are written after the loop together with
                                ' the GPB.
                                If ct = 0 Then
                                    bGetWritable0 = True
                                ElseIf ct = MAD_2_DIR_SECTOR Then
                                    bGetWritable = True
                                Else
                                    isGPB = m_oReader.mfAccessCondition(MAD_USER_KEY, szMadAdminKey, 1, 1, 1, 6)
                                End If
                            End If
                        End If
                        If isGPB Then
                            m_szAIDs(nCount) = HexStr(CType(AID_CODE.FREE, Long), 4)
                            ' For MAD Version 1, Key A are Same for all Application
                            ' Key B are Same for all Application, Except Administrator is Different
                            m_oCard.setKEY(MAD_USER_KEY, MifareCard.KeyTypeConstants.KEY_A, nCount)
                            m_oCard.setKEY(szMadAdminKey, MifareCard.KeyTypeConstants.KEY_B, nCount)
                        Else
                            If nCount = reserveSecNum Then
                                m_szAIDs(nCount) = Right("0000" & reserveAID, 4)
                            Else
                                ' Reached only for a sector that failed. With bForce it is marked
                                ' DEFECT and the loop goes on; without it, the format stops.
                                If Not bForce AndAlso isGPB = False Then Exit For
                                m_szAIDs(nCount) = HexStr(CType(AID_CODE.DEFECT, Long), 4)
                            End If
                        End If
                        RaiseEvent OnMessages(MessageType.MsgProgress, "Format", CType((nCount / m_szAIDs.Length) * 100, Integer))
                    Next nCount
                    ' isGPB here is the result for the last sector handled, so the GPB and
                    ' directory are written only when that sector succeeded. The GPB sets bits 7
                    ' and 6 plus the version, so version 1 gives &HC1 and version 2 gives &HC2.
                    If isGPB Then
                        gpb = 0
                        gpb = CType(gpb Or &H80, Byte)
                        gpb = CType(gpb Or &H40, Byte)
                        gpb = CType(gpb Or CType(m_nMADVersion, Byte), Byte)
                        If bGetWritable0 Then
                            Call m_oCard.getSectorSize(0, madAIDLength, 0)
                            isGPB = m_oReader.mfGetWritable(0, madAIDLength - 1, "")  ' Need to get write permission before try to change to default access condition (APP - TRUE)
                            isGPB = m_oReader.mfAccessCondition(MAD_USER_KEY, szMadAdminKey, 1, 1, 1, 6, gpb)
                        End If
                        If bGetWritable Then
                            Call m_oCard.getSectorSize(MAD_2_DIR_SECTOR, madAIDLength, 0)
                            isGPB = m_oReader.mfGetWritable(MAD_2_DIR_SECTOR, madAIDLength - 1, "")  ' Need to get write permission before try to change to default access condition (APP - TRUE)
                            isGPB = m_oReader.mfAccessCondition(MAD_USER_KEY, szMadAdminKey, 1, 1, 1, 6, gpb)
                        End If
                        m_bIsMAD = True
                        ' m_bIsMAD must be True before writeDirectory, which writes nothing
                        ' otherwise.
                        isGPB = writeDirectory()
                    End If
                End If
            End If
        End If
        If isGPB Then
            ' madInitial(True) forces a reread, so the flags and entries match what was written.
            isGPB = madInitial(True)
        Else
            m_bIsMAD = False
        End If
        RaiseEvent OnMessages(MessageType.MsgProgress, "Format", 100)
        Return isGPB
    End Function
    ''' <summary>
    ''' Writes zero-filled blocks over every data block of the sector, leaving the trailer and
    ''' sector 0's block 0 untouched, and stops at the first failed write. Returns the last write's
    ''' result, so a sector with no data block to write returns False.
    ''' </summary>
    Private Function clearSector(ByVal nSecNum As Integer) As Boolean
        ' Parameter require for mfWriteEx
        ' Max nByteNum = 48, Index bet 0 - 47
        Dim bytData() As Byte
        Dim bResult As Boolean = False
        Dim nAddr, nSize, nLen As Integer
        m_oCard.getSectorSize(nSecNum, nSize, nLen)
        For nAddr = 0 To nSize - 2
            If (nSecNum = 0 AndAlso nAddr = 0) = False Then
                ReDim bytData(nLen - 1)
                bResult = CType(m_oReader.mfWriteEx(CType(nSecNum, Byte), CType(nAddr, Byte), bytData, -1, 0), Boolean)
                If bResult = False Then
                    Exit For
                End If
            End If
        Next nAddr
        Return bResult
    End Function
    '============================================================================

    '//Property
#Region "Property"
    '// Not Evnet Caller
#Region "Property without raise event"
    ''' <summary>
    ''' Reads and writes m_bRasieEvent inverted.
    ''' </summary>
    Public Property withoutEvnet() As Boolean
        Get
            Return Not m_bRasieEvent
        End Get
        Set(ByVal Value As Boolean)
            m_bRasieEvent = Not Value
        End Set
    End Property
#End Region
    '============================================================================

#Region "Event by Component"
    ''' <summary>
    ''' Each reader event is re-raised from this object unchanged, with the same arguments.
    ''' </summary>
    Private Sub m_oReader_OnCardEvent(ByVal iEvent As MifareReader.iCARD_EVENTS) Handles m_oReader.OnCardEvent
        RaiseEvent OnCardEvent(iEvent)
    End Sub

    Private Sub m_oReader_OnComm() Handles m_oReader.OnComm
        RaiseEvent OnComm()
    End Sub

    Private Sub m_oReader_OnGNetEvent(ByVal szEvent As String) Handles m_oReader.OnGNetEvent
        RaiseEvent OnGNetEvent(szEvent)
    End Sub

    Private Sub m_oReader_OnGNetPlus(ByVal lEvent As Long) Handles m_oReader.OnGNetPlus
        RaiseEvent OnGNetPlus(lEvent)
    End Sub

    Private Sub m_oReader_OnPort(ByVal iAction As ICommunicationPort.CommPortEventConstants, ByVal CommPort As Short) Handles m_oReader.OnPort
        RaiseEvent OnPort(iAction, CommPort)
    End Sub
#End Region

    ''' <summary>
    ''' Returns the card object this class works on, so callers see the keys and cached data set
    ''' here.
    ''' </summary>
    Public ReadOnly Property CurrentCard() As MifareCard
        Get
            CurrentCard = m_oCard
        End Get
    End Property

    ''' <summary>
    ''' A new card invalidates the directory, and the next property read or madInitial call reads it
    ''' again. Until then, m_szAIDs and the flags keep the old card's values.
    ''' </summary>
    Private Sub m_oCard_OnCardChange() Handles m_oCard.OnCardChange
        m_bIsInitial = False
    End Sub
#End Region

End Class
