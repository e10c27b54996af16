' Drives a fingerprint reader over a serial link through the inherited GNetPlus query-and-reply
' layer. AutoScan tries candidate COM ports at two baud rates, checkPort identifies the model from
' its version text, and m_bGetSF500Info then loads the timeout and template limits that later
' calls depend on. Template operations switch the reader out of auto mode first, raise GNetTimeout
' to the biometric timeout around slow commands, and move template bytes through registers 0x800
' and 0x804. m_bNewStoreFinger, set during detection, chooses between the SF500_USERDATA record
' layout and the 32-byte SF600_NET_USERDATA layout and changes several commands. m_iBusy counts
' operations in progress for IsBusy, and m_bCancel, set by SF500Cancel, cuts retry loops short.
Imports CYTEREN.IO

Public Class SFReader
    Inherits CYTEREN.NCF.GNetPlus
    ''' <summary>
    ''' Finger number and user data of the last successful older-layout FindFID, kept so FindNextFID
    ''' can continue the same search without the caller passing them again.
    ''' </summary>
    Private bLastFNO As Integer
    Private bLastUserData() As Byte
    ''' <summary>
    ''' Set when checkPort starts a password login on a model that reports it needs one, and cleared
    ''' again if the user gives up at the prompt.
    ''' </summary>
    Private m_bLogin As Boolean
    ''' <summary>
    ''' OnMessage carries the reader's guidance codes translated to text by SFReader_OnEvent;
    ''' OnResult is raised by AutoScan with the outcome of a scan.
    ''' </summary>
    Public Event OnMessage(ByVal dwMessage As Long, ByVal szMessage As String)
    Public Event OnResult(ByVal szSource As String, ByVal iResult As Integer, ByVal szResult As String)
    ''' <summary>
    ''' Nesting counter rather than a flag: each operation adds one on entry and subtracts one on
    ''' exit, so nested calls such as AppendFinger into StoreFinger raise it above one. IsBusy
    ''' reports busy while it is not zero.
    ''' </summary>
    Private m_iBusy As Integer
    ''' <summary>
    ''' Set only by SF500Cancel. Most operations clear it on entry, and AutoMode clears it on every
    ''' call, so a cancel only takes effect if it arrives while a query or retry loop is already
    ''' running.
    ''' </summary>
    Private m_bCancel As Boolean
    ''' <summary>
    ''' Baud rate text that succeeded in the last AutoScan, taken from the same list that is written
    ''' to Settings.
    ''' </summary>
    Private m_szBaudrate As String


    'Reader Modal type;
    Public Enum ReaderModal As Integer
        ''' <summary>
        ''' Product family; Any acts as a wildcard when checkPort and AutoScan filter detected
        ''' devices.
        ''' </summary>
        Any = -1
        SF500 = 0
        SF600 = 1
    End Enum

    'Detail Modal type;
    Public Enum ModalNo As Integer
        ''' <summary>
        ''' Exact model chosen by checkPort from the version text; MachineModalStr turns it into a
        ''' display name.
        ''' </summary>
        None = -1
        SF500 = 0
        SF500P = 1
        SF600 = 2
        SF600P = 3
        SF510 = 4
        SF510P = 5
        SF610 = 6
        SF610P = 7
        SF601 = 8
        SF601P = 9
        SF600_SW = 10
        SF610_8K = 11
        SF650 = 12

    End Enum

    ''' <summary>
    ''' Any is a wildcard filter; checkPort maps version strings ending in P to Programer and the
    ''' others to Reader.
    ''' </summary>
    Public Enum MachineTypeConstants As Integer
        Any = -1
        Reader = 0
        Programer = 1
    End Enum

    Private m_iMachineModal As ReaderModal
    Private m_iMachineType As MachineTypeConstants
    Private m_iModalNo As ModalNo

    ''' <summary>
    ''' m_bAutoMode caches the last mode the reader accepted, so AutoMode skips the query when
    ''' nothing would change. m_bAlwaysAutoMode forces one send regardless of the cache; AutoScan
    ''' sets it, and AutoMode clears it after one attempt.
    ''' </summary>
    Private m_bAutoMode, m_bAlwaysAutoMode As Boolean
    ''' <summary>
    ''' Ports where a programmer or a reader was last found. AutoScan puts the one matching the
    ''' requested type near the front of its scan order.
    ''' </summary>
    Private m_szLastCommPort, m_szLastPCommPort As String
    ''' <summary>
    ''' Hyphenated hex text of the user data last stored successfully on newer models. AppendFinger
    ''' compares against it so consecutive fingers of the same user send the user record only once.
    ''' </summary>
    Private m_szLastStoreUserData As String

    ''' <summary>
    ''' True only for the model detected as PGM-T1133. It selects the newer record layout and
    ''' changes how the LED, relay, user-data and find commands behave.
    ''' </summary>
    Private m_bNewStoreFinger As Boolean


    ''' <summary>
    ''' Milliseconds used as GNetTimeout during biometric commands; m_bGetSF500Info sets it to the
    ''' reader's reported value plus 1000.
    ''' </summary>
    Private m_lBIOTimeout As Long
    ''' <summary>
    ''' Largest template body in bytes. Buffers passed around by this class hold four more bytes,
    ''' the length prefix.
    ''' </summary>
    Private m_lMax_Template_Size As Long

    ''' <summary>
    ''' Template limits for card and reader storage as reported by the reader; they are only stored
    ''' and exposed here.
    ''' </summary>
    Private m_lMax_Template_Card As Long
    Private m_lMax_Template_Reader As Long

    ''' <summary>
    ''' Defaults that hold until m_bGetSF500Info reads the reader's own values.
    ''' </summary>
    Public Sub New()
        ' Timeout for ordinary queries. Biometric commands swap in m_lBIOTimeout and put this
        ' value back afterwards.
        GNetTimeout = 5000
        m_lBIOTimeout = DEFAULT_MAX_ENROLL_TIMEOUT
        m_lMax_Template_Size = DEFAULT_MAX_FINGERPRINT_SIZE
        m_lMax_Template_Card = 2
        m_lMax_Template_Reader = 10
        ' Routes the base OnPort event to SFReader_OnPort, passing the base port object as
        ' ISerialPort and the port number as text.
        AddHandler Me.OnPort, Sub(iAction, iCommPort) SFReader_OnPort(CType(m_oCommPort, CYTEREN.IO.ISerialPort), iAction, CStr(iCommPort))
    End Sub


    ''' <summary>
    ''' The stored Long is narrowed to Integer on return.
    ''' </summary>
    Public ReadOnly Property BIOTimeout() As Integer
        Get
            Return m_lBIOTimeout
        End Get
    End Property

    Public ReadOnly Property MaxTemplateSize() As Integer
        Get
            Return m_lMax_Template_Size
        End Get
    End Property

    Public ReadOnly Property MaxTemplateOnCard() As Integer
        Get
            Return m_lMax_Template_Card
        End Get
    End Property

    Public ReadOnly Property MaxTemplateOnReader() As Integer
        Get
            Return m_lMax_Template_Reader
        End Get
    End Property

    Public ReadOnly Property MachineModal() As Integer
        Get
            Return m_iMachineModal
        End Get
    End Property

    ''' <summary>
    ''' The default of -2 stands for the currently detected model, so MachineModalStr() names
    ''' m_iModalNo while MachineModalStr(12) names SF650. A value outside the cases below returns
    ''' "Unknow", and -1 returns "None".
    ''' </summary>
    Public ReadOnly Property MachineModalStr(Optional ByVal iModalNo As Integer = -2) As String
        Get
            Dim szName As String = "Unknow"
            If iModalNo = -2 Then
                iModalNo = m_iModalNo
            End If
            Select Case iModalNo
                Case ModalNo.None
                    szName = "None"
                Case ModalNo.SF500
                    szName = "SF500"
                Case ModalNo.SF500P
                    szName = "SF500P"
                Case ModalNo.SF510
                    szName = "SF510"
                Case ModalNo.SF510P
                    szName = "SF510P"
                Case ModalNo.SF600
                    szName = "SF600"
                Case ModalNo.SF600_SW
                    szName = "SF600_SW"
                Case ModalNo.SF600P
                    szName = "SF600P"
                Case ModalNo.SF601
                    szName = "SF601"
                Case ModalNo.SF601P
                    szName = "SF601P"
                Case ModalNo.SF610
                    szName = "SF610"
                Case ModalNo.SF610_8K
                    szName = "SF610_8K"
                Case ModalNo.SF610P
                    szName = "SF610P"

                Case ModalNo.SF650
                    szName = "SF650"


            End Select
            Return szName
        End Get
    End Property

    Public ReadOnly Property MachineType() As Integer
        Get
            Return m_iMachineType
        End Get
    End Property

    ''' <summary>
    ''' New store finger flage;
    ''' </summary>
    Public ReadOnly Property NewStoreFingerFunc() As Boolean
        Get
            Return m_bNewStoreFinger
        End Get
    End Property


    ''' <summary>
    ''' Always returns a PollingReply. When the poll fails, the reply keeps its constructor state
    ''' byte 0xFF, which is POLLING_NG, so callers can test ReaderState instead of a Boolean.
    ''' </summary>
    Public Function PollingEx(Optional ByVal iAddr As Integer = 0) As PollingReply
        Dim oPR As New PollingReply
        Polling(oPR, iAddr)
        PollingEx = oPR
    End Function

    ''' <summary>
    ''' Copies in the reply bytes only when the poll succeeds. The ReplyData setter accepts only
    ''' exactly three bytes, so a reply of any other length leaves oPollingReply unchanged while
    ''' this still returns True.
    ''' </summary>
    Public Overloads Function Polling(ByRef oPollingReply As PollingReply, Optional ByVal iAddr As Integer = 0) As Boolean
        Dim btmp() As Byte = Nothing
        Dim bRet As Boolean = Polling(btmp, iAddr)
        If bRet Then
            oPollingReply.ReplyData = btmp
        End If
        Polling = bRet
    End Function

    ''' <summary>
    ''' Splits the first three reply bytes into state, protocol size and buffer count. A successful
    ''' poll whose reply is shorter than three bytes still returns False and leaves the ByRef values
    ''' untouched.
    ''' </summary>
    Public Overloads Function Polling(ByRef bState As Byte, ByRef bProtocolSize As Byte, ByRef bBufferCount As Byte, Optional ByVal iAddr As Integer = 0) As Boolean
        Dim bReplyData() As Byte = Nothing
        Dim bRet As Boolean = Polling(bReplyData, iAddr)
        If bRet Then
            bRet = False
            If Not (bReplyData Is Nothing) Then
                If bReplyData.Length >= 3 Then
                    bState = bReplyData(0)
                    bProtocolSize = bReplyData(1)
                    bBufferCount = bReplyData(2)
                    bRet = True
                End If
            End If

        End If
        Polling = bRet
    End Function

    ''' <summary>
    ''' Sends command 0x18 with count, duration in tenths of a second and the frequency as two
    ''' bytes, high byte first. For dwFreq 2000 (0x07D0), Int(2000/256) is 7, giving bytes 0x07 and
    ''' 0xD0; only the low 16 bits of dwFreq reach the reader.
    ''' </summary>
    Public Function Buzzer(ByVal bCount As Byte, ByVal bTime100MS As Byte, ByVal dwFreq As Long) As Boolean
        Dim btmp(3) As Byte
        btmp(0) = bCount
        btmp(1) = bTime100MS
        btmp(2) = Int(dwFreq / &H100) And &HFF
        btmp(3) = dwFreq And &HFF
        Buzzer = Query(&H18, btmp)
    End Function

    ''' <summary>
    ''' Does nothing on newer models. Otherwise it writes a raw four-byte frame straight to Output:
    ''' STX, 'J', the code and a carriage return. No reply is awaited, so there is no success
    ''' result.
    ''' </summary>
    Public Sub setLEDBuzzer(ByVal bLedCode As SFLEDBuzzer)
        If m_bNewStoreFinger Then

        Else
            Dim b(3) As Byte
            b(0) = 2
            b(1) = &H4A
            b(2) = bLedCode
            b(3) = 13
            Output = b
        End If
    End Sub

    ''' <summary>
    ''' Each code is an ASCII character, '0' to '9' then 'A' and 'B', and is sent as the third byte
    ''' of the raw frame.
    ''' </summary>
    Public Enum SFLEDBuzzer As Byte
        SF_LEDBUZZER_LED_ALL_OFF = &H30
        SF_LEDBUZZER_LED_GREEN_ON = &H31
        SF_LEDBUZZER_LED_GREEN_OFF = &H32
        SF_LEDBUZZER_LED_RED_ON = &H33
        SF_LEDBUZZER_LED_RED_OFF = &H34
        SF_LEDBUZZER_BUZZER_BEEP_1 = &H35
        SF_LEDBUZZER_BUZZER_BEEP_3 = &H36
        SF_LEDBUZZER_LED_GREEN_BEEP_1 = &H37
        SF_LEDBUZZER_LED_RED_BEEP_3 = &H38
        SF_LEDBUZZER_LED_ALL_ON = &H39
        SF_LEDBUZZER_LED_BLUE_ON = &H41
        SF_LEDBUZZER_LED_BLUE_OFF = &H42
    End Enum

    ''' <summary>
    ''' Each step above 0x30 adds five seconds; setRelay on newer models turns the code back into
    ''' seconds.
    ''' </summary>
    Public Enum SFRelayTime As Byte
        SF_RELAY_OFF = &H30
        SF_RELAY_ON_05_SEC = &H31
        SF_RELAY_ON_10_SEC = &H32
        SF_RELAY_ON_15_SEC = &H33
        SF_RELAY_ON_20_SEC = &H34
        SF_RELAY_ON_25_SEC = &H35
        SF_RELAY_ON_30_SEC = &H36
        SF_RELAY_ON_35_SEC = &H37
        SF_RELAY_ON_40_SEC = &H38
        SF_RELAY_ON_45_SEC = &H39
        SF_RELAY_ON_50_SEC = &H3A
        SF_RELAY_ON_55_SEC = &H3B
        SF_RELAY_ON_60_SEC = &H3C
        SF_RELAY_ON_65_SEC = &H3D
        SF_RELAY_ON_70_SEC = &H3E
        SF_RELAY_ON_75_SEC = &H3F
    End Enum

    ''' <summary>
    ''' On newer models this queries 0x11 with a zero byte and the open time in seconds:
    ''' SF_RELAY_ON_15_SEC is 0x33, and (0x33 - 0x30) * 5 gives 15. Older models get a raw frame of
    ''' STX, 'R', the code and a carriage return, and the call returns True without any
    ''' confirmation.
    ''' </summary>
    Public Function setRelay(ByVal bOpenTime As SFRelayTime) As Boolean
        If m_bNewStoreFinger Then
            Dim b(1) As Byte
            b(0) = 0
            b(1) = (bOpenTime - &H30) * 5
            Return Query(&H11, b)
        Else
            Dim b(3) As Byte
            b(0) = 2
            b(1) = &H52
            b(2) = bOpenTime
            b(3) = 13
            Output = b
            Return True
        End If
    End Function

    ''' <summary>
    ''' Command bytes passed as the first argument to Query; the D0 to D8 group is used with the
    ''' newer record layout and by some older-layout calls.
    ''' </summary>
    Public Enum SmaFingerQuery As Byte
        SF_COMMAND_STORE_FINGERPRINT = &HA3
        SF_COMMAND_GET_FP_TEMPLETE = &HA4 'Read in buffer data in SF500 register;
        'SF600 command;

        SF_COMMAND_GET_SET_USER = &HD0
        SF_COMMAND_DELETE_USER_FP = &HD1
        SF_COMMAND_FIND_FID = &HD2
        SF_COMMAND_GET_FP_COUNT = &HD3
        SF_COMMAND_GET_USER_COUNT = &HD4
        SF_COMMAND_GET_NEXT_USER = &HD5
        SF_COMMAND_GET_SET_USER_BY_INDEX = &HD6
        SF_COMMAND_GET_USER_INDEX = &HD7
        SF_COMMAND_DELETE_FID_BY_FNO = &HD8

    End Enum

    ''' <summary>
    ''' Milliseconds. It is used until m_bGetSF500Info runs, and again when a reader reports less
    ''' than 3000.
    ''' </summary>
    Const DEFAULT_MAX_ENROLL_TIMEOUT As Long = 50000

    Const DEFAULT_MAX_FINGERPRINT_SIZE As Long = 512
    ''' <summary>
    ''' Register 0x800 holds the template length and 0x804 the template body, so a whole
    ''' length-prefixed buffer can be written starting at 0x800 in one call.
    ''' </summary>
    Const FP_START_REGISTER_ADDRESS = &H800
    Const FP_BUFFER_REGISTER_ADDRESS = &H804


    ''' <summary>
    ''' With bStoreTemp the reader stores the new template itself (argument 0) and iFID receives the
    ''' reply value. Otherwise (argument 1) the template is read back: its length comes from 0x800
    ''' and must be 21 up to m_lMax_Template_Size, then the buffer is built as a four-byte
    ''' little-endian length plus the body read from 0x804. For a 400-byte template the buffer is
    ''' 404 bytes, starting 0x90 0x01 0x00 0x00. In that path iFID is set to -1.
    ''' </summary>
    Public Function EnrollFinger(ByRef iFID As Integer, ByRef bFingerBuffer As Byte(), Optional ByVal bStoreTemp As Boolean = False) As Boolean
        Dim iTmp As Integer
        m_iBusy += 1
        m_bCancel = False
        Dim bRet As Boolean
        bRet = AutoMode(False)

        If bRet Then
            Dim iTimeout As Long
            ' The long biometric timeout applies only to the 0xA0 query. The register reads that
            ' follow run under the normal timeout again.
            iTimeout = GNetTimeout
            GNetTimeout = m_lBIOTimeout

            bRet = Query(&HA0, CByte(IIf(bStoreTemp, 0, 1)))
            GNetTimeout = iTimeout
        End If
        If bRet Then
            If bStoreTemp Then
                GetReplyValue(iFID)
            Else
                bRet = GetRegister(FP_START_REGISTER_ADDRESS, iTmp)
                If bRet Then
                    If iTmp > 20 And iTmp <= m_lMax_Template_Size Then
                        ReDim bFingerBuffer(iTmp - 1 + 4)
                        Array.Copy(BitConverter.GetBytes(iTmp), bFingerBuffer, 4)
                        bRet = GetRegister(FP_BUFFER_REGISTER_ADDRESS, bFingerBuffer, iTmp, 4)
                    Else
                        bRet = False
                    End If
                End If
                iFID = -1
            End If
        End If
        m_iBusy -= 1
        EnrollFinger = bRet
    End Function

    ''' <summary>
    ''' Compares a live finger with the template stored under iFID using command 0xA1. Only the low
    ''' two bytes of iFID are sent, so FID 258 goes out as 0x01 0x02. The AutoMode result is not
    ''' checked here.
    ''' </summary>
    Public Function VerifyFinger(ByVal iFID As Integer) As Boolean
        m_iBusy += 1
        m_bCancel = False
        AutoMode(False)
        Dim iTimeout As Long
        iTimeout = GNetTimeout
        GNetTimeout = m_lBIOTimeout
        ' The FID goes high byte first, as ReadFinger and Delete send it.
        Dim bFID(1) As Byte
        Array.Copy(BitConverter.GetBytes(iFID), bFID, 2)
        Array.Reverse(bFID)
        VerifyFinger = Query(&HA1, bFID, 2)
        GNetTimeout = iTimeout
        m_iBusy -= 1
    End Function

    ''' <summary>
    ''' Takes a buffer in the length-prefixed form produced by EnrollFinger or ReadFinger, 21 to
    ''' m_lMax_Template_Size + 4 bytes long. It writes the buffer from 0x800, then sends 0xA1 with
    ''' 0xFFFF where the other overload sends a stored FID. Both bytes are 0xFF, so byte order does
    ''' not matter here. A buffer out of range returns False without touching the reader.
    ''' </summary>
    Public Function VerifyFinger(ByRef bFingerBuffer As Byte()) As Boolean
        m_iBusy += 1
        m_bCancel = False

        Dim iLen As Integer
        Dim bRet As Boolean = False

        iLen = bFingerBuffer.Length
        If iLen > 20 And iLen <= m_lMax_Template_Size + 4 Then
            AutoMode(False)
            bRet = SetRegister(FP_START_REGISTER_ADDRESS, bFingerBuffer, iLen)
            If bRet Then
                Dim iTimeout As Long
                iTimeout = GNetTimeout
                GNetTimeout = m_lBIOTimeout

                bRet = Query(&HA1,
                             BitConverter.GetBytes(CUShort(&HFFFF)), 2)
                GNetTimeout = iTimeout
            End If

        End If
        m_iBusy -= 1
        Return bRet
    End Function

    ''' <summary>
    ''' Sends 0xA2 with 1 when bByBIRBuffer is set and 0 otherwise, under the biometric timeout. It
    ''' returns the integer reply value, or -1 if the query fails.
    ''' </summary>
    Public Function Identify(ByVal bByBIRBuffer As Boolean) As Integer
        m_iBusy += 1
        m_bCancel = False
        Dim bResult As Boolean
        Dim iResult As Integer = -1
        AutoMode(False)
        Dim iTimeout As Long
        iTimeout = GNetTimeout
        GNetTimeout = m_lBIOTimeout
        bResult = Query(&HA2,
                        CByte(IIf(bByBIRBuffer, 1, 0)))
        GNetTimeout = iTimeout
        If bResult Then
            GetReplyValue(iResult)
        End If
        m_iBusy -= 1
        Identify = iResult
    End Function

    ''' <summary>
    ''' On newer models the user record is sent once per distinct user: for example, two calls for
    ''' user {0x12,0x34} send SetUserDataEx on the first, cache "12-34", and skip it on the second.
    ''' The template is stored in slot bFingerNO + 1, and a failed store clears the cache so the
    ''' next call sends the record again. On older models an existing FID for the same finger and
    ''' data is deleted first, then the template is stored and the user data is attached to the new
    ''' FID. It returns the FID from StoreFinger, where greater than zero means stored.
    ''' </summary>
    Public Function AppendFinger(ByRef bFingerBuffer As Byte(), ByVal bFingerNO As Byte, ByRef bUserData As Byte(), Optional ByVal szUserName As String = "") As Integer
        Dim i As Integer
        Dim bRet As Boolean
        If m_bNewStoreFinger Then
            If m_szLastStoreUserData = BitConverter.ToString(bUserData) And m_bNewStoreFinger Then
                bRet = True
            Else
                bRet = SetUserDataEx(bUserData, szUserName)
            End If

            If bRet And bFingerNO >= 0 Then
                i = StoreFinger(bFingerBuffer, bFingerNO + 1)
                If i > 0 Then
                    m_szLastStoreUserData = BitConverter.ToString(bUserData)
                Else
                    m_szLastStoreUserData = ""
                End If
            End If
        Else
            i = FindFID(bFingerNO, bUserData)
            If i >= 0 Then
                bRet = Delete(i)
                If bRet Then
                    i = StoreFinger(bFingerBuffer)
                    ' The new template takes over the deleted entry's user data.
                    If i > 0 Then SetUserData(i, bFingerNO, bUserData)
                End If
            Else
                i = StoreFinger(bFingerBuffer)
                If i > 0 Then SetUserData(i, bFingerNO, bUserData)
            End If
        End If
        Return i
    End Function

    ''' <summary>
    ''' Same as the newer-model path of AppendFinger but takes an Integer finger number. It returns
    ''' -2 at once on older models. A negative bFingerNO still sends the user record but stores
    ''' nothing and returns 0. A failed store leaves the cached user data as it was.
    ''' </summary>
    Public Function AppendFingerEx(ByRef bFingerBuffer As Byte(), ByVal bFingerNO As Integer, ByRef bUserData As Byte(), Optional ByVal szUserName As String = "") As Integer
        Dim i As Integer
        Dim bRet As Boolean
        If m_bNewStoreFinger Then
            If m_szLastStoreUserData = BitConverter.ToString(bUserData) And m_bNewStoreFinger Then
                bRet = True
            Else
                bRet = SetUserDataEx(bUserData, szUserName)
            End If

            If bRet And bFingerNO >= 0 Then
                i = StoreFinger(bFingerBuffer, bFingerNO + 1)
                If i > 0 Then
                    m_szLastStoreUserData = BitConverter.ToString(bUserData)
                End If
            End If
        Else
            Return -2
        End If
        Return i
    End Function

    ''' <summary>
    ''' Asks the reader to place the template stored under iFID (sent as two bytes, high byte first)
    ''' in its buffer, then reads it back exactly as EnrollFinger does. The result has the same
    ''' length-prefixed layout that StoreFinger and VerifyFinger accept.
    ''' </summary>
    Public Function ReadFinger(ByVal iFID As Integer, ByRef bFingerBuffer As Byte()) As Boolean
        m_iBusy += 1
        m_bCancel = False
        AutoMode(False)
        Dim bRet As Boolean
        Dim bTmp(1) As Byte
        Array.Copy(BitConverter.GetBytes(iFID), bTmp, 2)
        Array.Reverse(bTmp)
        bRet = Query(SmaFingerQuery.SF_COMMAND_GET_FP_TEMPLETE, bTmp, 2)
        Dim iTmp As Integer
        If bRet Then
            bRet = GetRegister(FP_START_REGISTER_ADDRESS, iTmp)
        End If

        If bRet Then
            If iTmp > 20 And iTmp <= m_lMax_Template_Size Then
                ReDim bFingerBuffer(iTmp - 1 + 4)
                Array.Copy(BitConverter.GetBytes(iTmp), bFingerBuffer, 4)
                bRet = GetRegister(FP_BUFFER_REGISTER_ADDRESS, bFingerBuffer, iTmp, 4)
            Else
                bRet = False
            End If
        End If
        m_iBusy -= 1
        Return bRet
    End Function

    'Store utility;
    Public Function StoreFinger(ByRef bFingerBuffer() As Byte, Optional ByVal bFNo As Byte = 0) As Integer
        Dim ibuflen, i, iTmp As Integer
        m_iBusy += 1
        m_bCancel = False
        ibuflen = bFingerBuffer.Length
        Dim bRet As Boolean

        If ibuflen > 20 And ibuflen <= m_lMax_Template_Size + 4 Then
            AutoMode(False)
            i = 0
            ' The register write gets three attempts: failures move i to 1, 2 and 3, and the loop
            ' ends when i passes 2.
            Do
                bRet = SetRegister(FP_START_REGISTER_ADDRESS, bFingerBuffer, ibuflen)
                If bRet Then
                    Exit Do
                End If
                i += 1
                If i > 2 Then

                    Exit Do
                End If
            Loop
            If bRet Then
                If bFNo > 0 Then
                    bRet = Query(SmaFingerQuery.SF_COMMAND_STORE_FINGERPRINT, bFNo)
                Else
                    bRet = Query(SmaFingerQuery.SF_COMMAND_STORE_FINGERPRINT)
                End If

            End If
            If bRet Then
                GetReplyValue(iTmp)
            End If
        End If
        m_iBusy -= 1
        StoreFinger = iTmp
    End Function

    ''' <summary>
    ''' Set user data into SF500 Modal;
    ''' </summary>
    Public Function SetUserData(ByVal iFID As Integer, ByVal bFingerNO As Byte, ByRef bUserData As Byte()) As Boolean
        Dim iLen As Integer
        Dim bRet As Boolean
        Dim x As New SF500_FULL_USERDATA
        m_iBusy += 1
        m_bCancel = False
        iLen = bUserData.Length
        If iLen > 0 And iLen < 15 Then
            AutoMode(False)
            With x
                .iFID = iFID
                .tUserData.bFingerNO = bFingerNO + 1
                .tUserData.bLength = iLen
                .tUserData.bUserData = bUserData
                bRet = Query(SmaFingerQuery.SF_COMMAND_GET_SET_USER, .Datas, iLen + 4)
            End With
        End If
        m_iBusy -= 1
        SetUserData = bRet
    End Function

    ''' <summary>
    ''' For SF600/SF600P only;
    ''' </summary>
    Public Function SetUserDataEx(ByRef bUserData() As Byte, Optional ByVal szUserName As String = "",
                                  Optional ByRef iUserIndex As Integer = 0) As Boolean
        Dim o As New SF600_NET_USERDATA
        Dim iLen As Integer
        Dim bRet As Boolean
        m_iBusy += 1
        Dim iTimeout As Long
        iTimeout = GNetTimeout
        iLen = bUserData.Length
        If iLen > 0 And iLen <= 12 Then
            AutoMode(False)
            With o
                .bLength = iLen
                .bUserData = bUserData
                If szUserName <> "" Then
                    .UserNameStr = szUserName
                End If
                bRet = Query(SmaFingerQuery.SF_COMMAND_GET_SET_USER, .Datas)
            End With
            If bRet Then
                Dim bTmp() As Byte
                ReDim bTmp(GetReplyValueSize() - 1)
                If GetReplyValue(bTmp) Then
                    iUserIndex = Val("&H" & Replace(BitConverter.ToString(bTmp), "-", ""))
                End If
            End If
            GNetTimeout = iTimeout
        End If
        m_iBusy -= 1
        SetUserDataEx = bRet
    End Function

    ''' <summary>
    ''' Always False on newer models. Success is judged by bFingerNO &gt; 0 because stored finger
    ''' numbers are one-based, and a failed lookup yields a blank record with 0. The finger number
    ''' is returned as stored, one more than the value given to SetUserData.
    ''' </summary>
    Public Function GetUserData(ByVal iFID As Integer, ByRef bFingerNO As Byte, ByRef bUserData As Byte()) As Boolean
        If m_bNewStoreFinger Then
            Return False
        Else
            With GetUserData(iFID)
                bFingerNO = .bFingerNO
                bUserData = .bUserData
                Return bFingerNO > 0
            End With
        End If
    End Function

    ''' <summary>
    ''' Looks up the older-layout record for a FID (two bytes, high first). On newer models or on
    ''' failure it returns a blank record: finger number 0, length 0 and fourteen zero bytes. A
    ''' reply of two bytes or fewer is ignored by the Datas setter, so it also yields a blank
    ''' record.
    ''' </summary>
    Public Function GetUserData(ByVal iFID As Integer) As SF500_USERDATA
        Dim bTmp(1) As Byte
        Dim bUserData() As Byte = Nothing
        Dim bRet As Boolean
        Dim oTmp As New SF500_USERDATA
        m_iBusy += 1
        m_bCancel = False

        If Not m_bNewStoreFinger Then
            Array.Copy(BitConverter.GetBytes(iFID), bTmp, 2)
            Array.Reverse(bTmp)
            bRet = Query(SmaFingerQuery.SF_COMMAND_GET_SET_USER, bTmp, 2)
            If bRet Then
                bRet = GetReplyValue(bUserData)
            End If

            If bRet Then
                oTmp.Datas = bUserData
            End If
        End If
        m_iBusy -= 1
        Return oTmp
    End Function

    ''' <summary>
    ''' For SF600/SF600P only;
    ''' </summary>
    Public Function GetUserIndex(ByVal bUserData() As Byte, Optional ByRef iFPCount As Integer = 0) As Integer
        Dim iTmp As Integer
        Dim bRet As Boolean
        Dim o As New SF600_NET_USERDATA
        m_iBusy += 1
        If PortOpen Then
            With o
                .bLength = bUserData.Length
                .bUserData = bUserData
                For i = 1 To 3
                    bRet = Query(SmaFingerQuery.SF_COMMAND_GET_USER_INDEX, .Datas)
                    If bRet Then
                        Dim bTmp As Byte() = Nothing
                        GetReplyValue(bTmp)
                        If bTmp.Length = 4 Then
                            iTmp = Val("&H" & Replace(BitConverter.ToString(bTmp, 0, 2), "-", ""))
                            iFPCount = Val("&H" & Replace(BitConverter.ToString(bTmp, 2, 2), "-", ""))
                        Else
                            bRet = False
                        End If
                        Exit For
                    Else
                        Threading.Thread.Sleep(50)
                    End If

                Next
            End With
        End If

        If bRet Then
            GetUserIndex = iTmp
        Else
            GetUserIndex = -1
        End If
        m_iBusy -= 1
    End Function


    ''' <summary>
    ''' For SF600/SF600P only;
    ''' </summary>
    Public Function GetUserCount() As Integer
        m_iBusy += 1
        Dim iTmp As Integer
        Dim bRet As Boolean
        If PortOpen Then
            For i = 1 To 3
                bRet = Query(SmaFingerQuery.SF_COMMAND_GET_USER_COUNT)
                If bRet Then
                    Dim bTmp() As Byte = Nothing
                    GetReplyValue(bTmp)
                    iTmp = Val("&H" & Replace(BitConverter.ToString(bTmp), "-", ""))
                    Exit For
                Else
                    Threading.Thread.Sleep(50)
                End If

            Next
        End If
        If bRet Then
            GetUserCount = iTmp
        Else
            GetUserCount = -1
        End If
        m_iBusy -= 1
    End Function

    ''' <summary>
    ''' For SF600, SF600P: It will enum unused userdata;
    ''' </summary>
    Public Function GetUserDataEx(ByRef bUserData As Byte(), Optional ByRef szUserName As String = "",
                                  Optional ByVal iUserDBID As Integer = -1, Optional ByVal bFirst As Boolean = False) As Boolean
        Dim bRet As Boolean
        Dim oTmp As New SF600_NET_USERDATA
        Dim bResult() As Byte = Nothing
        m_iBusy += 1

        Dim bTmp() As Byte = Nothing
        Dim lLen, lLenUserName As Long
        Dim iTimeout As Long
        iTimeout = GNetTimeout
        szUserName = ""

        If Not m_bCancel Then

            If iUserDBID > 0 Then
                bTmp = BitConverter.GetBytes(iUserDBID)
                Array.Reverse(bTmp)
                bRet = Query(SmaFingerQuery.SF_COMMAND_GET_SET_USER_BY_INDEX, bTmp)
            Else
                If bFirst Then
                    bRet = Query(SmaFingerQuery.SF_COMMAND_GET_USER_COUNT)
                End If
                bRet = Query(SmaFingerQuery.SF_COMMAND_GET_NEXT_USER)
            End If

            If bRet Then
                ReDim bResult(GetReplyValueSize() - 1)
                bRet = GetReplyValue(bResult)
                If bResult(0) = 255 Then
                    bRet = False
                End If
            End If


            GNetTimeout = iTimeout

            If bRet Then
                With oTmp
                    oTmp.Datas = bResult
                    lLen = .bLength
                    If lLen > 0 Then
                        ReDim bUserData(lLen - 1)
                        Array.Copy(.bUserData, bUserData, lLen)
                        lLenUserName = 15
                        If lLenUserName > 0 Then
                            szUserName = .UserNameStr()
                        End If
                    Else
                        bRet = False
                    End If
                End With
            End If
        End If
        GetUserDataEx = bRet
        m_iBusy -= 1
    End Function

    ''' <summary>
    ''' Newer models get the 32-byte record. Older models get finger number, length and data, with
    ''' iFNO placed in the record as given. Each of three tries runs with twice the biometric
    ''' timeout, for example 102000 ms when m_lBIOTimeout is 51000. Tries stop early on success or
    ''' when a cancel arrives during a try, with a 10 ms pause after each failed try.
    ''' </summary>
    Public Function Delete(ByRef bUserData As Byte(), Optional ByVal iFNO As Integer = 0) As Boolean
        m_iBusy += 1
        Dim bRet As Boolean
        Dim lOldTimeout As Long
        Dim lLen As Long
        Dim oTmp As New SF500_USERDATA
        Dim oTmpEx As New SF600_NET_USERDATA
        lOldTimeout = GNetTimeout
        AutoMode(False)
        GNetTimeout = lOldTimeout
        lLen = bUserData.Length
        If m_bNewStoreFinger Then
            With oTmpEx
                .bLength = lLen
                .bUserData = bUserData
            End With
        Else
            With oTmp
                .bFingerNO = iFNO
                .bLength = lLen
                .bUserData = bUserData
            End With
        End If

        For i = 1 To 3
            lOldTimeout = GNetTimeout
            'Set to slow;
            GNetTimeout = m_lBIOTimeout * 2
            If m_bNewStoreFinger Then
                bRet = Query(SmaFingerQuery.SF_COMMAND_DELETE_USER_FP, oTmpEx.Datas)
            Else
                bRet = Query(SmaFingerQuery.SF_COMMAND_DELETE_USER_FP, oTmp.Datas)
            End If

            GNetTimeout = lOldTimeout
            If bRet Then
                Exit For
            Else
                If m_bCancel Then
                    Exit For
                End If
            End If
            Threading.Thread.Sleep(10)
        Next
        m_iBusy -= 1
        Delete = bRet
    End Function

    ''' <summary>
    ''' Deletes by FID, sent as its low two bytes with the high byte first. It makes three tries
    ''' with the doubled biometric timeout and no pause between them, and stops early on success or
    ''' on cancel.
    ''' </summary>
    Public Function Delete(ByVal iFID As Integer) As Boolean
        m_iBusy += 1
        m_bCancel = False
        Dim lOldTimeout As Long
        Dim bRet As Boolean
        AutoMode(False)
        For i = 1 To 3
            lOldTimeout = GNetTimeout
            'Set to slow;
            GNetTimeout = m_lBIOTimeout * 2
            Dim bTmp(1) As Byte
            Array.Copy(BitConverter.GetBytes(iFID), 0, bTmp, 0, 2)
            Array.Reverse(bTmp)

            bRet = Query(SmaFingerQuery.SF_COMMAND_DELETE_USER_FP, bTmp)
            GNetTimeout = lOldTimeout
            If bRet Then
                Exit For
            Else
                If m_bCancel Then
                    Exit For
                End If
            End If
        Next
        m_iBusy -= 1
        Delete = bRet
    End Function
    ''' <summary>
    ''' Returns -1 until an older-layout FindFID has succeeded, because only that path records
    ''' bLastFNO and bLastUserData. After that it repeats the search with the continuation command.
    ''' </summary>
    Public Function FindNextFID() As Integer
        FindNextFID = -1
        If Not (bLastUserData Is Nothing) Then
            FindNextFID = FindFID(bLastFNO, bLastUserData, False)
        End If
    End Function

    ''' <summary>
    ''' Returns -1 unless a match is found. Newer models go to FindFIDEx, filtering by finger only
    ''' when bFingerNO is above zero. On older models only the first ilen + 2 bytes of the record
    ''' are sent: finger 0 with data {0x12,0x34} sends 01 02 12 34. The first search uses FIND_FID
    ''' and a continuation uses GET_NEXT_USER.
    ''' </summary>
    Public Function FindFID(ByVal bFingerNO As Byte, ByRef bUserData() As Byte, Optional ByVal bFirstFID As Boolean = True) As Integer
        Dim ilen As Integer
        Dim bRet As Boolean
        Dim oTmp As New SF500_USERDATA
        m_iBusy += 1
        m_bCancel = False
        FindFID = -1

        If m_bNewStoreFinger Then
            FindFID = FindFIDEx(bFingerNO, bUserData, bFirstFID, bFingerNO > 0)
        Else
            ilen = bUserData.Length
            If ilen > 0 And ilen < 15 Then
                AutoMode(False)
                With oTmp
                    .bFingerNO = bFingerNO + 1
                    .bLength = ilen
                    Array.Copy(bUserData, .bUserData, ilen)
                End With
                If bFirstFID Then
                    bRet = Query(SmaFingerQuery.SF_COMMAND_FIND_FID, oTmp.Datas, ilen + 2)
                Else
                    bRet = Query(SmaFingerQuery.SF_COMMAND_GET_NEXT_USER, oTmp.Datas, ilen + 2)
                End If

                If bRet Then
                    bLastFNO = bFingerNO
                    bLastUserData = bUserData
                    ' The search criteria are remembered only after the reader accepts the query,
                    ' and the FID comes from the reply value.
                    GetReplyValue(FindFID)
                End If
            End If
        End If
        m_iBusy -= 1
    End Function

    ''' <summary>
    ''' Data must be 1 to 12 bytes. Each reply is read as byte 0 = finger number plus one and bytes
    ''' 1 to 2 = FID, high byte first, so {0x02,0x00,0x0A} means finger 1 and FID 10. With bByFno,
    ''' matches are walked with the bare FIND_FID continuation until the finger number equals
    ''' bFingerNO or a query fails. Without it, the first or next match is decoded into bFingerNO
    ''' and the result. It returns 0 when nothing is found.
    ''' </summary>
    Public Function FindFIDEx(ByRef bFingerNO As Byte, ByRef bUserData() As Byte, Optional ByVal bFirst As Boolean = True, Optional ByVal bByFno As Boolean = False) As Integer
        Dim iFID As Integer
        Dim bTmp As Byte() = Nothing
        Dim bFNO As Byte
        Dim bRet As Boolean
        Dim bbuf As Byte() = Nothing
        Dim i As Integer
        Dim x As New SF600_NET_USERDATA
        m_iBusy += 1
        i = -1
        x.bLength = bUserData.Length
        x.bUserData = bUserData
        Dim lLen As Long
        lLen = bUserData.Length
        If lLen > 0 And lLen <= 12 Then
            AutoMode(False)
            If bByFno Then
                bRet = Query(SmaFingerQuery.SF_COMMAND_FIND_FID, x.Datas)
                If bRet Then
                    bRet = False
                    GetReplyValue(bTmp)
                    bFNO = CInt(Val("&H" & Replace(BitConverter.ToString(bTmp, 0, 1), "-", ""))) - 1

                    If bFingerNO = bFNO Then
                        iFID = Val("&H" & Replace(BitConverter.ToString(bTmp, 1, 2), "-", ""))
                        bRet = True
                    Else
                        ' Sending FIND_FID with no data continues the search started by the query
                        ' above, so the reader steps through further matches for the same user.
                        Do While (Query(SmaFingerQuery.SF_COMMAND_FIND_FID))
                            GetReplyValue(bTmp)
                            bFNO = CInt(Val("&H" & Replace(BitConverter.ToString(bTmp, 0, 1), "-", ""))) - 1

                            If bFingerNO = bFNO Then
                                iFID = Val("&H" & Replace(BitConverter.ToString(bTmp, 1, 2), "-", ""))
                                bRet = True
                                Exit Do
                            End If
                        Loop
                    End If
                End If

            Else
                If bFirst Then
                    bRet = Query(SmaFingerQuery.SF_COMMAND_FIND_FID, x.Datas)
                Else
                    bRet = Query(SmaFingerQuery.SF_COMMAND_FIND_FID)
                End If
            End If

            If bRet Then
                GetReplyValue(bTmp)

                If bByFno = False Then
                    bFingerNO = CInt(Val("&H" & Replace(BitConverter.ToString(bTmp, 0, 1), "-", ""))) - 1
                    iFID = Val("&H" & Replace(BitConverter.ToString(bTmp, 1, 2), "-", ""))
                End If

            End If
        End If
        m_iBusy -= 1
        FindFIDEx = iFID
    End Function

    ''' <summary>
    ''' Reads a stored template the same way ReadFinger does, with up to three attempts. After a
    ''' failed attempt it waits 150 ms and sends AutoMode(False) again. The FID passes through
    ''' CShort and goes out as two bytes, high first.
    ''' </summary>
    Public Function GetFingerTmp(ByVal iFID As Integer, ByRef bFingerBuffer As Byte()) As Boolean
        Dim bTmp(1) As Byte
        m_iBusy += 1
        m_bCancel = False
        Dim bRet As Boolean
        Dim i As Integer
        Dim iTmp As Integer
        bRet = AutoMode(False)
        For i = 0 To 2
            If bRet Then
                bTmp = BitConverter.GetBytes(CShort(iFID))
                Array.Reverse(bTmp)
                bRet = Query(SmaFingerQuery.SF_COMMAND_GET_FP_TEMPLETE, bTmp)
            End If
            If bRet Then
                bRet = GetRegister(FP_START_REGISTER_ADDRESS, iTmp)
                If bRet Then
                    If iTmp > 20 And iTmp <= m_lMax_Template_Size Then
                        ReDim bFingerBuffer(iTmp + 3)
                        Array.Copy(BitConverter.GetBytes(iTmp), bFingerBuffer, 4)
                        bRet = GetRegister(FP_BUFFER_REGISTER_ADDRESS, bFingerBuffer, iTmp, 4)
                    Else
                        bRet = False
                    End If
                End If
            End If
            If bRet Then
                Exit For
            Else
                Threading.Thread.Sleep(150)
                AutoMode(False)
            End If
        Next
        m_iBusy -= 1
        GetFingerTmp = bRet
    End Function

    ''' <summary>
    ''' Returns -1 on a closed port or when all three tries fail. Otherwise the reply value is
    ''' written straight into the return value.
    ''' </summary>
    Public Function GetFingerCount() As Integer
        Dim bRet As Boolean
        GetFingerCount = -1
        m_iBusy += 1
        m_bCancel = False
        If Me.PortOpen Then
            For i = 1 To 3
                bRet = Query(SmaFingerQuery.SF_COMMAND_GET_FP_COUNT)
                If bRet Then
                    GetReplyValue(GetFingerCount)
                    Exit For
                End If
            Next
        End If
        m_iBusy -= 1
    End Function

    ''' <summary>
    ''' Command 0xAF returns eight bytes that SF500_INFO splits into four 16-bit values. A reported
    ''' timeout under 3000 ms is replaced by the 50000 ms default, and 1000 ms is added as margin:
    ''' 20000 becomes 21000 and 1500 becomes 51000. The template limits replace the constructor
    ''' defaults.
    ''' </summary>
    Private Function m_bGetSF500Info(Optional ByVal szVersion As String = "") As Boolean
        Dim bRet As Boolean
        Dim x As New SF500_INFO
        m_iBusy += 1
        m_bCancel = False
        If Me.PortOpen Then

            For i = 1 To 3
                bRet = Query(&HAF)
                If bRet Then
                    bRet = GetReplyValue(x.Datas)
                    If bRet Then
                        If x.iBIO_Timeout < 3000 Then x.iBIO_Timeout = DEFAULT_MAX_ENROLL_TIMEOUT
                        m_lBIOTimeout = x.iBIO_Timeout + 1000


                        m_lMax_Template_Size = x.iMax_Template_Size
                        m_lMax_Template_Card = x.iMax_Template_Card
                        m_lMax_Template_Reader = x.iMax_Template_Reader
                        Exit For

                    End If


                End If
            Next
        End If
        m_iBusy -= 1
        Return bRet
    End Function

    ''' <summary>
    ''' Sends 0x3F with 1 or 0 only when the requested mode differs from the cached one or a send is
    ''' forced. There are up to three tries, 50 ms apart, and the cache changes only on success. A
    ''' fixed wait of about 200 ms follows whenever a send was attempted. When nothing needs sending
    ''' it returns True at once.
    ''' </summary>
    Public Function AutoMode(ByVal bEnable As Boolean) As Boolean
        Dim bRet As Boolean = False
        m_bCancel = False
        If (m_bAutoMode <> bEnable) Or m_bAlwaysAutoMode Then
            Dim i As Integer
            Dim j As Long
            For i = 1 To 3
                bRet = Query(&H3F,
                             CByte(IIf(bEnable, 1, 0)))
                If bRet Then
                    m_bAutoMode = bEnable
                    Exit For
                Else
                    Threading.Thread.Sleep(50)
                End If
            Next

            For j = 1 To 20
                Threading.Thread.Sleep(10)
            Next
            m_bAlwaysAutoMode = False
        Else
            bRet = True
        End If
        AutoMode = bRet
    End Function

    ''' <summary>
    ''' Sets the local flag for retry loops and asks the base layer to abandon its pending query.
    ''' </summary>
    Public Sub SF500Cancel()
        m_bCancel = True
        Me.GNetCancel()
    End Sub

    ''' <summary>
    ''' Busy when any operation of this class is in progress or the base GNet layer reports busy.
    ''' </summary>
    Public Function IsBusy() As Boolean
        Return (m_iBusy <> 0) Or GNetBusy
    End Function

    ''' <summary>
    ''' Opens the named port, polls it, and maps the first word of the version text to family,
    ''' machine type and exact model. A match is accepted only if it fits the iType and iModal
    ''' filters, where Any matches anything; it then writes the detected values back and leaves the
    ''' port open. The newer-layout flags are reset first, so every probe works them out again.
    ''' </summary>
    Private Function checkPort(ByVal szPort As String, ByRef iType As MachineTypeConstants, ByRef iModal As ReaderModal) As Boolean
        Dim bRet As Boolean = False
        Dim iTypeNo As ModalNo
        Dim bFWVer() As Byte = Nothing
        Dim iTmpType As ReaderModal
        Dim iReadType As MachineTypeConstants = MachineTypeConstants.Any
        iTmpType = ReaderModal.Any
        m_bNewStoreFinger = False
        m_bLogin = False
        With Me
            If szPort = "" Then
                Return False
            Else
                .PortName = szPort
            End If

            .PortOpen = True
            Dim szVer, szTypeTmp, szPWD As String

            If .PortOpen Then
                If Me.Polling <> -1 Then
                    szVer = GetVersion()
                    ' Appending a space lets a version with no space yield the whole string as its
                    ' model word; otherwise only the text before the first space is compared.
                    szTypeTmp = Left(szVer, InStr(1, szVer & " ", " ") - 1)

                    Select Case szTypeTmp
                        Case "PGM-T0726P"
                            iTmpType = ReaderModal.SF500
                            iReadType = MachineTypeConstants.Programer
                            iTypeNo = ModalNo.SF500P
                        Case "PGM-T0695P"

                            iTmpType = ReaderModal.SF600
                            iReadType = MachineTypeConstants.Programer
                            iTypeNo = ModalNo.SF600P

                        Case "PGM-T0726"
                            iTmpType = ReaderModal.SF500
                            iReadType = MachineTypeConstants.Reader
                            iTypeNo = ModalNo.SF500
                        Case "PGM-T0695"
                            iTmpType = ReaderModal.SF600
                            iReadType = MachineTypeConstants.Reader
                            iTypeNo = ModalNo.SF600
                        Case "PGM-T0852"
                            iTmpType = ReaderModal.SF500
                            iReadType = MachineTypeConstants.Reader
                            iTypeNo = ModalNo.SF510
                        Case "PGM-T0852P"
                            iTmpType = ReaderModal.SF500
                            iReadType = MachineTypeConstants.Programer
                            iTypeNo = ModalNo.SF510P
                        Case "PGM-T0859"
                            iTmpType = ReaderModal.SF600
                            iReadType = MachineTypeConstants.Reader
                            iTypeNo = ModalNo.SF601
                        Case "PGM-T0859P"
                            iTmpType = ReaderModal.SF600
                            iReadType = MachineTypeConstants.Programer
                            iTypeNo = ModalNo.SF601P

                        Case "PGM-T0854"
                            iTmpType = ReaderModal.SF600
                            iReadType = MachineTypeConstants.Reader
                            iTypeNo = ModalNo.SF600_SW

                        Case "PGM-T1133"
                            iTmpType = ReaderModal.SF600
                            iReadType = MachineTypeConstants.Reader
                            iTypeNo = ModalNo.SF650
                            m_bNewStoreFinger = True
                            ' On this model query 0 is sent first, and a first reply byte of 0xFF
                            ' leads to a password login.
                            If Query(0) Then
                                GetReplyValues(0, bFWVer)
                                If bFWVer(0) = &HFF Then
                                    szPWD = "admin"
                                    m_bLogin = True
                                    ' Login uses command 3 with the encoded password. Each refusal
                                    ' prompts the user again, and an empty entry abandons
                                    ' detection on this port by clearing the newer-layout flag and
                                    ' the family.
                                    Do While Not Query(3, getEncryCode(szPWD))
                                        szPWD = InputBox("Please type in password:",
                                                         "Password", "admin")
                                        If szPWD = "" Then
                                            m_bNewStoreFinger = False
                                            iTmpType = ReaderModal.Any
                                            m_bLogin = False
                                            Exit Do
                                        End If
                                    Loop

                                End If

                            End If

                        Case "PGM-T0851"
                            iTmpType = ReaderModal.SF600
                            iReadType = MachineTypeConstants.Reader
                            iTypeNo = ModalNo.SF610
                        Case "PGM-T0851P"
                            iTmpType = ReaderModal.SF600
                            iReadType = MachineTypeConstants.Programer
                            iTypeNo = ModalNo.SF610P
                        Case "PGM-T0870"
                            iTmpType = ReaderModal.SF600
                            iReadType = MachineTypeConstants.Reader
                            iTypeNo = ModalNo.SF610_8K
                    End Select

                    If iTmpType <> ReaderModal.Any Then
                        If iType = MachineTypeConstants.Any Or iType = iReadType Then
                            If iModal = ReaderModal.Any Or iModal = iTmpType Then
                                iType = iReadType
                                iModal = iTmpType
                                m_iModalNo = iTypeNo
                                Return True
                            End If
                        End If
                    End If
                End If

            End If
            ' Reached only when no match has returned True, so the port is closed and the function
            ' returns False.
            If Not checkPort Then
                .PortOpen = False
            End If
        End With
    End Function

    ''' <summary>
    ''' Each output byte is one character XORed with the next, and the last character is kept as it
    ''' is, so the output is as long as the input. For "abc": 0x61 XOR 0x62 = 0x03, 0x62 XOR 0x63 =
    ''' 0x01, then 0x63.
    ''' </summary>
    Private Function getEncryCode(ByVal szCode As String) As Byte()
        Dim btmp As Byte
        Dim bret() As Byte
        Dim i, j As Integer
        Dim k As String = ""
        For i = 1 To Len(szCode) - 1
            btmp = Asc(Mid(szCode, i, 1)) Xor Asc(Mid(szCode, i + 1, 1))
            k &= Chr(btmp)
            ReDim Preserve bret(j)
            bret(j) = btmp
            j += 1
        Next
        k &= Right(szCode, 1)
        ReDim Preserve bret(j)
        bret(j) = Asc(Right(szCode, 1))
        getEncryCode = bret
    End Function
    ''' <summary>
    ''' Builds a NUL-separated port list: the explicit port first, then the last port found for the
    ''' requested type, then every enumerated port. Each port is tried at 115200 and then 38400 with
    ''' a 1000 ms timeout. A match must also pass m_bGetSF500Info, or the next speed is tried.
    ''' Scanning stops once a port stays open, on cancel, or after the first port when bOnlySetPort
    ''' is set. The working port is remembered for that machine type.
    ''' </summary>
    Public Function AutoScan(Optional ByRef iMType As MachineTypeConstants = MachineTypeConstants.Any,
                             Optional ByRef iReadModal As ReaderModal = ReaderModal.Any,
                             Optional ByVal szSetPort As String = "",
                             Optional ByVal bOnlySetPort As Boolean = False) As Boolean
        Dim i, j As Long
        Dim szPortList() As String
        Dim szPort As String
        Dim szSpeedList() As String
        Dim szTmp As String = ""
        Dim bRet As Boolean = False
        Dim szTmpPortList() As String
        Dim szPort2Scan As String = ""
        m_bCancel = False

        ' Forces the next AutoMode call to send its command, since the cached mode describes
        ' whatever device was used before the scan.
        m_bAlwaysAutoMode = True

        If szSetPort <> "" Then
            szPort2Scan = vbNullChar & szSetPort
        End If

        Select Case iMType
            Case MachineTypeConstants.Programer
                If Left(m_szLastPCommPort, 3) = "COM" Then
                    szPort2Scan &= vbNullChar & m_szLastPCommPort
                End If
            Case MachineTypeConstants.Reader
                If Left(m_szLastCommPort, 3) = "COM" Then
                    szPort2Scan &= vbNullChar & m_szLastCommPort
                End If
            ' For Any, the last programmer port is preferred, and the reader port is added only
            ' when no earlier port is listed yet.
            Case MachineTypeConstants.Any
                If Left(m_szLastPCommPort, 3) = "COM" Then
                    szPort2Scan &= vbNullChar & m_szLastPCommPort
                End If
                If szPort2Scan = "" Then
                    If Left(m_szLastCommPort, 3) = "COM" Then
                        szPort2Scan &= vbNullChar & m_szLastCommPort
                    End If
                End If

        End Select
        szPortList = Me.EnumCommPortEx()

        For i = 0 To szPortList.Length - 1
            szPort = szPortList(i)
            If ((vbNullChar & szPort) = szPort2Scan) = False Then
                If szPort <> "" Then
                    szPort2Scan &= vbNullChar & szPort
                End If
            End If
        Next

        ' Every entry was added with a leading NUL, so dropping the first character leaves a clean
        ' separator list: "\0COM3\0COM5\0COM1" becomes COM3, COM5, COM1.
        szPort2Scan = Mid(szPort2Scan, 2)
        szTmpPortList = Split(szPort2Scan, vbNullChar)
        szSpeedList = Split("115200;38400", ";")
        Dim lOldTO As Long
        lOldTO = GNetTimeout
        GNetTimeout = 1000
        For i = 0 To UBound(szTmpPortList)
            For j = 0 To UBound(szSpeedList)
                ' The baud rate is set before checkPort opens the port, so each probe runs at the
                ' speed under test.
                Settings = szSpeedList(j)
                If checkPort(szTmpPortList(i), iMType, iReadModal) Then
                    szTmp = szTmpPortList(i)
                    m_iMachineType = iMType
                    m_iMachineModal = iReadModal
                    m_szBaudrate = szSpeedList(j)
                    'Update default bio timeout;
                    bRet = m_bGetSF500Info()
                    If bRet Then
                        Exit For
                    End If
                End If
            Next

            ' checkPort closes ports that do not match, so PortOpen here means a device was
            ' accepted and scanning can stop.
            If PortOpen Or m_bCancel Or bOnlySetPort Then
                Exit For
            End If
        Next
        GNetTimeout = lOldTO
        If bRet Then
            Select Case iMType
                Case MachineTypeConstants.Programer
                    m_szLastPCommPort = szTmp
                Case MachineTypeConstants.Reader
                    m_szLastCommPort = szTmp
            End Select
            ' Both outcomes report result code 0; only the message text tells success from
            ' failure.
            RaiseEvent OnResult("AutoScan", 0, "Found on " & PortName)
        Else
            RaiseEvent OnResult("AutoScan", 0, "Not found")
        End If
        Return bRet

    End Function

    Public Function GetReplyValuesCount() As Integer
        Return MyBase.GetReplyValuesCount()
    End Function

    ''' <summary>
    ''' Returns -1 when no reply package exists at index.
    ''' </summary>
    Public Function GetReplyAddress(ByVal index As Integer) As Integer
        Dim oPkg As CYTEREN.NCF.GNetPlusPackage

        oPkg = GetReplyPackage(index)

        If Not (oPkg Is Nothing) Then
            Return oPkg.Address()
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Each GetReplyValues overload fetches the reply package at index and returns False when none
    ''' exists; otherwise the package's getData decides the result.
    ''' </summary>
    Public Overloads Function GetReplyValues(ByVal index As Integer, ByRef Value As Byte) As Boolean
        Dim oPkg As CYTEREN.NCF.GNetPlusPackage

        oPkg = GetReplyPackage(index)

        If Not (oPkg Is Nothing) Then
            Return oPkg.getData(Value)
        Else
            Return False
        End If
    End Function

    Public Overloads Function GetReplyValues(ByVal index As Integer, ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim oPkg As CYTEREN.NCF.GNetPlusPackage

        oPkg = GetReplyPackage(index)

        If Not (oPkg Is Nothing) Then
            Return oPkg.getData(Value)
        Else
            Return False
        End If
    End Function


    Public Overloads Function GetReplyValues(ByVal index As Integer, ByRef Value As Short) As Boolean
        Dim oPkg As CYTEREN.NCF.GNetPlusPackage

        oPkg = GetReplyPackage(index)
        If Not (oPkg Is Nothing) Then
            Return oPkg.getData(Value, True)
        Else
            Return False
        End If
    End Function

    Public Overloads Function GetReplyValues(ByVal index As Integer, ByRef Value As Integer) As Boolean
        Dim oPkg As CYTEREN.NCF.GNetPlusPackage

        oPkg = GetReplyPackage(index)

        If Not (oPkg Is Nothing) Then
            Return oPkg.getData(Value, True)
        Else
            Return False
        End If
    End Function

    Public Overloads Function GetReplyValues(ByVal index As Integer, ByRef Value As String) As Boolean
        Dim oPkg As CYTEREN.NCF.GNetPlusPackage


        oPkg = GetReplyPackage(index)

        If Not (oPkg Is Nothing) Then
            Return oPkg.getData(Value)
        Else
            Return False
        End If
    End Function

    Private Sub SFReader_OnComm(ByRef oSender As CYTEREN.IO.ISerialPort,
                                ByVal iCommEvent As CYTEREN.IO.ISerialPort.CommEventConstants) Handles MyBase.OnComm

    End Sub

    Private Const PT_STATUS_OK As Integer = 0
    Private Const PT_STATUS_GENERAL_ERROR As Integer = -1001
    Private Const PT_STATUS_API_NOT_INIT As Integer = -1002
    Private Const PT_STATUS_API_ALREADY_INITIALIZED As Integer = -1003
    Private Const PT_STATUS_INVALID_PARAMETER As Integer = -1004
    Private Const PT_STATUS_INVALID_HANDLE As Integer = -1005
    Private Const PT_STATUS_NOT_ENOUGH_MEMORY As Integer = -1006
    Private Const PT_STATUS_MALLOC_FAILED As Integer = -1007
    Private Const PT_STATUS_DATA_TOO_LARGE As Integer = -1008
    Private Const PT_STATUS_NOT_ENOUGH_PERMANENT_MEMORY As Integer = -1009
    Private Const PT_STATUS_MORE_DATA As Integer = -1010
    Private Const PT_STATUS_FUNCTION_FAILED As Integer = -1033
    Private Const PT_STATUS_INVALID_INPUT_BIR_FORM As Integer = -1036
    Private Const PT_STATUS_WRONG_RESPONSE As Integer = -1037
    Private Const PT_STATUS_NOT_ENOUGH_TFM_MEMORY As Integer = -1038
    Private Const PT_STATUS_ALREADY_OPENED As Integer = -1039
    Private Const PT_STATUS_CANNOT_CONNECT As Integer = -1040
    Private Const PT_STATUS_TIMEOUT As Integer = -1041
    Private Const PT_STATUS_BAD_BIO_TEMPLATE As Integer = -1042
    Private Const PT_STATUS_SLOT_NOT_FOUND As Integer = -1043
    Private Const PT_STATUS_ANTISPOOFING_EXPORT As Integer = -1044
    Private Const PT_STATUS_ANTISPOOFING_IMPORT As Integer = -1045
    Private Const PT_STATUS_ACCESS_DENIED As Integer = -1046
    Private Const PT_STATUS_NO_TEMPLATE As Integer = -1049
    Private Const PT_STATUS_BIOMETRIC_TIMEOUT As Integer = -1050
    Private Const PT_STATUS_CONSOLIDATION_FAILED As Integer = -1051
    Private Const PT_STATUS_BIO_OPERATION_CANCELED As Integer = -1052
    Private Const PT_STATUS_AUTHENTIFICATION_FAILED As Integer = -1053
    Private Const PT_STATUS_UNKNOWN_COMMAND As Integer = -1054
    Private Const PT_STATUS_GOING_TO_SLEEP As Integer = -1055
    Private Const PT_STATUS_NOT_IMPLEMENTED As Integer = -1056
    Private Const PT_STATUS_COMM_ERROR As Integer = -1057
    Private Const PT_STATUS_SESSION_TERMINATED As Integer = -1058
    Private Const PT_STATUS_TOUCH_CHIP_ERROR As Integer = -1059
    Private Const PT_STATUS_I2C_EEPROM_ERROR As Integer = -1060
    Private Const PT_STATUS_INVALID_PURPOSE As Integer = -1061
    Private Const PT_STATUS_SWIPE_TOO_BAD As Integer = -1062
    Private Const PT_STATUS_NOT_SUPPORTED As Integer = -1063
    Private Const PT_STATUS_CALIBRATION_FAILED As Integer = -1064
    Private Const PT_STATUS_ANTISPOOFING_NOT_CAPTURED As Integer = -1065
    Private Const PT_STATUS_LATCHUP_DETECTED As Integer = -1066
    Private Const PT_STATUS_DIAGNOSTICS_FAILED As Integer = -1067
    ''' <summary>
    ''' Guidance codes from the reader, matched by SFReader_OnEvent to build OnMessage text.
    ''' </summary>
    Private Const PT_GUIMSG_GOOD_IMAGE As Integer = 0
    Private Const PT_GUIMSG_NO_FINGER As Integer = 1
    Private Const PT_GUIMSG_TOO_LIGHT As Integer = 2
    Private Const PT_GUIMSG_TOO_DRY As Integer = 3
    Private Const PT_GUIMSG_TOO_DARK As Integer = 4
    Private Const PT_GUIMSG_TOO_HIGH As Integer = 5
    Private Const PT_GUIMSG_TOO_LOW As Integer = 6
    Private Const PT_GUIMSG_TOO_LEFT As Integer = 7
    Private Const PT_GUIMSG_TOO_RIGHT As Integer = 8
    Private Const PT_GUIMSG_TOO_SMALL As Integer = 9
    Private Const PT_GUIMSG_TOO_STRANGE As Integer = 10
    Private Const PT_GUIMSG_BAD_QUALITY As Integer = 11
    Private Const PT_GUIMSG_PUT_FINGER As Integer = 12
    Private Const PT_GUIMSG_PUT_FINGER2 As Integer = 13
    Private Const PT_GUIMSG_PUT_FINGER3 As Integer = 14
    Private Const PT_GUIMSG_REMOVE_FINGER As Integer = 15
    Private Const PT_GUIMSG_CONSOLIDATION_FAIL As Integer = 16
    Private Const PT_GUIMSG_CONSOLIDATION_SUCCEED As Integer = 17
    Private Const PT_GUIMSG_CLEAN_SENSOR As Integer = 18
    Private Const PT_GUIMSG_KEEP_FINGER As Integer = 19
    Private Const PT_GUIMSG_START As Integer = 20
    Private Const PT_GUIMSG_VERIFY_START As Integer = 21
    Private Const PT_GUIMSG_ENROLL_START As Integer = 22
    Private Const PT_GUIMSG_FINGER_DETECT_START As Integer = 23
    Private Const PT_GUIMSG_GUI_FINISH As Integer = 24
    Private Const PT_GUIMSG_GUI_FINISH_SUCCEED As Integer = 25
    Private Const PT_GUIMSG_GUI_FINISH_FAIL As Integer = 26
    Private Const PT_GUIMSG_CALIB_START As Integer = 27
    Private Const PT_GUIMSG_TOO_FAST As Integer = 28
    Private Const PT_GUIMSG_TOO_SKEWED As Integer = 29
    Private Const PT_GUIMSG_TOO_SHORT As Integer = 30
    Private Const PT_GUIMSG_TOUCH_SENSOR As Integer = 31
    Private Const PT_GUIMSG_PROCESSING_IMAGE As Integer = 32
    Private Const PT_GUIMSG_SWIPE_IN_PROGRESS As Integer = 33

    ''' <summary>
    ''' The reader's guidance codes arrive as transfer packets: their bytes are the code, high
    ''' byte first.
    ''' </summary>
    Private Sub SFReader_OnEvent(ByVal szEvent As String) Handles MyBase.OnGNetEvent
        Dim iCode As Integer
        Dim szMsg As String
        ' Folds the event bytes into one number, high byte first: {0x00,0x0C} gives 0*256 + 12 =
        ' 12, reported as "Put finger".
        For Each b As Byte In m_oEncode.GetBytes(szEvent)
            iCode = iCode * 256 + b
        Next
        m_iBusy += 1
        Select Case iCode
            Case PT_GUIMSG_GOOD_IMAGE
                szMsg = "Scanned good image"
            Case PT_GUIMSG_NO_FINGER
                szMsg = "No finger detected"
            Case PT_GUIMSG_TOO_LIGHT
                szMsg = "Finger image is too light"
            Case PT_GUIMSG_TOO_DRY
                szMsg = "Finger is too dry"
            Case PT_GUIMSG_TOO_DARK
                szMsg = "Finger image is too dark"
            Case PT_GUIMSG_TOO_HIGH
                szMsg = "Finger is too high"
            Case PT_GUIMSG_TOO_LOW
                szMsg = "Finger is too low"
            Case PT_GUIMSG_TOO_LEFT
                szMsg = "Finger is too left"
            Case PT_GUIMSG_TOO_RIGHT
                szMsg = "Finger is too right"
            Case PT_GUIMSG_TOO_SMALL
                szMsg = "Finger image is too small"
            Case PT_GUIMSG_TOO_STRANGE
                szMsg = "Finger image is too strange"
            Case PT_GUIMSG_BAD_QUALITY
                szMsg = "Finger has bad quality"
            Case PT_GUIMSG_PUT_FINGER
                szMsg = "Put finger"
            Case PT_GUIMSG_PUT_FINGER2
                szMsg = "Put finger 2nd time"
            Case PT_GUIMSG_PUT_FINGER3
                szMsg = "Put finger 3rd time"
            Case PT_GUIMSG_REMOVE_FINGER
                szMsg = "Remove finger"
            Case PT_GUIMSG_CONSOLIDATION_FAIL
                szMsg = "Consolidation failed"
            Case PT_GUIMSG_CONSOLIDATION_SUCCEED
                szMsg = "Consolidation succeed"
            Case PT_GUIMSG_CLEAN_SENSOR
                szMsg = "Clean the sensor"
            Case PT_GUIMSG_KEEP_FINGER
                szMsg = "Keep finger on the sensor"
            Case PT_GUIMSG_START
                szMsg = "Non specific GUI start"
            Case PT_GUIMSG_VERIFY_START
                szMsg = "GUI start for verification"
            Case PT_GUIMSG_ENROLL_START
                szMsg = "GUI start for enrollment"
            Case PT_GUIMSG_FINGER_DETECT_START
                szMsg = "GUI start for finger detection"
            Case PT_GUIMSG_GUI_FINISH
                szMsg = "GUI finished"
            Case PT_GUIMSG_GUI_FINISH_SUCCEED
                szMsg = "GUI finished - bio success"
            Case PT_GUIMSG_GUI_FINISH_FAIL
                szMsg = "GUI finished -bio failure"
            Case PT_GUIMSG_CALIB_START
                szMsg = "GUI start for sensor calibration"
            Case PT_GUIMSG_TOO_FAST
                szMsg = "Finger was swiped too fast"
            Case PT_GUIMSG_TOO_SKEWED
                szMsg = "Finger was too skewed during swipe"
            Case PT_GUIMSG_TOO_SHORT
                szMsg = "Finger swipe was too short"
            Case PT_GUIMSG_TOUCH_SENSOR
                szMsg = "Touch sensor with finger"
            Case PT_GUIMSG_PROCESSING_IMAGE
                szMsg = "Image processing started"
            Case PT_GUIMSG_SWIPE_IN_PROGRESS
                szMsg = "Finger swipe is in progress"
            Case Else
                szMsg = "No Message"
                ' Any unrecognised code is reported as 3 with the text "No Message".
                iCode = &H3
        End Select
        RaiseEvent OnMessage(iCode, szMsg)
        m_iBusy -= 1
    End Sub
    ''' <summary>
    ''' Each time the port reports its transmit buffer empty, query 4 is sent.
    ''' </summary>
    Private Sub SFReader_OnMonitor(ByRef oSender As CYTEREN.IO.ISerialPort,
                                   ByVal iEvent As CYTEREN.IO.ISerialPort.CommMonitorEventConstants,
                                   ByRef bBuffer() As Byte) Handles MyBase.OnMonitor
        If iEvent = CYTEREN.IO.ISerialPort.CommMonitorEventConstants.CN_EV_TXEMPTY Then
            Query(4)
        End If
    End Sub

    Private Sub SFReader_OnPort(ByRef oSender As CYTEREN.IO.ISerialPort,
                                ByVal iEvent As CYTEREN.IO.ISerialPort.CommPortEventConstants,
                                ByVal szPortName As String)

    End Sub

    ''' <summary>
    ''' Holds the three-byte poll reply: state, protocol size and buffer count. The constructor sets
    ''' state 0xFF (POLLING_NG), so a reply never filled in reads as failed.
    ''' </summary>
    Public Class PollingReply
        Private bReplyData() As Byte
        Public Property ReplyData() As Byte()
            Get
                ReplyData = bReplyData
            End Get
            Set(ByVal Value() As Byte)
                ' Only a three-byte value is accepted, and it is copied into this object's own
                ' array rather than kept by reference. Nothing or any other length leaves the
                ' current contents in place.
                If Not (Value Is Nothing) Then
                    If Value.Length = bReplyData.Length Then
                        Array.Copy(Value, bReplyData, bReplyData.Length)
                    End If
                End If
            End Set
        End Property

        Public ReadOnly Property ReaderState() As StateEnum
            Get
                Return bReplyData(0)
            End Get
        End Property

        Public ReadOnly Property ProtocolSize() As Byte
            Get
                Return bReplyData(1)
            End Get
        End Property

        Public ReadOnly Property BufferCount() As Byte
            Get
                Return bReplyData(2)
            End Get
        End Property

        ''' <summary>
        ''' Only ACT_NORMAL prints "Normal"; every other state, including POLLING_NG, prints "Busy".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sztmp As String = ""
            Select Case ReaderState
                Case StateEnum.ACT_NORMAL
                    sztmp = "Normal"
                Case Else
                    sztmp = "Busy"
            End Select
            Return sztmp

        End Function
        Public Enum StateEnum As Byte
            ACT_ENROLL_ADD = &H50
            ACT_ENROLL_DEL = &H51
            ACT_LAST_RESULT = &HA
            ACT_NORMAL = &H0
            ACT_READ_CARD = &H1
            ACT_VERIFY_FINGER = &H5
            ACT_IDENTIFY_FINGER = &H6
            ACT_OUTPUT = &H7
            ACT_WAIT_EXT_LED = &H8
            ACT_ADD_FINGER = &HA0
            ACT_DEL_FINGER = &HD0
            ACT_MANAGER_ADD_USER = &H14
            ACT_MANAGER_DEL_USER = &H15
            ACT_PASS = &HE0
            ACT_ERROR = &HE1
            ACT_END_OF_ACTION = &HF0
            POLLING_NG = &HFF
        End Enum

        Public Sub New()
            ReDim bReplyData(2)
            bReplyData(0) = &HFF
        End Sub
    End Class

    ''' <summary>
    ''' Older-layout user record: finger number, length byte, then up to fourteen data bytes. The
    ''' bLength field is set separately and is not updated by the bUserData setter.
    ''' </summary>
    Public Class SF500_USERDATA
        Public bFingerNO As Byte
        Public bLength As Byte
        Private m_bUserData(13) As Byte
        Public Property bUserData() As Byte()
            Get
                Return m_bUserData
            End Get
            Set(ByVal Value() As Byte)
                m_bUserData = Nothing
                Dim iLen As Integer = Value.Length
                If iLen > 14 Then
                    iLen = 14
                End If
                ReDim m_bUserData(iLen - 1)
                Array.Copy(Value, 0, m_bUserData, 0, iLen)
            End Set
        End Property
        ''' <summary>
        ''' Serialised as finger number, length, then every buffered data byte. The default record
        ''' is 16 bytes, and a two-byte user gives 4.
        ''' </summary>
        Public Property Datas() As Byte()
            Get
                Dim bTmp(m_bUserData.Length + 1) As Byte
                bTmp(0) = bFingerNO
                bTmp(1) = bLength
                Array.Copy(m_bUserData, 0, bTmp, 2, m_bUserData.Length)
                Return bTmp
            End Get
            Set(ByVal Value() As Byte)
                Dim i As Integer
                If Value.Length > 2 Then
                    bFingerNO = Value(0)
                    bLength = Value(1)
                    i = Value.Length - 2
                    Dim btmp(i - 1) As Byte
                    Array.Copy(Value, 2, btmp, 0, i)
                    bUserData = btmp
                End If


            End Set
        End Property

    End Class

    ''' <summary>
    ''' Prefixes an older-layout record with a two-byte FID, high byte first, the form SetUserData
    ''' sends.
    ''' </summary>
    Public Class SF500_FULL_USERDATA
        Public iFID As Integer
        Public tUserData As New SF500_USERDATA

        Public Property Datas() As Byte()
            Get
                Dim btmp() As Byte
                btmp = tUserData.Datas
                Dim bRes(btmp.Length + 1) As Byte
                Array.Copy(BitConverter.GetBytes(iFID), 0, bRes, 0, 2)
                Array.Reverse(bRes, 0, 2)
                Array.Copy(tUserData.Datas, 0, bRes, 2, btmp.Length)
                Return bRes
            End Get
            Set(ByVal Value() As Byte)
                Dim bTmp(3) As Byte
                Dim bUserdata(Value.Length - 3) As Byte
                Array.Copy(Value, 0, bTmp, 0, 2)
                iFID = BitConverter.ToInt32(bTmp, 0)
                Array.Copy(Value, 2, bUserdata, 0, Value.Length - 2)
                tUserData.Datas = bUserdata
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Reader limits as four 16-bit little-endian fields in eight bytes. {0x20,0x4E} as the first
    ''' pair reads as 0x4E20, a 20000 ms timeout.
    ''' </summary>
    Public Class SF500_INFO
        Public iBIO_Timeout, iMax_Template_Size As Integer
        Public iMax_Template_Card, iMax_Template_Reader As Integer

        Public Property Datas() As Byte()
            Get
                Dim btmp(7) As Byte
                Array.Copy(BitConverter.GetBytes(iBIO_Timeout), 0, btmp, 0, 2)
                Array.Copy(BitConverter.GetBytes(iMax_Template_Size), 0, btmp, 2, 2)
                Array.Copy(BitConverter.GetBytes(iMax_Template_Card), 0, btmp, 4, 2)
                Array.Copy(BitConverter.GetBytes(iMax_Template_Reader), 0, btmp, 6, 2)
                Return btmp
            End Get
            Set(ByVal Value() As Byte)

                ' Each pair is copied into a zeroed five-byte buffer so ToInt32 yields 0 to 65535.
                ' Any length other than 8 leaves the fields unchanged.
                Dim bTmp(4) As Byte
                If Value.Length = 8 Then
                    Array.Copy(Value, 0, bTmp, 0, 2)
                    iBIO_Timeout = BitConverter.ToInt32(bTmp, 0)
                    Array.Copy(Value, 2, bTmp, 0, 2)
                    iMax_Template_Size = BitConverter.ToInt32(bTmp, 0)
                    Array.Copy(Value, 4, bTmp, 0, 2)
                    iMax_Template_Card = BitConverter.ToInt32(bTmp, 0)
                    Array.Copy(Value, 6, bTmp, 0, 2)
                    iMax_Template_Reader = BitConverter.ToInt32(bTmp, 0)
                End If
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Newer-layout 32-byte record: bytes 0 to 3 hold the length as a little-endian Int32, 4 to 15
    ''' the user data, 16 to 30 the name, and byte 31 stays zero. A length of 2 is written as 02 00
    ''' 00 00.
    ''' </summary>
    Public Class SF600_NET_USERDATA
        Public bLength As Integer

        Public Const DATA_LENGTH As Integer = 32

        Private m_bUserData() As Byte
        Public Property bUserData() As Byte()
            Get
                Return m_bUserData
            End Get
            Set(ByVal Value() As Byte)
                ' Always produces twelve bytes: shorter input is zero-padded and longer input is
                ' cut, so Datas keeps a fixed size.
                m_bUserData = Nothing
                ReDim m_bUserData(11)
                Dim iLen As Integer = Value.Length
                If iLen > m_bUserData.Length Then
                    iLen = m_bUserData.Length
                End If
                Array.Copy(Value, 0, m_bUserData, 0, iLen)
            End Set
        End Property

        ''' <summary>
        ''' The setter encodes the name as ASCII, so characters outside ASCII become '?', and then
        ''' stores it cut or zero-padded to fifteen bytes. The getter turns all fifteen bytes back
        ''' into text, so a short name comes back with trailing NUL characters.
        ''' </summary>
        Public Property UserNameStr() As String
            Get
                Dim szTmp() As Byte
                Dim aFrom As System.Text.Encoding = System.Text.Encoding.UTF8
                Dim aTo As System.Text.Encoding = System.Text.Encoding.ASCII
                szTmp = System.Text.Encoding.Convert(aFrom, aTo, m_bUserName)
                Return aTo.GetString(szTmp)
            End Get
            Set(ByVal Value As String)
                Dim aFrom As System.Text.Encoding = System.Text.Encoding.ASCII
                Dim aTo As System.Text.Encoding = System.Text.Encoding.UTF8
                Dim szTmp() As Byte
                Dim bRet() As Byte
                szTmp = aFrom.GetBytes(Value)
                bRet = System.Text.Encoding.Convert(aFrom, aTo, szTmp)

                m_bUserName = Nothing
                ReDim m_bUserName(14)
                Dim iLen As Integer = bRet.Length()
                If iLen > m_bUserName.Length Then
                    iLen = m_bUserName.Length
                End If
                Array.Copy(bRet, 0, m_bUserName, 0, iLen)
            End Set
        End Property

        Private m_bUserName() As Byte
        Public Property bUserName() As Byte()
            Get
                Return m_bUserName
            End Get
            Set(ByVal Value() As Byte)
                m_bUserName = Nothing
                ReDim m_bUserName(14)
                Dim iLen As Integer = Value.Length
                If iLen > m_bUserName.Length Then
                    iLen = m_bUserName.Length
                End If
                Array.Copy(Value, 0, m_bUserName, 0, iLen)
            End Set
        End Property

        Public Property Datas() As Byte()
            Get

                Dim bRet(DATA_LENGTH - 1) As Byte
                Dim bLen(3) As Byte
                bLen = BitConverter.GetBytes(bLength)
                Array.Copy(bLen, 0, bRet, 0, 4)
                Array.Copy(m_bUserData, 0, bRet, 4, m_bUserData.Length)
                Array.Copy(m_bUserName, 0, bRet, 16, m_bUserName.Length)
                Return bRet
            End Get
            Set(ByVal Value() As Byte)
                ' Only a block of exactly 32 bytes is taken, and its data and name sections are
                ' copied into the existing fixed-size buffers.
                If Value.Length = DATA_LENGTH Then
                    bLength = BitConverter.ToInt32(Value, 0)
                    Array.Copy(Value, 4, m_bUserData, 0, m_bUserData.Length)
                    Array.Copy(Value, 16, m_bUserName, 0, m_bUserName.Length)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sizes both buffers up front so Datas can be read even before any data or name is
        ''' assigned.
        ''' </summary>
        Public Sub New()
            ReDim m_bUserData(11)
            ReDim m_bUserName(14)
        End Sub

    End Class
End Class
