' Keeps an in-memory copy of the card directory held in sectors 0 and 16 and uses it to treat
' groups of sectors as applications identified by four-hex-digit AIDs. madInitial reads the
' directory through m_oReader and the cache of m_oCard into m_szAIDs, one entry per sector, and
' decodes flags from sector 0's GPB byte. The properties and every sector search call it again
' while it has not succeeded, and a card-change event clears it. madGetNextSectorNum walks one
' contiguous run of sectors for an AID using a cursor that all callers share, and the size, data,
' ASCII-record and key methods are loops over that walk. madAssignAID, madRemoveAID and madFormat
' clear sectors, set keys and access conditions, update m_szAIDs and then call writeDirectory,
' which writes the table back with a CRC. Reader events are re-raised, and long operations report
' progress through OnMessages.
Option Strict Off
Option Explicit On

'-----------------------------------------------------------------------------
' Module    : MAD
' DateTime  : 2006/11/29 17:46
' Purpose   : MAD Operation Module
'-----------------------------------------------------------------------------

''' <summary>
''' MAD Operation Module
''' </summary>
Public Class MAD

#Region " Constants & Enums "

    '---------------------------------------------------
    ' Constants
    '---------------------------------------------------
    Public Const MAD_1_DIR_SECTOR As Integer = 0
    ''' <summary>
    ''' Sector 16 holds the second directory part on version-2 cards. Its value also sizes the
    ''' version-1 table (16 entries), and table entry 16 is skipped by searches in the same way as
    ''' entry 0.
    ''' </summary>
    Public Const MAD_2_DIR_SECTOR As Integer = 16
    ''' <summary>
    ''' These values are passed as the four condition bytes of mfAccessCondition. The app pair is
    ''' used by the default madAssignAID overload. The admin pair is used for directory sectors and
    ''' for sectors that madFormat or madRemoveAID hand back to the directory.
    ''' </summary>
    Public Const APP_CONDITION_CB012 As Integer = &H6                     ' Access condition for App-sectors of general type
    Public Const APP_CONDITION_CB3 As Integer = &H6
    Public Const MAD_ADMIN_CONDITION_CB012 As Integer = &H1              ' Access condition for the operating system sector
    Public Const MAD_ADMIN_CONDITION_CB3 As Integer = &H6
    Public Const DEFAULT_NEWCARD_CONDITION_CB012 As Integer = &H0
    Public Const DEFAULT_NEWCARD_CONDITION_CB3 As Integer = &H4

#End Region

#Region " Events "

    '---------------------------------------------------
    ' Events
    '---------------------------------------------------
    ''' <summary>
    ''' Notifies mifare device has been selected
    ''' </summary>
    ''' <remarks>A mifare device has been selected</remarks>
    Public Event OnComm()

    ''' <summary>
    ''' Notifies mifare reader events
    ''' </summary>
    ''' <param name="iEvent">mfEVENT_PICC_CARD_REMOVED</param>
    Public Event OnCardEvent(ByVal iEvent As MifareReader.iCARD_EVENTS)
    ''' <summary>
    ''' Notifies gnet events
    ''' </summary>
    ''' <param name="szEvent">token, error-packet</param>
    Public Event OnGNetEvent(ByVal szEvent As String)

    ''' <summary>
    ''' Notifies GNet-plus events
    ''' </summary>
    ''' <param name="lEvent">lEvent: indicates event like this ..
    ''' <para>EVT_CPUCARD_INSERTED [CONTACT INTERFACE]</para>
    ''' </param>
    Public Event OnGNetPlus(ByVal lEvent As Long)

    ''' <summary>
    ''' Notifies GNet-port events
    ''' </summary>
    Public Event OnPort(ByVal iAction As ICommunicationPort.CommPortEventConstants, ByVal CommPort As Short)

    ''' <summary>
    ''' Notifies Transmission Status
    ''' </summary>
    Public Event OnMessages(ByVal iMsgType As MessageType, ByVal szMessage As String, ByVal iMessage As Integer)

#End Region

#Region " Properties & Variables "

    '---------------------------------------------------
    ' Properties (Publics & Protecteds)
    '---------------------------------------------------
    ' Reader object (or masterOnly)
    Protected WithEvents m_oReader As MifareReader
    ''' <summary>
    ''' The card object acts as a cache of keys, blocks and access rights. getBlock and
    ''' getSectorBlock return cached data with a success flag, and reads through m_oReader are used
    ''' only when that flag is False. Its OnCardChange event clears m_bIsInitial.
    ''' </summary>
    Protected WithEvents m_oCard As MifareCard

    '---------------------------------------------------
    ' Values (Privates & Friends)
    '---------------------------------------------------
    '2006/11/29
    Private m_szAIDs() As String
    ''' <summary>
    ''' madInitial decodes these from sector 0's GPB byte: bit &amp;H80 sets m_bIsMAD, bit &amp;H40
    ''' sets m_bIsMultiApp, and bits 0-1 give m_nMADVersion. m_szAIDs above holds one four-hex-digit
    ''' entry per sector.
    ''' </summary>
    Private m_bIsMAD As Boolean
    Private m_bIsMultiApp As Boolean
    Private m_nMADVersion As Integer
    Private m_nPublisherSector As Integer
    ''' <summary>
    ''' True when mfGetWritable on sector 0 block 0 succeeded with szMadAdminKey. It decides whether
    ''' madInitial writes the directory back.
    ''' </summary>
    Private m_bIsMADAdmin As Boolean
    ''' <summary>
    ''' Set once madInitial completes a read. After construction only m_oCard_OnCardChange clears
    ''' it, so the properties and searches read the card once per card.
    ''' </summary>
    Private m_bIsInitial As Boolean

    ''' <summary>
    ''' Inverse of withoutEvnet. The first constructor sets it True and the second leaves it False.
    ''' </summary>
    Private m_bRasieEvent As Boolean

    ''' <summary>
    ''' Progress counter for madRemoveAID. While it is zero no 'Format' event is raised; madFormat
    ''' sets it to 1 after its first removal, and each later removal raises an event and increments
    ''' it.
    ''' </summary>
    Private m_iFormatMad As Integer

    Private Const DEFAULT_NEWCARD_KEY As String = "FFFFFFFFFFFF"
    Private Const MAD_USER_KEY As String = "A0A1A2A3A4A5"
    ''' <summary>
    ''' Starts as DEFAULT_NEWCARD_KEY. madInitial replaces it with the card object's KEY_B of sector
    ''' 0, and madSetAdminKey replaces it with the given key. It is the B key that madFormat and
    ''' madRemoveAID give to every sector they configure.
    ''' </summary>
    Private szMadAdminKey As String

    Private Enum AID_CODE As UInt16
        FREE
        DEFECT
        RESERVED
        ADD_INFO
        HOLDER_INFO
        NOT_APPLICABLE
    End Enum

    ''' <summary>
    ''' OnMessages progress events carry an operation name ('SetData', 'AssignAID' or 'Format') and
    ''' a percentage in iMessage.
    ''' </summary>
    Public Enum MessageType As Integer
        MsgError
        MsgProgress
    End Enum

#End Region

#Region " Methods "
    '---------------------------------------------------
    ' Methods
    '---------------------------------------------------
#End Region

    '-----------------------------------------------------------------------------
    ' Procedure   : MAD
    ' DateTime    : 2006/10/25 14:19
    ' Purpose     : Init
    '-----------------------------------------------------------------------------
    ''' <summary>
    ''' Instantiates MAD Object
    ''' </summary>
    ''' <param name="oReader">Reader Object</param>
    Public Sub New(ByRef oReader As MifareReader, ByRef oCard As MifareCard)
        ' The directory is read immediately with the current admin key, and only then is the event
        ' flag switched on.
        m_oReader = oReader
        m_oCard = oCard
        szMadAdminKey = DEFAULT_NEWCARD_KEY
        m_bIsInitial = False
        m_bIsMADAdmin = False
        '2007/03/12
        madInitial()
        m_bRasieEvent = True
    End Sub

    ''' <summary>
    ''' Instantiates MAD Object
    ''' </summary>
    ''' <param name="oReader">Reader Object</param>
    ''' <param name="szAdminKey">Admin Key of MAD</param>
    Public Sub New(ByRef oReader As MifareReader, ByRef oCard As MifareCard, ByVal szAdminKey As String)
        m_oReader = oReader
        m_oCard = oCard
        szMadAdminKey = DEFAULT_NEWCARD_KEY
        m_bIsInitial = False
        m_bIsMADAdmin = False
        ' The admin key is installed through madSetAdminKey before the read; m_bRasieEvent keeps
        ' its default False.
        madInitial(szAdminKey)
    End Sub

#Region " Methods "

    '-----------------------------------------------------------------------------
    ' Procedure   : madInitial
    ' DateTime    : 2006/10/25 11:11
    '-----------------------------------------------------------------------------
    ''' <summary>
    ''' Initial MAD with the admin key
    ''' </summary>
    ''' <param name="szKey">Admin Key of MAD</param>
    ''' <remarks>Default propeties can not use in Automation of VBA!</remarks>
    Public Function madInitial(ByVal szKey As String) As Boolean
        ' On a first call m_nMADVersion is still 0, so madSetAdminKey assigns the key to sector 0
        ' only. Once the directory is read, madInitial overwrites szMadAdminKey with the card's
        ' sector-0 KEY_B.
        madSetAdminKey(szKey)
        Return madInitial()
    End Function

    '''<summary>
    ''' Initial MAD
    ''' </summary>
    ''' <param name="bRemake">Re-Initial MAD</param>
    ''' <remarks>Default propeties can not use in Automation of VBA!</remarks>
    Public Function madInitial( _
        Optional ByVal bRemake As Boolean = False) As Boolean
        Dim bTmp, bRet As Boolean
        Dim nSectorIdx, nBlockIdx, nIdx, nAIDIdx As Integer
        Dim bytData() As Byte

        ' The read runs in stages, each gated by bRet: gain read access to sector 0's trailer,
        ' decode the GPB, read the directory blocks into m_szAIDs, then test admin rights. When
        ' already initialised and bRemake is False the whole body is skipped and the call returns
        ' False.
        bRet = False
        If bRemake Or Not m_bIsInitial Then
            ' When no card class is known yet, a select is attempted. The class is checked again
            ' afterwards, so a failed select just returns False.
            If m_oCard.CardClass = MifareCard.CardTypeConstants.MIFARE_None Then m_oReader.mfSelectCardEx()

            If Not m_oCard.CardClass = MifareCard.CardTypeConstants.MIFARE_None Then
                ' Access to block 3 of sector 0 is either already recorded on the card object or
                ' gained by authenticating with MAD_USER_KEY. In the second case
                ' mfGetAccessCondition must also succeed before the GPB can be used.
                If m_oCard.hasReadAccess(0, 3) Then
                    bRet = True
                Else
                    If m_oReader.mfGetReadable(0, 3, MAD_USER_KEY) Then
                        If m_oReader.mfGetAccessCondition() Then
                            bRet = True
                        End If
                    End If
                End If

                If bRet Then
                    Dim nTmpGPB As Byte
                    bRet = False
                    nTmpGPB = m_oCard.getGPB(0)
                    ' A zero GPB counts as failure: the flags keep their previous values and no
                    ' directory is read.
                    If Not nTmpGPB = 0 Then
                        m_bIsMAD = ((nTmpGPB And &H80) = &H80)
                        m_bIsMultiApp = ((nTmpGPB And &H40) = &H40)
                        ' Example: GPB &HC1 gives IsMAD True, IsMultiApp True and version 1; &H82
                        ' gives IsMAD True, IsMultiApp False and version 2.
                        m_nMADVersion = nTmpGPB And &H3
                        bRet = True
                    End If
                End If

                If bRet Then
                    ' A card without the &H80 bit ends here with False, so m_bIsInitial stays
                    ' False and each property access tries the read again.
                    If m_bIsMAD Then
                        '2007/03/06
                        m_oCard.setKEY(MAD_USER_KEY, MifareCard.KeyTypeConstants.KEY_A, MAD_1_DIR_SECTOR)

                        ' Version 2 uses a 40-entry table (entries 0-15 from sector 0, entries
                        ' 16-39 from sector 16) and also needs the user key on sector 16. Any
                        ' other version gets 16 entries.
                        If m_nMADVersion = 2 Then
                            ReDim m_szAIDs(39)
                            m_oCard.setKEY(MAD_USER_KEY, MifareCard.KeyTypeConstants.KEY_A, MAD_2_DIR_SECTOR)
                        Else
                            ReDim m_szAIDs(MAD_2_DIR_SECTOR - 1)
                        End If
                        ' AID
                        For nIdx = 1 To m_nMADVersion
                            ' Pass 1 reads blocks 1-2 of sector 0; for version 2, pass 2 reads
                            ' blocks 0-2 of sector 16. Block 0 of sector 0 is skipped.
                            For nBlockIdx = 0 To 2
                                If nIdx = 2 Then
                                    nSectorIdx = MAD_2_DIR_SECTOR
                                Else
                                    nSectorIdx = MAD_1_DIR_SECTOR
                                End If

                                If nIdx = 1 And nBlockIdx = 0 Then

                                Else
                                    ' Cached block data is used first; a block is read through the
                                    ' reader only when the cache has none.
                                    bytData = m_oCard.getBlock(nSectorIdx, nBlockIdx, bTmp)
                                    If Not bTmp Then
                                        bTmp = m_oReader.mfReadEx(CByte(nSectorIdx), CByte(nBlockIdx), bytData, -1, 0)
                                    End If

                                    If bTmp Then
                                        ' Each 16-byte block yields eight 2-byte entries, each
                                        ' stored as four hex digits with the high byte first: the
                                        ' bytes &H34, &H12 become '1234'.
                                        For nAIDIdx = 0 To 15 Step 2
                                            ' Block b of sector 16 fills entries (b+2)*8 to
                                            ' (b+2)*8+7, so block 0 lands at 16-23 and block 2 at
                                            ' 32-39.
                                            If nIdx = 2 Then
                                                '2007/03/15
                                                m_szAIDs((nBlockIdx + 2) * 8 + CInt(nAIDIdx / 2)) = HexStr(bytData(nAIDIdx + 1)) & HexStr(bytData(nAIDIdx))
                                            Else
                                                ' Block b of sector 0 fills entries from (b-1)*8:
                                                ' block 1 gives 0-7 and block 2 gives 8-15. Entry 0
                                                ' therefore holds the first two directory bytes,
                                                ' including the CRC byte that writeDirectory stores,
                                                ' and is never treated as an AID.
                                                m_szAIDs((nBlockIdx - 1) * 8 + CInt(nAIDIdx / 2)) = HexStr(bytData(nAIDIdx + 1)) & HexStr(bytData(nAIDIdx))
                                            End If
                                        Next
                                    Else
                                        ' A failed read ends the table read and skips the admin
                                        ' check; m_szAIDs keeps whatever entries were already
                                        ' filled.
                                        bRet = False
                                        Exit For
                                    End If
                                End If
                            Next
                            If Not bRet Then Exit For
                        Next

                        If bRet Then
                            ' AdminKey
                            szMadAdminKey = m_oCard.getKey(MAD_1_DIR_SECTOR, MifareCard.KeyTypeConstants.KEY_B)
                            ' Admin rights depend on whether sector 0 block 0 is writable with the
                            ' card's B key.
                            If m_oReader.mfGetWritable(MAD_1_DIR_SECTOR, 0, szMadAdminKey) Then
                                m_bIsMADAdmin = True
                            Else
                                m_bIsMADAdmin = False
                            End If
                        End If
                    Else
                        bRet = False
                    End If
                End If
            End If

            ' m_bIsInitial is set even when writeDirectory fails, so later calls don't read the
            ' card again. The return value still carries the write result. With the MAD admin key
            ' each successful read ends by writing the directory back with a fresh CRC; a
            ' read-only card is still initialised from what was read.
            If bRet Then
                If m_bIsMADAdmin Then bRet = writeDirectory()
                m_bIsInitial = True
            End If
        End If

        madInitial = bRet
    End Function

    ''' <summary>
    ''' Each property runs madInitial only while no read has succeeded, then returns the stored
    ''' value, which is the default if that read failed.
    ''' </summary>
    Public ReadOnly Property madIsMAD() As Boolean
        Get
            If Not m_bIsInitial Then madInitial()
            madIsMAD = m_bIsMAD
        End Get
    End Property

    Public ReadOnly Property madIsMultiApp() As Boolean
        Get
            If Not m_bIsInitial Then madInitial()
            madIsMultiApp = m_bIsMultiApp
        End Get
    End Property

    Public ReadOnly Property madVersion() As Integer
        Get
            If Not m_bIsInitial Then madInitial()
            madVersion = m_nMADVersion
        End Get
    End Property

    ''' <summary>
    ''' Lists the distinct AIDs in table order, skipping directory entries 0 and 16 and counting
    ''' '0000' entries as free. Returns Nothing when no table exists, and an empty array when every
    ''' entry is free. iFreeCount is set only when a table exists.
    ''' </summary>
    Public Function madEnumAID(Optional ByRef iFreeCount As Integer = 0) As String()
        '-----------------------------------------------------------------------------
        ' Procedure   : madEnumAID
        ' DateTime    : 2006/10/25 14:41
        '-----------------------------------------------------------------------------
        Dim nIdx As Integer
        Dim szResultString() As String
        Dim szTmpString As String

        szTmpString = ""
        szResultString = Nothing
        If Not m_szAIDs Is Nothing Then
            iFreeCount = 0
            For nIdx = 0 To m_szAIDs.Length - 1
                Select Case nIdx
                    Case MAD_1_DIR_SECTOR
                        '2007/03/12
                        Continue For
                    Case MAD_2_DIR_SECTOR
                        Continue For
                End Select

                Select Case m_szAIDs(nIdx)
                    Case HexStr(0, 4)
                        iFreeCount = iFreeCount + 1
                    Case Else
                        ' Entries are always four hex digits and are joined with commas, so the
                        ' substring test matches whole entries only. This removes duplicates: an
                        ' AID spread over sectors 3 and 4 appears once.
                        If InStr(szTmpString, m_szAIDs(nIdx)) = 0 Then
                            If Not szTmpString = "" Then
                                szTmpString = szTmpString & ","
                            End If
                            szTmpString = szTmpString & m_szAIDs(nIdx)
                        End If
                End Select
            Next
            If Not szTmpString = "" Then
                szResultString = szTmpString.Split(",")
            Else
                ReDim szResultString(-1)
            End If
        End If
        madEnumAID = szResultString
    End Function

    ''' <summary>
    ''' Search cursor shared by every sector loop: the last index returned and the AID it belonged
    ''' to. A loop over one AID must not interleave searches for another AID, because a different
    ''' searchAID restarts the search.
    ''' </summary>
    Dim m_nLastSectorNum As Integer '2006/11/09
    Dim m_szLastFindAID As String '2006/11/09

    ''' <summary>
    ''' Returns the next table index holding searchAID, or -1 at the end, and skips entries 0 and
    ''' 16. isFirst, an AID different from last time, or a previous -1 restarts the search from the
    ''' start, or from the end when isEndToBegin is set. With isContinue, each hit after the first
    ''' must be adjacent to the previous one, so only one contiguous run is walked. For an AID in
    ''' sectors 3, 4 and 7 the calls return 3, 4, then -1, and a run touching 15 and 17 ends at 15.
    ''' </summary>
    Public Function madGetNextSectorNum(ByVal searchAID As String, _
        Optional ByVal isFirst As Boolean = False, _
        Optional ByVal isEndToBegin As Boolean = False, _
        Optional ByVal isContinue As Boolean = True) As Integer
        '2006/10/31
        '回傳為-1時代表已經到位置尾或起始位置
        '2006/11/09
        '新增isContinue來決定取用的sector num是否是要連續的
        Dim sectIdx, lastSectIdx As Integer
        Dim rtnSectIdx As Integer

        rtnSectIdx = -1
        ' Makes sure the table exists; after the first successful read this call does nothing.
        Call madInitial()
        If Not m_szAIDs Is Nothing Then
            If isFirst = True Or m_nLastSectorNum = -1 Then
                m_nLastSectorNum = -1
            ElseIf Not m_szLastFindAID = searchAID Then '2006/11/09
                m_nLastSectorNum = -1
            End If

            lastSectIdx = m_nLastSectorNum

            If isEndToBegin = True Then
                ' A backward search starts from the table length, so the first index checked is
                ' the last entry.
                If m_nLastSectorNum = -1 Then m_nLastSectorNum = m_szAIDs.Length
                For sectIdx = m_nLastSectorNum - 1 To 0 Step -1
                    If Not sectIdx = 0 And Not sectIdx = 16 Then
                        If m_szAIDs(sectIdx) = searchAID Then
                            rtnSectIdx = sectIdx
                            Exit For
                        End If
                    End If
                Next
            Else
                For sectIdx = m_nLastSectorNum + 1 To m_szAIDs.Length - 1
                    If Not sectIdx = 0 And Not sectIdx = 16 Then
                        If m_szAIDs(sectIdx) = searchAID Then
                            '2006/11/09
                            rtnSectIdx = sectIdx
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        ' Math.Abs accepts both directions: going backwards, 20 then 19 differ by 1. A failed
        ' search gives -1, which also ends the run.
        If (isContinue = True) And (Not lastSectIdx = -1) Then '2006/11/09
            If Not Math.Abs(lastSectIdx - rtnSectIdx) = 1 Then
                rtnSectIdx = -1
            End If
        End If

        ' Storing -1 makes the next call start over, which lets each caller's Do Until loop end
        ' cleanly.
        m_nLastSectorNum = rtnSectIdx
        m_szLastFindAID = searchAID
        madGetNextSectorNum = rtnSectIdx
    End Function

    ''' <summary>
    ''' Adds up the value getSectorSize returns for each sector of the AID's first contiguous run;
    ''' returns 0 when the AID owns no sector.
    ''' </summary>
    Public Function madGetAIDSize(ByVal szAID As String) As Long
        '2006/10/31
        Dim nSectorNo As Integer
        Dim lngTolSize As Long

        nSectorNo = Me.madGetNextSectorNum(szAID, True)
        Do Until nSectorNo = -1
            lngTolSize = lngTolSize + Me.m_oCard.getSectorSize(nSectorNo, 0, 0)
            nSectorNo = Me.madGetNextSectorNum(szAID, False)
        Loop

        madGetAIDSize = lngTolSize
    End Function

    ''' <summary>
    ''' Copies the bytes of the AID's contiguous run, starting offset bytes in, into bytData. With
    ''' size 0 all remaining bytes are returned. With size &gt; 0 a buffer of exactly size bytes is
    ''' filled, and its unfilled tail stays zero when the run is shorter. bytData is assigned only
    ''' on True; an unreadable sector, or an offset past the run's end, gives False.
    ''' </summary>
    Public Function madGetDATA(ByVal szAID As String, ByRef bytData() As Byte, _
        Optional ByVal offset As Integer = 0, Optional ByVal size As Integer = 0) As Boolean
        '2006/10/31
        '2006/12/25
        Dim nSectorNum, nSectorSize As Integer
        Dim bRet As Boolean
        Dim i As Integer
        Dim bytTmpData() As Byte
        Dim bytResult() As Byte = Nothing
        Dim nCopied As Integer

        nCopied = 0
        If size > 0 Then ReDim bytResult(size - 1)
        nSectorNum = Me.madGetNextSectorNum(szAID, True)
        Do Until nSectorNum = -1
            ' getSectorBlock gives the sector's data from the card object. When its flag is False,
            ' each block except the last is read through the reader and the card object is asked
            ' again.
            bytTmpData = Me.m_oCard.getSectorBlock(nSectorNum, 0, 0, bRet)
            If Not bRet Then
                Me.m_oCard.getSectorSize(nSectorNum, nSectorSize, 0)
                For i = 0 To nSectorSize - 2
                    Call m_oReader.mfReadEx(CByte(nSectorNum), CByte(i), Nothing, -1, 0)
                Next
                bytTmpData = Me.m_oCard.getSectorBlock(nSectorNum, 0, 0, bRet)
            End If

            If bRet Then
                If offset < bytTmpData.Length Then
                    ' Reached only when size is 0: the first sector that holds data starts the
                    ' result with its bytes from offset onward.
                    If bytResult Is Nothing Then
                        ReDim bytResult(bytTmpData.Length - offset - 1)
                        Array.Copy(bytTmpData, offset, bytResult, 0, bytResult.Length)
                        offset = 0
                    Else
                        If size > 0 Then
                            ' Example with size 20 and 48-byte sectors: the first sector copies 20
                            ' bytes and sets nCopied to 20. For the next sector size - nCopied +
                            ' offset is 0, so nothing more is copied.
                            If bytTmpData.Length + nCopied - offset > size Then
                                If size - nCopied + offset > 0 Then
                                    Array.Copy(bytTmpData, offset, bytResult, nCopied, size - nCopied)
                                    nCopied = size
                                End If
                            Else
                                Array.Copy(bytTmpData, offset, bytResult, nCopied, bytTmpData.Length - offset)
                                nCopied = nCopied + (bytTmpData.Length - offset)
                            End If
                            offset = 0
                        Else
                            ' With size 0 the result grows by the whole sector; offset is already
                            ' 0 after the first copied sector.
                            Dim bybuffer() As Byte = bytResult
                            ReDim bytResult(bybuffer.Length + bytTmpData.Length - 1)
                            Array.Copy(bybuffer, 0, bytResult, 0, bybuffer.Length)
                            Array.Copy(bytTmpData, offset, bytResult, bybuffer.Length, bytTmpData.Length)
                            offset = 0
                        End If
                    End If
                    madGetDATA = True
                Else
                    ' Whole sectors that lie before offset are skipped by reducing offset: offset
                    ' 50 with a 48-byte sector leaves offset 2 for the next sector.
                    offset = offset - bytTmpData.Length
                End If
            Else
                madGetDATA = False
                Exit Do
            End If
            nSectorNum = Me.madGetNextSectorNum(szAID, False)
        Loop

        If madGetDATA Then bytData = bytResult
    End Function

    ''' <summary>
    ''' Writes bytData (its first size bytes, or all of it when size is 0) into the AID's contiguous
    ''' run, starting offset bytes in, block by block over every block except each sector's last.
    ''' Returns False when bytData is Nothing, shorter than size or too big for the run, or when a
    ''' block write fails. Otherwise it returns the result of the last write.
    ''' </summary>
    Public Function madSetData(ByVal szAID As String, ByVal bytData() As Byte, _
        Optional ByVal offset As Integer = 0, Optional ByVal size As Integer = 0, _
        Optional ByVal preserve As Boolean = False) As Boolean
        '2006/10/31
        Dim nSectorNum, nBlockNum As Integer
        Dim bRet As Boolean
        Dim bytTmpData() As Byte
        Dim bytBuffer() As Byte
        Dim nBlockSize, nByteSize As Integer
        Dim nTotalSize, nRead, nRemainSize As Integer

        bRet = False
        bytTmpData = Nothing
        bytBuffer = Nothing

        If Not bytData Is Nothing Then
            If bytData.Length >= size Then
                If size = 0 Then size = bytData.Length
                nTotalSize = 0
                nSectorNum = Me.madGetNextSectorNum(szAID, True)
                Do Until nSectorNum = -1
                    ' This first pass only measures capacity, so nothing is written when size +
                    ' offset exceeds the sum of the sector sizes.
                    nTotalSize = nTotalSize + Me.m_oCard.getSectorSize(nSectorNum, 0, 0)
                    nSectorNum = Me.madGetNextSectorNum(szAID, False)
                Loop

                If nTotalSize < size + offset Then '2006/12/13
                    Exit Function
                End If

                nRead = 0
                nSectorNum = Me.madGetNextSectorNum(szAID, True)
                Do Until nSectorNum = -1
                    ' Here the second out value is the sector's block count and the third is the
                    ' number of bytes per block.
                    Me.m_oCard.getSectorSize(nSectorNum, nBlockSize, nByteSize)
                    For nBlockNum = 0 To nBlockSize - 2
                        If offset < nByteSize Then
                            ' The block is read first so that bytes before offset keep their
                            ' content; if the read fails, the block starts as zeros.
                            If Not m_oReader.mfReadEx(CByte(nSectorNum), CByte(nBlockNum), bytTmpData, -1, 0) Then bytTmpData = New Byte(nByteSize - 1) {}

                            ' When the remaining data reaches past this block, the block is filled
                            ' from offset to its end. Otherwise the tail of the data is placed
                            ' here. Example with 16-byte blocks, size 20 and offset 4: block 0
                            ' takes 12 bytes, and block 1 takes the last 8 and zeroes bytes 8-15
                            ' unless preserve is set.
                            If nByteSize < size - nRead + offset Then
                                Array.Copy(bytData, nRead, bytTmpData, offset, nByteSize - offset)
                                bRet = m_oReader.mfWriteEx(CByte(nSectorNum), CByte(nBlockNum), bytTmpData, -1, 0)
                                If Not bRet Then Exit Function
                                nRead = nRead + (nByteSize - offset)
                                offset = 0
                            Else
                                'smaller block
                                nRemainSize = size - nRead
                                Array.Copy(bytData, nRead, bytTmpData, offset, nRemainSize)
                                ' Once all the data is written, each later block of the run still
                                ' passes through here with nRemainSize 0. Without preserve it is
                                ' written back as all zeros; with preserve it is rewritten
                                ' unchanged.
                                If Not preserve Then
                                    bytBuffer = New Byte(nByteSize - 1) {}
                                    Array.Copy(bytBuffer, 0, bytTmpData, offset + nRemainSize, nByteSize - nRemainSize - offset)
                                End If
                                bRet = m_oReader.mfWriteEx(CByte(nSectorNum), CByte(nBlockNum), bytTmpData, -1, 0)
                                If Not bRet Then Exit Function

                                nRead = nRead + nRemainSize
                                offset = 0
                            End If
                        Else
                            offset = offset - nByteSize
                        End If
                        ' Progress is reported once per block, including blocks skipped because of
                        ' offset.
                        RaiseEvent OnMessages(MAD.MessageType.MsgProgress, "SetData", CInt(((nRead / size * 100))))
                    Next
                    nSectorNum = Me.madGetNextSectorNum(szAID, False)
                Loop
            End If
        End If

        madSetData = bRet
    End Function

    ''' <summary>
    ''' Record type codes stored in the top two bits of a record's header byte. NONE only means 'no
    ''' filter' in madGetACSIIData.
    ''' </summary>
    Public Enum ASCII_DATA_TYPE As Byte
        NONE = &HFF
        SURNAME = 0
        GIVEN_NAME = 1
        SEX = 2
        USER_DATA = 3
    End Enum

    ''' <summary>
    ''' Parses the AID's run as a chain of records: a header byte with the type in bits 6-7 and the
    ''' length in bits 0-5, then the text, then a zero byte. Records may cross block and sector
    ''' boundaries because the parse state lives outside the loops. With dataType NONE every record
    ''' is collected (only the first length records when length &gt; 0); with a type, reading stops
    ''' at the first record of that type. dataName receives the type of every finished record,
    ''' matching or not.
    ''' </summary>
    Public Function madGetACSIIData(ByVal szAID As String, ByRef szData() As String, _
    Optional ByVal dataType As ASCII_DATA_TYPE = ASCII_DATA_TYPE.NONE, Optional ByVal length As Integer = 0, _
    Optional ByRef dataSize As Integer = 0, Optional ByRef dataName() As ASCII_DATA_TYPE = Nothing) As Boolean

        Dim bytBuffer() As Byte
        Dim bTmp As Boolean
        Dim bRet As Boolean
        Dim nSectorNo, nSecSize As Integer
        Dim nSecIdx, nBlockIdx As Integer
        Dim lstData As New Collections.ArrayList
        Dim lstName As New Collections.ArrayList
        Dim nRecordLen, nRecordIdx As Integer
        Dim curType As ASCII_DATA_TYPE
        Dim data() As Byte
        Dim enc As New System.Text.ASCIIEncoding

        bRet = False

        nRecordLen = 0
        nRecordIdx = 0
        data = Nothing
        Dim StartIdx As Integer = 0
        nSectorNo = Me.madGetNextSectorNum(szAID, True)
        Do Until nSectorNo = -1
            Call m_oCard.getSectorSize(nSectorNo, nSecSize, 0)
            For nSecIdx = 0 To nSecSize - 2
                bytBuffer = Me.m_oCard.getBlock(nSectorNo, nSecIdx, bTmp)
                If Not bTmp Then bTmp = m_oReader.mfReadEx(CByte(nSectorNo), CByte(nSecIdx), bytBuffer, -1, 0)
                If bTmp Then
                    For nBlockIdx = 0 To bytBuffer.Length - 1
                        If nRecordLen = 0 Then
                            'first data in block
                            nRecordLen = bytBuffer(nBlockIdx) And &H3F
                            curType = CType((bytBuffer(nBlockIdx) And &HC0) >> 6, ASCII_DATA_TYPE)
                            If nRecordLen > 0 Then
                                nRecordIdx = 0
                                ReDim data(nRecordLen - 2)
                            Else
                                ' A zero header ends parsing; madSetData leaves one after the last
                                ' record. bRet then tells whether any record was collected.
                                GoTo ReadEnd 'no continue to next block
                            End If

                        Else
                            nRecordIdx = nRecordIdx + 1
                            ' For a fixed length, the byte at position nRecordLen must be the
                            ' terminator. A length of &H3F instead means the record runs until the
                            ' first zero byte. Every other byte is stored as text.
                            If nRecordLen <> &H3F AndAlso nRecordIdx = nRecordLen Then
                                'nothing to do
                            ElseIf nRecordLen = &H3F AndAlso bytBuffer(nBlockIdx) = 0 Then
                                'nothing to do, and clear szLeng to next record
                            Else
                                data(nRecordIdx - 1) = bytBuffer(nBlockIdx)
                                Continue For
                            End If

                            ' When the byte in the terminator position is not zero, the whole call
                            ' returns False at once, without filling szData.
                            If bytBuffer(nBlockIdx) = 0 Then
                                'end of one record , raise event
                                lstName.Add(curType)

                                If dataType = ASCII_DATA_TYPE.NONE Then
                                    lstData.Add(enc.GetString(data, 0, data.Length))
                                    nRecordLen = 0

                                    bRet = True

                                    If length > 0 Then
                                        If lstData.Count = length Then GoTo ReadEnd
                                    End If
                                ElseIf curType = dataType Then
                                    lstData.Add(enc.GetString(data, 0, data.Length))

                                    nRecordLen = 0

                                    bRet = True

                                    GoTo ReadEnd
                                End If

                                ' For each record passed over, dataSize grows by the text length
                                ' plus 2 for header and terminator, added to the value the caller
                                ' passed in.
                                dataSize = dataSize + (data.Length + 2)
                                ' A record of another type is passed: the next byte is a header.
                                nRecordLen = 0

                            Else
                                bRet = False
                                Exit Function
                            End If

                        End If

                    Next
                Else
                    bRet = False
                    Exit Function
                End If
            Next
            nSectorNo = Me.madGetNextSectorNum(szAID, False)
        Loop

ReadEnd:
        If bRet Then
            ' The outputs are assigned only on success, so on False the caller's arrays are left
            ' as they were.
            szData = CType(lstData.ToArray(GetType(String)), String())
            dataName = CType(lstName.ToArray(GetType(ASCII_DATA_TYPE)), ASCII_DATA_TYPE())
        End If

        enc = Nothing
        madGetACSIIData = bRet
    End Function

    ''' <summary>
    ''' Writes each non-empty string as one record at increasing offsets in the AID's run, with one
    ''' madSetData call per record. Because those calls zero what follows, a zero header ends the
    ''' run after the last record. szData and dataType must have the same length. Returns False if a
    ''' write fails or no string was written.
    ''' </summary>
    Public Function madSetACSIIData(ByVal szAID As String, ByVal szData() As String, ByVal dataType() As ASCII_DATA_TYPE, _
    Optional ByVal length As Integer = 0) As Boolean

        Dim enc As New System.Text.ASCIIEncoding

        Dim bytText(), data() As Byte
        Dim i, offset As Integer
        Dim bRet As Boolean

        bRet = False
        offset = 0

        If Not szData Is Nothing And Not dataType Is Nothing Then
            If szData.Length = dataType.Length Then

                If length = 0 Then length = szData.Length

                For i = 0 To szData.Length - 1
                    If Not szData(i) = "" Then
                        bytText = enc.GetBytes(szData(i))
                        ' data is the text length + 2 bytes long; its last byte stays 0 as the
                        ' terminator.
                        ReDim data(bytText.Length + 1)
                        ' Type goes in the top two bits, text length plus one (the terminator) in
                        ' the low six, as madGetACSIIData reads it. SEX (2) with 5 bytes of text
                        ' gives &H86.
                        data(0) = ((bytText.Length + 1) And &H3F Or ((dataType(i) << 6) And &HC0))
                        Array.Copy(bytText, 0, data, 1, bytText.Length)

                        'write
                        If madSetData(szAID, data, offset) Then
                            ' The next record starts right after this record's terminator.
                            bRet = True
                            offset = offset + data.Length

                        Else
                            bRet = False
                            Exit For
                        End If
                        ' The limit is compared with the array index, and only after a non-empty
                        ' string has been written: with length 2 the loop stops after writing
                        ' index 1.
                        If length > 0 Then If i = length - 1 Then Exit For
                    End If
                Next
            End If
        End If
        madSetACSIIData = bRet
    End Function

#End Region

#Region " Public Actions "

    ''' <summary>
    ''' Without an AID, the key becomes the directory's B key on the card object (sector 0, plus
    ''' sector 16 for version 2) and is stored in szMadAdminKey; once initialised, admin rights are
    ''' tested again with it. With an AID, the key is set as KEY_B on each sector of that AID's
    ''' contiguous run.
    ''' </summary>
    Public Sub madSetAdminKey(ByVal szKey As String, Optional ByVal szAID As String = "")
        Dim nSectorNo As Integer
        If szAID = "" Then
            m_oCard.setKEY(szKey, MifareCard.KeyTypeConstants.KEY_B, 0)
            If m_nMADVersion = 2 Then m_oCard.setKEY(szKey, MifareCard.KeyTypeConstants.KEY_B, MAD_2_DIR_SECTOR)
            szMadAdminKey = szKey
            If m_bIsInitial Then
                If m_oReader.mfGetWritable(MAD_1_DIR_SECTOR, 0, szMadAdminKey) Then
                    m_bIsMADAdmin = True
                Else
                    m_bIsMADAdmin = False
                End If
            End If
        Else
            nSectorNo = Me.madGetNextSectorNum(szAID, True)
            Do Until nSectorNo = -1
                m_oCard.setKEY(szKey, MifareCard.KeyTypeConstants.KEY_B, nSectorNo)
                nSectorNo = Me.madGetNextSectorNum(szAID, False)
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Sets KEY_A on the card object for every sector of the AID's contiguous run; an empty AID
    ''' does nothing.
    ''' </summary>
    Public Sub madSetAppKey(ByVal szKey As String, Optional ByVal szAID As String = "")
        Dim nSectorNo As Integer
        If szAID = "" Then
            Exit Sub
        Else
            nSectorNo = Me.madGetNextSectorNum(szAID, True)
            Do Until nSectorNo = -1
                m_oCard.setKEY(szKey, MifareCard.KeyTypeConstants.KEY_A, nSectorNo)
                nSectorNo = Me.madGetNextSectorNum(szAID, False)
            Loop
        End If
    End Sub

#End Region

#Region " Private Actions "

    ' Prototype helper
    Private Function HexStr(ByVal byt As Long, _
        Optional ByVal iLen As Integer = 2) As String

        ' Zero-padded hex of byt, keeping the rightmost iLen digits: HexStr(10) is '0A', and
        ' HexStr(0, 4) is '0000', the free-entry marker.
        HexStr = Right(StrDup(iLen, "0") & Hex(byt), iLen)
    End Function

    ''' <summary>
    ''' Bitwise CRC-8 over iLength bytes starting at iStart. The register starts at &amp;HC7; each
    ''' byte is XORed in, followed by eight left shifts that XOR &amp;H1D whenever the top bit was
    ''' set. An iLength of -1, or one larger than what remains, is clamped to the buffer end.
    ''' Returns 0-255.
    ''' </summary>
    Public Shared Function madCRC8(ByRef bBuffer() As Byte, _
        Optional ByVal iLength As Integer = -1, _
        Optional ByVal iStart As Integer = 0) As Integer
        ' ISO16844-3
        Dim bCrc As Byte
        Dim iX As Integer
        Dim lLen As Integer
        Dim j As Integer

        ' Initial LFSR
        bCrc = &HC7

        lLen = bBuffer.Length - iStart
        If iLength = -1 Or iLength > lLen Then iLength = lLen

        For iX = iStart To iStart + iLength - 1
            bCrc = bCrc Xor bBuffer(iX)

            For j = 0 To 7
                If bCrc And &H80 Then ' // this bit is set
                    ' Masking with &HFF before the XOR keeps the shifted value within a byte.
                    bCrc = ((bCrc << 1) And &HFF) Xor &H1D
                Else ' // the bit is not set
                    bCrc = bCrc << 1
                End If
            Next j
        Next iX

        madCRC8 = bCrc
    End Function

    ''' <summary>
    ''' Rebuilds the directory bytes from m_szAIDs, stores the CRC of bytes 1-31 in byte 0 and
    ''' writes blocks 1-2 of sector 0. For version 2 it does the same for sector 16, with a CRC over
    ''' bytes 1-47 and blocks 0-2, but only if the sector-0 part succeeded. A block for which
    ''' mfGetWritable fails is not written. Returns False when m_bIsMAD is False.
    ''' </summary>
    Private Function writeDirectory() As Boolean
        Dim bytBuffer() As Byte
        Dim bRet As Boolean
        Dim nBlock As Integer

        bRet = False

        '2006/12/13
        If m_bIsMAD Then
            bytBuffer = getAIDArray(1)
            ' Byte 0 is entry 0's low byte, so the CRC replaces it and madInitial reads it back
            ' into entry 0.
            bytBuffer(0) = madCRC8(bytBuffer, 31, 1)

            For nBlock = 1 To 2
                '2007/03/07
                If m_oReader.mfGetWritable(MAD_1_DIR_SECTOR, nBlock, szMadAdminKey) Then
                    ' Block n receives the 16-byte slice of the 32-byte buffer starting at (n - 1)
                    ' * 16.
                    bRet = m_oReader.mfWriteEx(CByte(MAD_1_DIR_SECTOR), CByte(nBlock), bytBuffer, 16, (nBlock - 1) * 16)
                    If Not bRet Then Exit For
                End If
            Next

            If bRet = True AndAlso m_nMADVersion = 2 Then
                bytBuffer = getAIDArray(2)
                bytBuffer(0) = madCRC8(bytBuffer, 47, 1)
                For nBlock = 0 To 2
                    '2007/03/07
                    If m_oReader.mfGetWritable(MAD_2_DIR_SECTOR, nBlock, szMadAdminKey) Then
                        bRet = m_oReader.mfWriteEx(CByte(MAD_2_DIR_SECTOR), CByte(nBlock), bytBuffer, 16, nBlock * 16)
                        If Not bRet Then Exit For
                    End If
                Next
            End If
        End If

        writeDirectory = bRet
    End Function

    ''' <summary>
    ''' Turns table entries back into directory bytes, low byte first: '1234' becomes &amp;H34,
    ''' &amp;H12. Version 1 packs entries 0-15 into 32 bytes and version 2 packs entries 16-39 into
    ''' 48 bytes; any other version returns Nothing. Each entry must be four hex digits for CByte to
    ''' convert it.
    ''' </summary>
    Private Function getAIDArray(ByVal nMADVersion As Object) As Byte()
        Dim bytRet() As Byte
        Dim nIdx As Integer

        bytRet = Nothing

        Select Case nMADVersion
            Case 1
                ReDim bytRet(31)
                ' // AIDs are recorded Little Endian way
                For nIdx = 0 To 15
                    bytRet(nIdx * 2) = CByte("&H" & Right(m_szAIDs(nIdx), 2))
                    bytRet(nIdx * 2 + 1) = CByte("&H" & Left(m_szAIDs(nIdx), 2))
                Next
            Case 2
                ReDim bytRet(47)
                For nIdx = 0 To 23
                    ' // AIDs are recorded Little Endian way
                    bytRet(nIdx * 2) = CByte("&H" & Right(m_szAIDs(nIdx + MAD_2_DIR_SECTOR), 2))
                    bytRet(nIdx * 2 + 1) = CByte("&H" & Left(m_szAIDs(nIdx + MAD_2_DIR_SECTOR), 2))
                Next
        End Select
        getAIDArray = bytRet
    End Function

    ' // Default values will be overwrited, So set them to Public
    Public Function madAssignAID(ByVal szAID As String, _
         ByVal nSecNum As Integer, ByVal isExpand As Boolean, _
         ByVal szAdminKey As String, Optional ByVal szUserKey As String = MAD_USER_KEY) As Integer

        ' The overloads only reorder arguments and fill defaults (MAD_USER_KEY as user key, the
        ' app access conditions) before reaching the last madAssignAID.
        Return madAssignAID(szAID, nSecNum, 0, 0, 1, _
            szAdminKey, szUserKey, isExpand)
    End Function
    ''' <summary>
    ''' A sector count of 1 here means a single free sector is claimed.
    ''' </summary>
    Public Function madAssignAID(ByVal szAID As String, _
        ByVal szAdminKey As String, Optional ByVal szUserKey As String = MAD_USER_KEY, _
        Optional ByVal isExpand As Boolean = False) As Integer
        '2006/10/31

        Return madAssignAID(szAID, -1, 0, 0, 1, _
            szAdminKey, szUserKey, isExpand)
    End Function
    Public Function madAssignAID(ByVal szAID As String, ByVal nSecCount As Integer, _
        ByVal szAdminKey As String, Optional ByVal szUserKey As String = MAD_USER_KEY) As Integer
        Return madAssignAID(szAID, -1, 0, 0, nSecCount, _
            szAdminKey, szUserKey)
    End Function


    ''' <summary>
    ''' A sector count of 0 puts the worker into size mode.
    ''' </summary>
    Public Function madAssignAID(ByVal szAID As String, ByVal nMinSize As Integer, ByVal nMaxSize As Integer, _
        ByVal szAdminKey As String, Optional ByVal szUserKey As String = MAD_USER_KEY, _
        Optional ByVal isExpand As Boolean = False) As Integer

        Return madAssignAID(szAID, -1, nMinSize, nMaxSize, 0, _
            szAdminKey, szUserKey, False)
    End Function

    Public Function madAssignAID(ByVal szAID As String, ByVal nSecNum As Integer, _
        ByVal nMinSize As Integer, ByVal nMaxSize As Integer, ByVal nSecCount As Integer, _
        ByVal szAdminKey As String, Optional ByVal szUserKey As String = MAD_USER_KEY, _
        Optional ByVal isExpand As Boolean = False) As Integer
        '2006/10/31
        ' // Fix Set A-B Keys Size Issue 20060727

        Return madAssignAID(szAID, nSecNum, nMinSize, nMaxSize, nSecCount, szAdminKey, APP_CONDITION_CB012, APP_CONDITION_CB012, _
            APP_CONDITION_CB012, APP_CONDITION_CB3, szUserKey, isExpand)

    End Function
    Public Function madAssignAID(ByVal szAID As String, ByVal nSecCount As Integer, _
        ByVal szAdminKey As String, ByVal szUserKey As String, _
        ByVal bCB0 As Byte, ByVal bCB1 As Byte, ByVal bCB2 As Byte, ByVal bCB3 As Byte) As Integer

        Return madAssignAID(szAID, -1, 0, 0, nSecCount, szAdminKey, bCB0, bCB1, bCB2, bCB3, szUserKey, False)

    End Function
    Public Function madAssignAID(ByVal szAID As String, ByVal nMinSize As Integer, ByVal nMaxSize As Integer, _
        ByVal szAdminKey As String, _
        ByVal szUserKey As String, ByVal bCB0 As Byte, ByVal bCB1 As Byte, ByVal bCB2 As Byte, ByVal bCB3 As Byte) As Integer

        Return madAssignAID(szAID, -1, nMinSize, nMaxSize, 0, szAdminKey, bCB0, bCB1, bCB2, bCB3, szUserKey, False)
    End Function

    ''' <summary>
    ''' Claims free ('0000') sectors for szAID. Each sector is cleared, its trailer opened with the
    ''' admin key, and given szUserKey as key A, szAdminKey as key B and the four condition bytes;
    ''' on success the table records szAID. The directory is written once at the end, and if that
    ''' write fails the result is 0. Returns the number of sectors assigned, or 0 if the card could
    ''' not be initialised.
    ''' </summary>
    Public Function madAssignAID(ByVal szAID As String, ByVal nSecNum As Integer, _
        ByVal nMinSize As Integer, ByVal nMaxSize As Integer, ByVal nSecCount As Integer, _
        ByVal szAdminKey As String, ByVal bCB0 As Byte, ByVal bCB1 As Byte, ByVal bCB2 As Byte, ByVal bCB3 As Byte, _
        Optional ByVal szUserKey As String = MAD_USER_KEY, Optional ByVal isExpand As Boolean = False) As Integer

        Dim bTmp, isSizeMode As Boolean
        '2006/10/31
        Dim nAssignCount, nAssignSize, nPercentage As Integer

        bTmp = False
        If Not m_bIsInitial Then madInitial()
        If m_bIsInitial Then
            nAssignCount = 0
            nAssignSize = 0
            ' A size request overrides a sector count: nMinSize 100 with nMaxSize 0 becomes a
            ' 100-byte target with nSecCount 0.
            If nMaxSize < nMinSize Then nMaxSize = nMinSize
            If nMaxSize > 0 Then nSecCount = 0
            ' Size mode searches the free sectors from the top of the table down, count mode from
            ' the bottom up. Both take only one adjacent run, so fewer sectors are claimed when
            ' the free ones are not contiguous.
            isSizeMode = (nSecCount <= 0)
            ' Resetting the cursor makes the first search start over.
            m_nLastSectorNum = -1

            nSecNum = madGetNextSectorNum(HexStr(0, 4), False, isSizeMode)

            Do While Not nSecNum = -1
                bTmp = clearSector(nSecNum)

                If bTmp Then
                    ' // Revised for Set Directory Keys Size Issue 20060810
                    If m_oReader.mfGetWritable(nSecNum, True, szMadAdminKey) Then
                        bTmp = m_oReader.mfAccessCondition(szUserKey, szAdminKey, bCB0, bCB1, bCB2, bCB3)
                    Else
                        bTmp = False
                    End If
                    ' // Revised END
                    If bTmp Then
                        ' The entry is no longer free, but the cursor already points at it, so the
                        ' next search continues from its neighbour.
                        m_szAIDs(nSecNum) = szAID
                        nAssignCount = nAssignCount + 1
                        nAssignSize = nAssignSize + Me.m_oCard.getSectorSize(nSecNum, 0, 0)
                    End If
                End If

                If isSizeMode Then
                    ' Example: a 100-byte target with free sectors reporting 48 each gives
                    ' progress 48 and 96, then 144 clamped to 100 after the third sector, where
                    ' the loop exits.
                    nPercentage = CInt((nAssignSize / nMaxSize) * 100)
                    If nPercentage > 100 Then nPercentage = 100

                    RaiseEvent OnMessages(MAD.MessageType.MsgProgress, "AssignAID", nPercentage)
                    If nAssignSize >= nMaxSize Then Exit Do

                Else
                    RaiseEvent OnMessages(MAD.MessageType.MsgProgress, "AssignAID", CInt((nAssignCount / nSecCount) * 100))
                    ' In count mode with nSecCount 2, progress goes to 50, then to 100, and the
                    ' loop exits.
                    If nAssignCount >= nSecCount Then Exit Do
                End If
                nSecNum = madGetNextSectorNum(HexStr(0, 4), False, isSizeMode)
            Loop
            If nAssignCount > 0 Then
                If Not writeDirectory() Then nAssignCount = 0
            End If
        End If

        madAssignAID = nAssignCount
    End Function

    ''' <summary>
    ''' Returns each sector of the AID's contiguous run to the directory. Each sector is cleared,
    ''' given MAD_USER_KEY as key A and szMadAdminKey as key B with the admin conditions, and marked
    ''' '0000'. A failed access-condition change stops the loop, while a failed clear skips that
    ''' sector. The directory is written only if the last step succeeded, and its result is
    ''' returned.
    ''' </summary>
    Public Function madRemoveAID(ByVal szAID As String, ByVal szAdminKey As String) As Boolean
        Dim nSecNum As Integer
        Dim bTmp As Boolean

        nSecNum = madGetNextSectorNum(szAID, True)
        Do Until nSecNum = -1
            bTmp = clearSector(nSecNum)
            If bTmp Then
                bTmp = m_oReader.mfAccessCondition(MAD_USER_KEY, szMadAdminKey, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB3)
                If bTmp Then
                    m_szAIDs(nSecNum) = HexStr(0, 4)
                Else
                    Exit Do
                End If
            End If
            nSecNum = madGetNextSectorNum(szAID, False)
        Loop
        ' During madFormat this raises a 'Format' progress event based on the number of removals
        ' so far.
        If m_iFormatMad > 0 Then
            RaiseEvent OnMessages(MAD.MessageType.MsgProgress, "Format", CInt(((m_iFormatMad / m_szAIDs.Length) * 100)))
            m_iFormatMad = m_iFormatMad + 1
        End If
        If bTmp Then bTmp = writeDirectory()

        madRemoveAID = bTmp
    End Function

    ''' <summary>
    ''' Runs madFormat only when mfRequestEx(0) returns non-zero, after making sure the directory
    ''' has been read; otherwise returns False.
    ''' </summary>
    Public Overridable Function madFormatEx(Optional ByVal bForce As Boolean = True, _
        Optional ByVal reserveSecNum As Integer = -1, Optional ByVal reserveAID As String = "0001") As Boolean
        Dim rtnValue As Boolean

        rtnValue = False
        With m_oReader
            If Not .mfRequestEx(0) = 0 Then
                Call madInitial()
                rtnValue = madFormat(0, bForce, reserveSecNum, reserveAID)
            End If

        End With
        Return rtnValue
    End Function

    ''' <summary>
    ''' On a card that already has a directory, every AID except reserveAID is removed with
    ''' madRemoveAID. On other cards a new directory is built: each sector is cleared and given the
    ''' directory keys, the GPB is set on sectors 0 and 16, and the table is written. Success ends
    ''' with a forced madInitial(True) re-read, and failure clears m_bIsMAD. With bForce False the
    ''' first failed sector or AID stops the work. A final 100% progress event is always raised.
    ''' </summary>
    Public Overridable Function madFormat(Optional ByRef iState As Integer = 0, _
        Optional ByVal bForce As Boolean = True, Optional ByVal reserveSecNum As Integer = -1, _
        Optional ByVal reserveAID As String = "0001") As Boolean

        Dim bRet, bBlock0, bBlock1 As Boolean

        bRet = False
        Dim nSector As Integer = 0
        Dim nSecSize As Integer
        Dim asAID() As String
        Dim szKey As String
        Dim i As Integer
        ' Zero keeps madRemoveAID silent until the first removal sets it to 1.
        m_iFormatMad = 0
        If Not m_oCard.CardClass = MifareCard.CardTypeConstants.MIFARE_None Then
            If m_oCard.bIsSelected Then
                If Not m_bIsInitial Then madInitial()

                If m_bIsMAD Then
                    asAID = madEnumAID(0)
                    If asAID.Length > 0 Then
                        For i = 0 To asAID.Length - 1
                            If asAID(i) = reserveAID Then
                                bRet = True
                            Else
                                nSector = madGetNextSectorNum(asAID(i), True)
                                ' Key B of the AID's first sector is read from the card object and
                                ' passed to madRemoveAID.
                                szKey = m_oCard.getKey(nSector, MifareCard.KeyTypeConstants.KEY_B)
                                bRet = madRemoveAID(asAID(i), szKey)
                                '2006/12/12
                                m_iFormatMad = 1
                                If Not bForce And bRet = False Then Exit For
                            End If
                        Next
                    Else
                        ' Having no AIDs to remove counts as success.
                        bRet = True
                    End If
                Else
                    bRet = True
                    ' The card class sets the table size and version: MIFARE_1K gets 16 entries
                    ' and version 1, MIFARE_4K gets 40 entries and version 2, and any other class
                    ' fails.
                    Select Case m_oCard.CardClass
                        Case MifareCard.CardTypeConstants.MIFARE_1K
                            ReDim m_szAIDs(MAD_2_DIR_SECTOR - 1)
                            m_nMADVersion = 1
                        Case MifareCard.CardTypeConstants.MIFARE_4K
                            ReDim m_szAIDs(39)
                            m_nMADVersion = 2
                        Case Else
                            bRet = False
                    End Select

                    If bRet Then
                        bBlock0 = False
                        bBlock1 = False

                        For nSector = 0 To m_szAIDs.Length - 1
                            ' The reserved sector is neither cleared nor reconfigured; setting
                            ' bRet to False sends it to the reserve branch below.
                            If nSector = reserveSecNum Then   '2006/11/22
                                bRet = False
                            Else
                                bRet = clearSector(nSector)
                            End If

                            ' The trailer is the block at index block count - 1, and writability
                            ' is requested with an empty key string.
                            i = nSector
                            '2007/03/16
                            Call Me.m_oCard.getSectorSize(i, nSecSize, 0)

                            '先鎖定最後一個 block (block-2)
                            If bRet Then
                                '2006/12/12
                                bRet = m_oReader.mfGetWritable(i, nSecSize - 1, "")
                                '2007/01/06
                                If bRet = True Then
                                    ' Directory sectors are only flagged here, and their access
                                    ' conditions are written after the loop together with the GPB.
                                    ' Other sectors get the admin conditions now.
                                    Select Case nSector
                                        Case MAD_1_DIR_SECTOR
                                            bBlock0 = True
                                        Case MAD_2_DIR_SECTOR
                                            bBlock1 = True
                                        Case Else
                                            '2006/12/12
                                            '2007/03/15
                                            bRet = m_oReader.mfAccessCondition(MAD_USER_KEY, szMadAdminKey, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB3)
                                    End Select
                                End If
                            End If

                            If bRet Then
                                '2006/12/12
                                m_szAIDs(nSector) = HexStr(0, 4)

                                '2007/01/12
                                'Remap default_key to MAD_key
                                m_oCard.setKEY(MAD_USER_KEY, MifareCard.KeyTypeConstants.KEY_A, nSector)
                                ' The card object's keys follow what was written, so later
                                ' operations on the sector authenticate with the directory keys.
                                m_oCard.setKEY(szMadAdminKey, MifareCard.KeyTypeConstants.KEY_B, nSector)
                            Else
                                '2006/11/22
                                If nSector = reserveSecNum Then
                                    ' The reserved sector keeps reserveAID, left-padded to four
                                    ' digits: '1' becomes '0001'.
                                    m_szAIDs(nSector) = Right("0000" & reserveAID, 4)
                                Else
                                    If Not bForce And bRet = False Then Exit For
                                    ' With bForce a failed sector is marked '0001' and the loop
                                    ' goes on; without bForce the loop stops here.
                                    m_szAIDs(nSector) = HexStr(1, 4)
                                End If
                            End If
                            ' Progress per sector: sector 8 of 16 reports 50.
                            RaiseEvent OnMessages(MAD.MessageType.MsgProgress, "Format", CInt(((nSector / m_szAIDs.Length) * 100)))
                        Next

                        ' bRet here is the outcome of the last sector only.
                        If bRet Then
                            'new format will clean the mad (AdminKey) then lock sector 0/16
                            Dim nGPB As Byte
                            ' The GPB holds the &H80 and &H40 flags plus the version in bits 0-1,
                            ' giving &HC1 for version 1 and &HC2 for version 2; madInitial decodes
                            ' the same bits.
                            nGPB = 0
                            nGPB = nGPB Or &H80
                            nGPB = nGPB Or &H40
                            nGPB = nGPB Or m_nMADVersion

                            If bBlock0 Then
                                Call m_oCard.getSectorSize(MAD_1_DIR_SECTOR, nSecSize, 0)
                                bRet = m_oReader.mfGetWritable(MAD_1_DIR_SECTOR, nSecSize - 1, "")
                                '2007/03/15
                                bRet = m_oReader.mfAccessCondition(MAD_USER_KEY, szMadAdminKey, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB3, nGPB)
                            End If
                            If bBlock1 Then
                                Call m_oCard.getSectorSize(MAD_2_DIR_SECTOR, nSecSize, 0)
                                bRet = m_oReader.mfGetWritable(MAD_2_DIR_SECTOR, nSecSize - 1, "")
                                '2007/03/15
                                bRet = m_oReader.mfAccessCondition(MAD_USER_KEY, szMadAdminKey, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB012, MAD_ADMIN_CONDITION_CB3, nGPB)
                            End If

                            ' writeDirectory does nothing unless m_bIsMAD is True, so it is set
                            ' first.
                            m_bIsMAD = True
                            bRet = writeDirectory()
                        End If
                    End If
                End If

            End If
        End If

        If bRet Then
            ' The forced re-read replaces the table built here with what is on the card and tests
            ' admin rights again.
            bRet = madInitial(True)
        Else
            m_bIsMAD = False
        End If

        RaiseEvent OnMessages(MAD.MessageType.MsgProgress, "Format", 100)
        madFormat = bRet
    End Function

    ''' <summary>
    ''' Writes zero-filled blocks to every block of the sector except the last, never touching block
    ''' 0 of sector 0. It stops at the first failed write and returns the result of the last write.
    ''' </summary>
    Private Function clearSector(ByVal nSecNum As Integer) As Boolean
        Dim bRet As Boolean
        Dim bytData() As Byte
        Dim nBlock, nSectorSize, nBlockSize As Integer

        bRet = False
        ' The second out value is the block count and the third is the number of bytes per block.
        Call m_oCard.getSectorSize(nSecNum, nSectorSize, nBlockSize)
        For nBlock = 0 To nSectorSize - 2
            If Not (nSecNum = 0 And nBlock = 0) Then
                ReDim bytData(nBlockSize - 1)
                bRet = m_oReader.mfWriteEx(CByte(nSecNum), CByte(nBlock), bytData, -1, 0)
                If Not bRet Then Exit For
            End If
        Next

        clearSector = bRet
    End Function

#End Region

#Region " Readonly / WriteOnly Properties "

    Public ReadOnly Property CurrentCard() As MifareCard
        Get
            Return m_oCard
        End Get
    End Property

#End Region

#Region " Private Event Handlers "

    ''' <summary>
    ''' Inverted view of m_bRasieEvent.
    ''' </summary>
    Public Property withoutEvnet() As Boolean
        Get
            withoutEvnet = Not (m_bRasieEvent)
        End Get

        Set(ByVal value As Boolean)
            m_bRasieEvent = Not (value)
        End Set
    End Property

    ''' <summary>
    ''' Reader events are passed on unchanged to this class's listeners.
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

    ''' <summary>
    ''' A card change invalidates the directory already read, so the next property access or search
    ''' reads it again.
    ''' </summary>
    Private Sub m_oCard_OnCardChange() Handles m_oCard.OnCardChange
        '2007/02/16
        m_bIsInitial = False
    End Sub

#End Region

End Class
