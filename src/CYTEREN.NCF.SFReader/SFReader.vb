' Drives a fingerprint reader or programmer unit over a serial port through the GNetPlusProtocol
' base class, whose Query, GetRegister, SetRegister and GetReplyValue calls carry each command
' code and payload. AutoScan must find the unit first: it builds a list of candidate COM ports,
' checkPort opens each one and identifies the unit from its version string, and m_bGetSF500Info
' then loads the biometric timeout and template limits that later calls rely on. The enroll,
' verify, identify, read, store, delete and user-data calls count themselves in the shared m_iBusy
' counter and reset m_bCancel. Most of them switch the unit out of auto mode first, and the long
' ones swap GNetTimeout to the biometric timeout. Templates travel as byte arrays that begin with
' a 4-byte size, and status and progress codes from the base class are turned into text and raised
' as OnResult and OnMessage.
Imports System
Imports System.BitConverter
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class SFReader
    Inherits GNetPlusProtocol

    ''' <summary>
    ''' Remembered by each successful FindFID so FindNextFID can repeat the same search.
    ''' bLastUserData holds the caller's array itself, not a copy, so changing that array afterwards
    ''' changes the next search.
    ''' </summary>
    Private bLastFNO As Integer
    Private bLastUserData As Byte()

#Region " Internal constant variables "

    ''' <summary>
    ''' Defaults in force until m_bGetSF500Info reads the unit's own values: the biometric timeout
    ''' swapped into GNetTimeout around long queries, and the largest template size accepted by the
    ''' buffer size checks.
    ''' </summary>
    Private Const DEFAULT_MAX_ENROLL_TIMEOUT As Long = 17000
    Private Const DEFAULT_MAX_FINGERPRINT_SIZE As Long = 512

    ' Generic PerfectTrust constants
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

    ' Return codes for TFM message FunctionFailed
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

    ' Return codes for TFM message GUIMessage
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

#End Region

    ''' <summary>
    ''' A counter rather than a flag: each operation adds 1 on entry and subtracts 1 on exit, and
    ''' FireOnResult and the GNetPlus handler also count while raising their events, so a handler
    ''' that calls IsBusy sees True.
    ''' </summary>
    Private m_iBusy As Integer

    ''' <summary>
    ''' Set by SF500Cancel and cleared at the start of each operation; only the Delete retry loop
    ''' and the AutoScan port loop read it, to stop early.
    ''' </summary>
    Private m_bCancel As Boolean

    Private m_szBaudrate As String
    Private m_iMachineModal As ReaderModal
    Private m_iMachineType As MachineTypeConstants
    Private m_iModalNo As ModalNo

    ''' <summary>
    ''' Cached auto-mode state, so AutoMode sends a command only when the state changes. OnComm and
    ''' OnPort set it True on port detect or open, which forces the next AutoMode(False) to send;
    ''' m_bAlwaysAutoMode, set by AutoScan, forces one send regardless of the cache.
    ''' </summary>
    Private m_bAutoMode As Boolean
    Private m_bAlwaysAutoMode As Boolean
    ''' <summary>
    ''' Last ports used for a reader and for a programmer. They are loaded from the registry in the
    ''' constructor and updated by a successful AutoScan, which tries them before enumerated ports,
    ''' but only when they begin with COM.
    ''' </summary>
    Private m_szLastCommPort As String
    Private m_szLastPCommPort As String

    ''' <summary>
    ''' Picks the port class by platform. CreateSubKey makes the settings key under the current user
    ''' if it is absent, and a missing value falls back to COM1. The limits set here stay in force
    ''' until AutoScan reads the real ones from the unit.
    ''' </summary>
    Public Sub New()
        If Environment.OSVersion.Platform = PlatformID.WinCE Then
            m_oCommPort = New CECommPort
        Else
            m_oCommPort = New WinCommPort
        End If

        Dim oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\VB and VBA Program Settings\SmaFinger\SF500x")
        m_szLastCommPort = oKey.GetValue("LastCommPort", "COM1").ToString
        m_szLastPCommPort = oKey.GetValue("LastPCommPort", "COM1").ToString
        oKey.Close()

        Me.setCommPort(m_oCommPort)
        GNetTimeout = 5000
        m_lBIOTimeout = DEFAULT_MAX_ENROLL_TIMEOUT
        m_lMax_Template_Size = DEFAULT_MAX_FINGERPRINT_SIZE
        m_lMax_Template_Card = 2
        m_lMax_Template_Reader = 10
        m_iMachineType = MachineTypeConstants.Programer
    End Sub

    Public ReadOnly Property CommPort() As clsCommPort
        Get
            Return m_oCommPort
        End Get
    End Property

    Public ReadOnly Property Baudrate() As String
        Get
            Return m_szBaudrate
        End Get
    End Property

    ''' <summary>
    ''' Returns a reply object even on failure; its state then stays at the 0xFF default, which
    ''' ToString reports as Busy.
    ''' </summary>
    Public Function PollingEx(Optional ByVal iAddr As Integer = 0) As PollingReply
        Dim oPollingReply As New PollingReply
        Call Me.Polling(oPollingReply, iAddr)
        Return oPollingReply
    End Function

    ''' <summary>
    ''' The reply is stored only on success, and the ReplyData setter ignores arrays that are not
    ''' exactly 3 bytes, so a short or long reply leaves the 0xFF default in place.
    ''' </summary>
    Public Overloads Function Polling(ByRef oPollingReply As PollingReply, Optional ByVal iAddr As Integer = 0) As Boolean
        Dim bReplyData As Byte() = Nothing
        Dim bRes As Boolean = Me.Polling(bReplyData, iAddr)
        If bRes Then oPollingReply.ReplyData = bReplyData
        Return bRes
    End Function

    ''' <summary>
    ''' A successful poll with fewer than 3 reply bytes still returns False and leaves the three
    ''' ByRef arguments untouched.
    ''' </summary>
    Public Overloads Function Polling(ByRef bState As Byte, ByRef bProtocolSize As Byte, ByRef bBufferCount As Byte, Optional ByVal iAddr As Integer = 0) As Boolean
        Dim bReplyData As Byte() = Nothing
        Dim bRes As Boolean = Me.Polling(bReplyData, iAddr)
        If bRes Then
            bRes = False
            If bReplyData IsNot Nothing Then
                If bReplyData.Length >= 3 Then
                    bState = bReplyData(0)
                    bProtocolSize = bReplyData(1)
                    bBufferCount = bReplyData(2)
                    bRes = True
                End If
            End If
        End If
        Return bRes
    End Function

    ''' <summary>
    ''' OnMessage carries progress codes from the GNetPlus handlers; OnResult carries status from
    ''' FireOnResult and the outcome of AutoScan.
    ''' </summary>
    Public Event OnMessage(ByVal dwMessage As Long, ByVal szMessage As String)
    Public Event OnResult(ByVal szSource As String, ByVal iResult As Integer, ByVal szResult As String)

    ''' <summary>
    ''' The raw code &amp;H80000002 is checked first because as an Integer it is negative and would
    ''' otherwise reach TranslateResultMsg as an unknown error. It is reported as PT_STATUS_TIMEOUT
    ''' with the base class's own text. Other negative codes use the local table, positive codes use
    ''' the base text, and zero becomes Success.
    ''' </summary>
    Private Sub FireOnResult(ByVal szSource As String)
        Dim iRawRes As Integer, iRes As Integer
        Dim szMsg As String = ""

        m_iBusy += 1
        iRawRes = Me.GNetErrorCode()
        If iRawRes = &H80000002 Then
            iRes = PT_STATUS_TIMEOUT
            szMsg = Me.GNetErrorCodeStr
        Else
            iRes = iRawRes
            If iRes < 0 Then
                szMsg = Me.TranslateResultMsg(iRes)
            ElseIf iRes > 0 Then
                szMsg = Me.GNetErrorCodeStr
            End If
        End If
        If iRawRes = 0 Then
            szMsg = "Success"
        End If
        RaiseEvent OnResult(szSource, iRes, szMsg)
        m_iBusy -= 1
    End Sub

    ''' <summary>
    ''' A detect event marks auto mode as on, so the next AutoMode(False) really sends the switch.
    ''' When CTS is held high and the unit type is programmer, the port is closed.
    ''' </summary>
    Private Sub SFReader_OnComm() Handles MyBase.OnComm
        Dim oCommPort As clsCommPort

        oCommPort = Me.m_oCommPort
        If oCommPort.CommEvent = ICommunicationPort.CommEventConstants.cpCommDetect Then
            m_bAutoMode = True
            If oCommPort.CTSHolding And (m_iMachineType = MachineTypeConstants.Programer) Then
                oCommPort.PortOpen = False
            End If
        End If
    End Sub

    Private Sub SFReader_OnPort(ByVal iAction As ICommunicationPort.CommPortEventConstants, ByVal CommPort As Short) Handles MyBase.OnPort
        If iAction = ICommunicationPort.CommPortEventConstants.cpEndOpen Then
            m_bAutoMode = True
        End If
    End Sub

    ''' <summary>
    ''' Turns a textual event into the numeric code the OnGNetPlus path uses. The encoded bytes are
    ''' right-aligned in 8 bytes and reversed, so they read as a big-endian number: a single byte 05
    ''' becomes 00 … 05, reversed to 05 00 …, which ToInt64 reads as 5 on a little-endian host. More
    ''' than 8 bytes makes the copy offset negative and throws.
    ''' </summary>
    Private Sub SFReader_OnGNetEvent(ByVal szEvent As String) Handles MyBase.OnGNetEvent
        Dim bEvent(7) As Byte
        Dim bBuf() As Byte

        bBuf = m_oEncode.GetBytes(szEvent)
        Array.Copy(bBuf, 0, bEvent, 8 - bBuf.Length, bBuf.Length)
        Array.Reverse(bEvent)
        Call Me.SFReader_OnGNetPlus(BitConverter.ToInt64(bEvent, 0))
    End Sub

    ''' <summary>
    ''' Any code outside the table is raised as code 3 with the text No Message, so listeners never
    ''' see the unknown value itself.
    ''' </summary>
    Private Sub SFReader_OnGNetPlus(ByVal lEvent As Long) Handles MyBase.OnGNetPlus
        Dim szMessage As String

        m_iBusy += 1
        Select Case lEvent
            Case PT_GUIMSG_GOOD_IMAGE : szMessage = "Scanned good image"
            Case PT_GUIMSG_NO_FINGER : szMessage = "No finger detected"
            Case PT_GUIMSG_TOO_LIGHT : szMessage = "Finger image is too light"
            Case PT_GUIMSG_TOO_DRY : szMessage = "Finger is too dry"
            Case PT_GUIMSG_TOO_DARK : szMessage = "Finger image is too dark"
            Case PT_GUIMSG_TOO_HIGH : szMessage = "Finger is too high"
            Case PT_GUIMSG_TOO_LOW : szMessage = "Finger is too low"
            Case PT_GUIMSG_TOO_LEFT : szMessage = "Finger is too left"
            Case PT_GUIMSG_TOO_RIGHT : szMessage = "Finger is too right"
            Case PT_GUIMSG_TOO_SMALL : szMessage = "Finger image is too small"
            Case PT_GUIMSG_TOO_STRANGE : szMessage = "Finger image is too strange"
            Case PT_GUIMSG_BAD_QUALITY : szMessage = "Finger has bad quality"
            Case PT_GUIMSG_PUT_FINGER : szMessage = "Put finger"
            Case PT_GUIMSG_PUT_FINGER2 : szMessage = "Put finger 2nd time"
            Case PT_GUIMSG_PUT_FINGER3 : szMessage = "Put finger 3rd time"
            Case PT_GUIMSG_REMOVE_FINGER : szMessage = "Remove finger"
            Case PT_GUIMSG_CONSOLIDATION_FAIL : szMessage = "Consolidation failed"
            Case PT_GUIMSG_CONSOLIDATION_SUCCEED : szMessage = "Consolidation succeed"
            Case PT_GUIMSG_CLEAN_SENSOR : szMessage = "Clean the sensor"
            Case PT_GUIMSG_KEEP_FINGER : szMessage = "Keep finger on the sensor"
            Case PT_GUIMSG_START : szMessage = "Non specific GUI start"
            Case PT_GUIMSG_VERIFY_START : szMessage = "GUI start for verification"
            Case PT_GUIMSG_ENROLL_START : szMessage = "GUI start for enrollment"
            Case PT_GUIMSG_FINGER_DETECT_START : szMessage = "GUI start for finger detection"
            Case PT_GUIMSG_GUI_FINISH : szMessage = "GUI finished"
            Case PT_GUIMSG_GUI_FINISH_SUCCEED : szMessage = "GUI finished - bio success"
            Case PT_GUIMSG_GUI_FINISH_FAIL : szMessage = "GUI finished -bio failure"
            Case PT_GUIMSG_CALIB_START : szMessage = "GUI start for sensor calibration"
            Case PT_GUIMSG_TOO_FAST : szMessage = "Finger was swiped too fast"
            Case PT_GUIMSG_TOO_SKEWED : szMessage = "Finger was too skewed during swipe"
            Case PT_GUIMSG_TOO_SHORT : szMessage = "Finger swipe was too short"
            Case PT_GUIMSG_TOUCH_SENSOR : szMessage = "Touch sensor with finger"
            Case PT_GUIMSG_PROCESSING_IMAGE : szMessage = "Image processing started"
            Case PT_GUIMSG_SWIPE_IN_PROGRESS : szMessage = "Finger swipe is in progress"
            Case Else
                szMessage = "No Message"
                lEvent = 3
        End Select
        RaiseEvent OnMessage(lEvent, szMessage)
        m_iBusy -= 1
    End Sub

    ''' <summary>
    ''' Anything not in the table is shown in hex and decimal; -1 gives Unknown Error: 0xFFFFFFFF
    ''' (-1).
    ''' </summary>
    Private Function TranslateResultMsg(ByVal iResult As Integer) As String
        Dim szMsg As String = ""
        Select Case iResult
            'Generic PerfectTrust Return codes
            Case PT_STATUS_OK : szMsg = "Function successful"
            Case PT_STATUS_GENERAL_ERROR : szMsg = "General Error"
            Case PT_STATUS_API_NOT_INIT : szMsg = "PerfectTrust API wasn't initialized"
            Case PT_STATUS_API_ALREADY_INITIALIZED : szMsg = "PerfectTrust API has been already initialized"
            Case PT_STATUS_INVALID_PARAMETER : szMsg = "Invalid parameter error"
            Case PT_STATUS_INVALID_HANDLE : szMsg = "Invalid handle error"
            Case PT_STATUS_NOT_ENOUGH_MEMORY : szMsg = "Not enough memory to process given operation"
            Case PT_STATUS_MALLOC_FAILED : szMsg = "Failure of extern memory allocation function"
            Case PT_STATUS_DATA_TOO_LARGE : szMsg = "Passed data are too large"
            Case PT_STATUS_NOT_ENOUGH_PERMANENT_MEMORY : szMsg = "Not enough permanent memory to store data"
            Case PT_STATUS_MORE_DATA : szMsg = "There is more data to return than the supplied buffer can contain"

            'Return codes for TFM message FunctionFailed
            Case PT_STATUS_FUNCTION_FAILED : szMsg = "Function failed"
            Case PT_STATUS_INVALID_INPUT_BIR_FORM : szMsg = "Invalid form of PT_INPUT_BIR structure"
            Case PT_STATUS_WRONG_RESPONSE : szMsg = "TFM has returned wrong or unexpected response"
            Case PT_STATUS_NOT_ENOUGH_TFM_MEMORY : szMsg = "Not enough memory on TFM to process given operation"
            Case PT_STATUS_ALREADY_OPENED : szMsg = "Connection is already opened"
            Case PT_STATUS_CANNOT_CONNECT : szMsg = "Cannot connect to TFM"
            Case PT_STATUS_TIMEOUT : szMsg = "Timeout elapsed"
            Case PT_STATUS_BAD_BIO_TEMPLATE : szMsg = "Bad biometric template"
            Case PT_STATUS_SLOT_NOT_FOUND : szMsg = "Requested slot was not found"
            Case PT_STATUS_ANTISPOOFING_EXPORT : szMsg = "Attempt to export antispoofing info from TFM"
            Case PT_STATUS_ANTISPOOFING_IMPORT : szMsg = "Attempt to import antispoofing info to TFM"
            Case PT_STATUS_ACCESS_DENIED : szMsg = "Access to operation is denied"

            Case PT_STATUS_NO_TEMPLATE : szMsg = "No template was captured in current session"
            Case PT_STATUS_BIOMETRIC_TIMEOUT : szMsg = "Timeout for biometric operation has expired"
            Case PT_STATUS_CONSOLIDATION_FAILED : szMsg = "Failure of template consolidation"
            Case PT_STATUS_BIO_OPERATION_CANCELED : szMsg = "Biometric operation canceled"
            Case PT_STATUS_AUTHENTIFICATION_FAILED : szMsg = "Authentification failed"
            Case PT_STATUS_UNKNOWN_COMMAND : szMsg = "Unknown command"
            Case PT_STATUS_GOING_TO_SLEEP : szMsg = "Power off attempt failed"
            Case PT_STATUS_NOT_IMPLEMENTED : szMsg = "Function or service is not implemented"
            Case PT_STATUS_COMM_ERROR : szMsg = "General communication error"
            Case PT_STATUS_SESSION_TERMINATED : szMsg = "Session was terminated"
            Case PT_STATUS_TOUCH_CHIP_ERROR : szMsg = "Touch chip error occured"
            Case PT_STATUS_I2C_EEPROM_ERROR : szMsg = "I2C EEPROM error occured"
            Case PT_STATUS_INVALID_PURPOSE : szMsg = " Purpose parameter =or BIR's purpose is invalid for given operation"
            Case PT_STATUS_SWIPE_TOO_BAD : szMsg = " Finger swipe is too bad for image rePublic Construction"
            Case PT_STATUS_NOT_SUPPORTED : szMsg = " Value of parameter is not supported"

            Case PT_STATUS_CALIBRATION_FAILED : szMsg = " Calibration failed"
            Case PT_STATUS_ANTISPOOFING_NOT_CAPTURED : szMsg = " Antispoofing data were not captured"
            Case PT_STATUS_LATCHUP_DETECTED : szMsg = " Sensor latch-up event detected"
            Case PT_STATUS_DIAGNOSTICS_FAILED : szMsg = " Diagnostics failed"

            Case Else : szMsg = "Unknown Error: 0x" & Hex(iResult) & " (" & iResult & ")"
        End Select
        Return szMsg
    End Function

    ''' <summary>
    ''' Sends command &amp;H18 with the count byte, the time byte and dwFreq split high byte then
    ''' low byte. For 2000, Int(2000/256) is 7 and 2000 And 255 is 208, so the bytes are 07 D0. Only
    ''' the low 16 bits of dwFreq are sent.
    ''' </summary>
    Public Function Buzzer(ByVal bCount As Byte, ByVal bTime100MS As Byte, ByVal dwFreq As Long) As Boolean
        Dim bParam(3) As Byte
        Dim bBuzzer As Boolean

        bParam(0) = bCount
        bParam(1) = bTime100MS
        bParam(2) = CType(Int(dwFreq / 256) And 255, Byte)
        bParam(3) = CType(dwFreq And 255, Byte)
        bBuzzer = Me.Query(&H18, bParam, -1, 0)

        Return bBuzzer
    End Function

    ''' <summary>
    ''' Sends &amp;HA0 only after AutoMode(False) succeeds. The parameter byte is 0 when bStoreTemp
    ''' is True and 1 otherwise. With bStoreTemp the FID comes from the reply. Otherwise the size is
    ''' read from register &amp;H800 and the template from &amp;H804 into a buffer holding a 4-byte
    ''' size prefix followed by the template. A 400-byte template gives 404 bytes starting 90 01 00
    ''' 00 on a little-endian host, and iFID is then set to -1 even if the reads failed.
    ''' </summary>
    Public Function EnrollFinger(ByRef iFID As Integer, ByRef bFingerBuffer() As Byte, Optional ByVal bStoreTemp As Boolean = False) As Boolean
        Dim bEnroll As Boolean
        Dim iFSize As Integer

        m_iBusy += 1
        m_bCancel = False

        bEnroll = Me.AutoMode(False)
        If bEnroll Then
            Dim iTimeout As Long

            ' The biometric timeout replaces GNetTimeout only for this query and is restored right
            ' after, so later ordinary commands keep the short timeout.
            iTimeout = GNetTimeout
            GNetTimeout = CType(m_lBIOTimeout, Integer)
            bEnroll = Me.Query(&HA0, CType(IIf(bStoreTemp, 0, 1), Byte))
            GNetTimeout = iTimeout
        End If
        If bEnroll Then
            If bStoreTemp Then
                Me.GetReplyValue(iFID)
            Else
                bEnroll = Me.GetRegister(&H800, iFSize)
                If bEnroll Then
                    ' Sizes of 20 or less or above MaxTemplateSize count as failure.
                    If iFSize > 20 And iFSize <= m_lMax_Template_Size Then
                        ' Upper bound iFSize+3 gives iFSize+4 bytes: the size prefix plus the
                        ' template, which GetRegister fills from offset 4.
                        ReDim bFingerBuffer(iFSize - 1 + 4)
                        Array.Copy(BitConverter.GetBytes(iFSize), bFingerBuffer, 4)
                        bEnroll = Me.GetRegister(&H804, bFingerBuffer, iFSize, 4)
                    Else
                        bEnroll = False
                    End If
                End If
                iFID = -1
            End If
        End If

        m_iBusy -= 1
        Return bEnroll
    End Function

    ''' <summary>
    ''' Only the low 16 bits of iFID are sent on a little-endian host, so FIDs above 65535 wrap. The
    ''' AutoMode result is not checked; the query is sent either way.
    ''' </summary>
    Public Function VerifyFinger(ByVal iFID As Integer) As Boolean
        Dim bVerify As Boolean
        Dim iTimeout As Long

        m_iBusy += 1
        m_bCancel = False

        Call Me.AutoMode(False)

        iTimeout = GNetTimeout
        GNetTimeout = CType(m_lBIOTimeout, Integer)
        ' The FID goes high byte first (5 becomes 00 05), as ReadFinger, GetUserData and Delete
        ' send it.
        Dim bFID(1) As Byte
        Array.Copy(BitConverter.GetBytes(iFID), bFID, 2)
        Array.Reverse(bFID)
        bVerify = Me.Query(&HA1, bFID, 2, 0)
        GNetTimeout = iTimeout

        m_iBusy -= 1
        Return bVerify
    End Function

    ''' <summary>
    ''' Accepts 21 to MaxTemplateSize+4 bytes, the size-prefixed layout EnrollFinger and ReadFinger
    ''' produce. The whole buffer, prefix included, is written from register &amp;H800, mirroring
    ''' how the size and template are read from &amp;H800 and &amp;H804. The query then passes FID
    ''' 0xFFFF (FF FF in either byte order) in place of a stored FID. Any other length returns False
    ''' without contacting the unit.
    ''' </summary>
    Public Function VerifyFinger(ByRef bFingerBuffer() As Byte) As Boolean
        Dim bVerify As Boolean

        m_iBusy += 1
        m_bCancel = False

        bVerify = False
        Select Case bFingerBuffer.Length
            Case 21 To m_lMax_Template_Size + 4
                Call Me.AutoMode(False)
                bVerify = Me.SetRegister(&H800, bFingerBuffer, bFingerBuffer.Length, 0)
                If bVerify Then
                    Dim iTimeout As Long

                    iTimeout = GNetTimeout
                    GNetTimeout = CType(m_lBIOTimeout, Integer)
                    bVerify = Me.Query(&HA1, BitConverter.GetBytes(CUShort(&HFFFF)), 2, 0)
                    GNetTimeout = iTimeout
                End If
        End Select

        m_iBusy -= 1
        Return bVerify
    End Function

    ''' <summary>
    ''' Returns the matched FID, or -1 when the query fails. The parameter byte is 1 when
    ''' bByBIRBuffer is True and 0 otherwise. The AutoMode result does not stop the query.
    ''' </summary>
    Public Function Identify(ByVal bByBIRBuffer As Boolean) As Integer
        Dim bIdentified As Boolean, iFID As Integer

        m_iBusy += 1
        m_bCancel = False

        iFID = -1
        Call Me.AutoMode(False)

        Dim iTimeout As Long
        iTimeout = GNetTimeout
        GNetTimeout = CType(m_lBIOTimeout, Integer)
        bIdentified = Me.Query(&HA2, CType(IIf(bByBIRBuffer, 1, 0), Byte))
        GNetTimeout = iTimeout

        If bIdentified Then Me.GetReplyValue(iFID)

        m_iBusy -= 1
        Return iFID
    End Function

    ''' <summary>
    ''' An entry matching this finger number and user data is deleted and the new template
    ''' stored with that user data. User data is written only when the store gave a FID (0 is a
    ''' failed store). If Delete fails, the old FID is returned.
    ''' </summary>
    Public Function AppendFinger(ByRef bFingerBuffer() As Byte, ByVal bFingerNO As Byte, ByRef bUserData() As Byte) As Integer
        Dim iFID As Integer

        ' FindFID returns -1 both for no match and for user data outside 1 to 14 bytes, so both
        ' cases fall through to a plain store.
        iFID = Me.FindFID(bFingerNO, bUserData)
        If iFID >= 0 Then
            If Me.Delete(iFID) Then
                iFID = Me.StoreFinger(bFingerBuffer)
                If iFID > 0 Then Me.SetUserData(iFID, bFingerNO, bUserData)
            End If
        Else
            iFID = Me.StoreFinger(bFingerBuffer)
            If iFID > 0 Then Me.SetUserData(iFID, bFingerNO, bUserData)
        End If
        Return iFID
    End Function

    ''' <summary>
    ''' Sends &amp;HA4 with the FID high byte first, then reads the template back as EnrollFinger
    ''' does: size from &amp;H800, template from &amp;H804 behind a 4-byte size prefix. Sizes of 20
    ''' or less or above MaxTemplateSize return False and leave bFingerBuffer as it was passed in.
    ''' </summary>
    Public Function ReadFinger(ByVal iFID As Integer, ByRef bFingerBuffer() As Byte) As Boolean
        Dim bRead As Boolean, iFSize As Integer, bTemp(1) As Byte

        m_iBusy += 1
        m_bCancel = False

        Call Me.AutoMode(False)

        Array.Copy(BitConverter.GetBytes(iFID), bTemp, 2)
        Array.Reverse(bTemp)
        bRead = Me.Query(&HA4, bTemp, 2, 0)
        If bRead Then bRead = Me.GetRegister(&H800, iFSize)
        If bRead Then
            If iFSize > 20 And iFSize <= m_lMax_Template_Size Then
                ReDim bFingerBuffer(iFSize - 1 + 4)
                Array.Copy(BitConverter.GetBytes(iFSize), bFingerBuffer, 4)
                bRead = Me.GetRegister(&H804, bFingerBuffer, iFSize, 4)
            Else
                bRead = False
            End If
        End If

        m_iBusy -= 1
        Return bRead
    End Function

    ''' <summary>
    ''' Writes the buffer from register &amp;H800 and sends &amp;HA3; the new FID comes from the
    ''' reply. iFID stays 0 when the length is outside 21 to MaxTemplateSize+4 or the write or store
    ''' query fails, which is why AppendFinger treats 0 as a failed store.
    ''' </summary>
    Public Function StoreFinger(ByRef bFingerBuffer() As Byte) As Integer
        Dim bWrite As Boolean, iFID As Integer

        m_iBusy += 1
        m_bCancel = False

        Select Case bFingerBuffer.Length
            Case 21 To m_lMax_Template_Size + 4
                Call Me.AutoMode(False)
                bWrite = Me.SetRegister(&H800, bFingerBuffer, bFingerBuffer.Length, 0)
                If bWrite Then bWrite = Me.Query(&HA3)
                If bWrite Then Me.GetReplyValue(iFID)
        End Select

        m_iBusy -= 1
        Return iFID
    End Function

    ''' <summary>
    ''' Sends &amp;HD0 with the FID high byte first, the finger number plus one, the length and the
    ''' data, iLength+4 bytes in all. FID 5, finger 0 and data AA BB give 00 05 01 02 AA BB. User
    ''' data outside 1 to 14 bytes returns False without sending. GetUserData uses the same command
    ''' code with only the 2 FID bytes.
    ''' </summary>
    Public Function SetUserData(ByVal iFID As Integer, ByVal bFingerNO As Byte, ByRef bUserData() As Byte) As Boolean
        Dim bSet As Boolean, iLength As Integer, userData As New SF500_FULL_USERDATA

        m_iBusy += 1
        m_bCancel = False

        iLength = bUserData.Length
        If iLength > 0 And iLength < 15 Then
            Call Me.AutoMode(False)

            With userData
                .iFID = iFID
                .tUserData.bFingerNO = bFingerNO + 1
                .tUserData.bLength = CType(iLength, Byte)
                .tUserData.bUserData = bUserData
            End With
            bSet = Me.Query(&HD0, userData.Datas, iLength + 4, 0)
        End If

        m_iBusy -= 1
        Return bSet
    End Function

    ''' <summary>
    ''' When the query fails, returns a default object (finger 0, length 0, 14 zero data bytes); a
    ''' reply of 2 bytes or fewer is also ignored by the Datas setter. The finger number is taken as
    ''' the unit returns it, with no one subtracted here. Auto mode is not switched first.
    ''' </summary>
    Public Function GetUserData(ByVal iFID As Integer) As SF500_USERDATA
        Dim bGet As Boolean, tempData(1) As Byte
        Dim bTempData() As Byte = Nothing
        Dim tUserData As New SF500_USERDATA

        m_iBusy += 1
        m_bCancel = False

        Array.Copy(BitConverter.GetBytes(iFID), tempData, 2)
        Array.Reverse(tempData)
        bGet = Me.Query(&HD0, tempData, 2, 0)
        If bGet Then bGet = Me.GetReplyValue(bTempData, -1, 0)
        If bGet Then tUserData.Datas = bTempData

        m_iBusy -= 1
        Return tUserData
    End Function

    ''' <summary>
    ''' Tries up to 3 times, each with twice the biometric timeout, and stops early on success or
    ''' once SF500Cancel has set m_bCancel. The FID is sent high byte first.
    ''' </summary>
    Public Function Delete(ByVal iFID As Integer) As Boolean
        Dim bDelete As Boolean

        m_iBusy += 1
        m_bCancel = False

        Call Me.AutoMode(False)

        For i As Integer = 1 To 3
            Dim iTimeout As Long, bFID() As Byte

            iTimeout = GNetTimeout
            GNetTimeout = CType(m_lBIOTimeout * 2, Integer)
            ReDim bFID(1)
            Array.Copy(BitConverter.GetBytes(iFID), 0, bFID, 0, 2)
            Array.Reverse(bFID)
            bDelete = Me.Query(&HD1, bFID, -1, 0)
            GNetTimeout = iTimeout

            If bDelete Or m_bCancel Then Exit For
        Next

        m_iBusy -= 1
        Return bDelete
    End Function

    ''' <summary>
    ''' Repeats the last successful FindFID with command &amp;HD5 instead of &amp;HD2. Returns -1
    ''' before any FindFID has succeeded.
    ''' </summary>
    Public Function FindNextFID() As Integer
        Dim iFID As Integer = -1

        If bLastUserData IsNot Nothing Then
            iFID = Me.FindFID(CType(bLastFNO, Byte), bLastUserData, False)
        End If
        Return iFID
    End Function

    ''' <summary>
    ''' Sends &amp;HD2 when bFirstFID is True and &amp;HD5 otherwise. The payload is the first
    ''' iLength+2 bytes of SF500_USERDATA.Datas: finger number plus one, length, then data. Finger 0
    ''' with data 41 42 43 sends 01 03 41 42 43. On success the search keys are remembered for
    ''' FindNextFID and the FID comes from the reply.
    ''' </summary>
    Public Function FindFID(ByVal bFingerNO As Byte, ByRef bUserData() As Byte, Optional ByVal bFirstFID As Boolean = True) As Integer
        Dim bLookup As Boolean, iLength As Integer, tUserData As New SF500_USERDATA
        Dim iFID As Integer

        m_iBusy += 1
        m_bCancel = False

        iFID = -1
        iLength = bUserData.Length
        ' User data must be 1 to 14 bytes. Otherwise nothing is sent and -1 is returned. A
        ' Nothing array throws.
        If iLength > 0 And iLength < 15 Then
            Call Me.AutoMode(False)

            With tUserData
                .bFingerNO = bFingerNO + 1
                .bLength = CType(iLength, Byte)
                ' Copies into the 14-byte array the getter returns, so Datas stays 16 bytes long
                ' and the Query length trims off the unused tail.
                Array.Copy(bUserData, .bUserData, iLength)
                If bFirstFID Then
                    bLookup = Me.Query(&HD2, .Datas, iLength + 2, 0)
                Else
                    bLookup = Me.Query(&HD5, .Datas, iLength + 2, 0)
                End If
            End With
            If bLookup Then
                bLastFNO = bFingerNO
                bLastUserData = bUserData
                Me.GetReplyValue(iFID)
            End If
        End If

        m_iBusy -= 1
        Return iFID
    End Function

    ''' <summary>
    ''' Needs an open port. Asks up to 3 times with &amp;HD3 and returns -1 when the port is closed
    ''' or every try fails; auto mode is not switched first.
    ''' </summary>
    Public Function GetFingerCount() As Integer
        Dim iCount As Integer = -1

        m_iBusy += 1
        m_bCancel = False

        If m_oCommPort.PortOpen Then
            For i As Integer = 1 To 3
                If Me.Query(&HD3) Then
                    Me.GetReplyValue(iCount)
                    Exit For
                End If
            Next
        End If

        m_iBusy -= 1
        Return iCount
    End Function

    ''' <summary>
    ''' Limits read from the unit by m_bGetSF500Info. The size limit bounds template buffers, and
    ''' the biometric timeout replaces GNetTimeout during long queries.
    ''' </summary>
    Private m_lBIOTimeout As Long
    Private m_lMax_Template_Size As Long
    Private m_lMax_Template_Card As Long
    Private m_lMax_Template_Reader As Long

    ''' <summary>
    ''' Needs an open port, else returns False. Sends &amp;HAF up to 3 times and reads 8 bytes
    ''' holding four 2-byte values. A reported timeout below 3000 is replaced by the 17000 default,
    ''' and 1000 is added either way, so a reply of 10000 gives 11000 and one of 2000 gives 18000.
    ''' </summary>
    Private Function m_bGetSF500Info(Optional ByVal szVersion As String = "") As Boolean
        Dim bResult As Boolean
        Dim iInfo As New SF500_INFO

        m_iBusy += 1
        m_bCancel = False

        If Me.m_oCommPort.PortOpen Then

            For i As Integer = 1 To 3
                bResult = Me.Query(&HAF)
                If bResult Then
                    bResult = Me.GetReplyValue(iInfo.Datas, 8, 0)
                    If bResult Then
                        If iInfo.iBIO_Timeout < 3000 Then iInfo.iBIO_Timeout = DEFAULT_MAX_ENROLL_TIMEOUT
                        m_lBIOTimeout = iInfo.iBIO_Timeout + 1000
                        m_lMax_Template_Size = iInfo.iMax_Template_Size
                        m_lMax_Template_Card = iInfo.iMax_Template_Card
                        m_lMax_Template_Reader = iInfo.iMax_Template_Reader
                        Exit For
                    End If
                End If
            Next

        End If

        m_iBusy -= 1
        Return bResult
    End Function

    ''' <summary>
    ''' Sends &amp;H3F, with 1 to enable or 0 to disable, only when the cached state differs or
    ''' AutoScan has forced a send. It makes up to 3 tries 50 ms apart, then pauses 200 ms (20
    ''' sleeps of 10 ms) whether or not the switch worked, and clears the force flag after that
    ''' single attempt. When nothing needs sending it returns True at once.
    ''' </summary>
    Public Function AutoMode(ByVal bEnable As Boolean) As Boolean
        Dim bResult As Boolean

        m_bCancel = False

        bResult = False
        If m_bAutoMode <> bEnable Or m_bAlwaysAutoMode Then
            For i As Integer = 1 To 3
                bResult = Query(&H3F, CType(IIf(bEnable, 1, 0), Byte))
                If bResult Then
                    m_bAutoMode = bEnable
                    Exit For
                Else
                    Thread.Sleep(50)
                End If
            Next
            For i As Long = 1 To 20
                Thread.Sleep(10)
            Next
            m_bAlwaysAutoMode = False
        Else
            bResult = True
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Sets the flag that the Delete and AutoScan loops check, then calls the base class's
    ''' GNetCancel.
    ''' </summary>
    Public Sub SF500Cancel()
        m_bCancel = True
        GNetCancel(False)
    End Sub

    ''' <summary>
    ''' True while any operation here is counted in m_iBusy or the base class reports GNetBusy.
    ''' </summary>
    Public Function IsBusy() As Boolean
        Return (m_iBusy <> 0) Or Me.GNetBusy
    End Function

    ''' <summary>
    ''' Opens szPort, polls, and takes the first space-separated word of the version string.
    ''' Appending a space before InStr keeps a version with no space whole: ABC finds the space at 4
    ''' and keeps 3 characters. An unrecognised word leaves the accepted modal at Any, and the port
    ''' is rejected. A recognised unit is accepted only if the requested type and modal are Any or
    ''' match, and they are then written back through iType and iModal. Unless accepted, the port is
    ''' closed so the next candidate can be tried.
    ''' </summary>
    Private Function checkPort(ByVal szPort As String, ByRef iType As MachineTypeConstants, ByRef iModal As ReaderModal) As Boolean
        Dim bFound As Boolean
        Dim oCommPort As clsCommPort, iAcceptType As MachineTypeConstants, iAcceptModal As ReaderModal
        Dim iModalNo As ModalNo
        Dim szModal As String, szVersion As String

        oCommPort = m_oCommPort
        iAcceptType = MachineTypeConstants.Any
        iAcceptModal = ReaderModal.Any
        '/* Setting Com port */
        With oCommPort
            .PortName = szPort
            .PortOpen = True
        End With
        If oCommPort.PortOpen Then
            If Me.Polling() <> -1 Then
                szVersion = Me.GetVersion

                szModal = Left(szVersion, InStr(1, szVersion & " ", " ") - 1)
                Select Case szModal
                    Case "PGM-T0726P"
                        iAcceptModal = ReaderModal.SF500
                        iAcceptType = MachineTypeConstants.Programer
                        iModalNo = ModalNo.SF500P
                    Case "PGM-T0695P"
                        iAcceptModal = ReaderModal.SF600
                        iAcceptType = MachineTypeConstants.Programer
                        iModalNo = ModalNo.SF600P
                    Case "PGM-T0726"
                        iAcceptModal = ReaderModal.SF500
                        iAcceptType = MachineTypeConstants.Reader
                        iModalNo = ModalNo.SF500
                    Case "PGM-T0695"
                        iAcceptModal = ReaderModal.SF600
                        iAcceptType = MachineTypeConstants.Reader
                        iModalNo = ModalNo.SF600
                    Case "PGM-T0852"
                        iAcceptModal = ReaderModal.SF500
                        iAcceptType = MachineTypeConstants.Reader
                        iModalNo = ModalNo.SF510
                    Case "PGM-T0852P"
                        iAcceptModal = ReaderModal.SF500
                        iAcceptType = MachineTypeConstants.Programer
                        iModalNo = ModalNo.SF510P
                    Case "PGM-T0859"
                        iAcceptModal = ReaderModal.SF600
                        iAcceptType = MachineTypeConstants.Reader
                        iModalNo = ModalNo.SF601
                    Case "PGM-T0859P"
                        iAcceptModal = ReaderModal.SF600
                        iAcceptType = MachineTypeConstants.Programer
                        iModalNo = ModalNo.SF601P
                    Case "PGM-T0854"
                        iAcceptModal = ReaderModal.SF600
                        iAcceptType = MachineTypeConstants.Reader
                        iModalNo = ModalNo.SF600_SW
                    Case "PGM-T0851"
                        iAcceptModal = ReaderModal.SF600
                        iAcceptType = MachineTypeConstants.Reader
                        iModalNo = ModalNo.SF610
                    Case "PGM-T0851P"
                        iAcceptModal = ReaderModal.SF600
                        iAcceptType = MachineTypeConstants.Programer
                        iModalNo = ModalNo.SF610P
                    Case "PGM-T0870"
                        iAcceptModal = ReaderModal.SF600
                        iAcceptType = MachineTypeConstants.Reader
                        iModalNo = ModalNo.SF610_8K
                End Select

                If iAcceptModal <> ReaderModal.Any Then
                    If (iType = MachineTypeConstants.Any) OrElse (iType = iAcceptType) Then
                        If (iModal = ReaderModal.Any) OrElse (iModal = iAcceptModal) Then
                            iType = iAcceptType
                            iModal = iAcceptModal
                            m_iModalNo = iModalNo
                            bFound = True
                        End If
                    End If
                End If
            End If
        End If

        If Not bFound Then
            oCommPort.PortOpen = False
        End If

        Return bFound
    End Function

    ''' <summary>
    ''' Builds a NUL-separated list of candidate ports and tries each with GNetTimeout at 500,
    ''' restoring it afterwards. The order is szSetPort, then the last port for the requested type,
    ''' then every COM name the port class enumerates for indexes 0 to 255. For Any, the last
    ''' programmer port is used, and the last reader port only while the list is still empty. iMType
    ''' and iReadModal are narrowed to what was found. OnResult is raised with code 0 whether or not
    ''' a unit was found.
    ''' </summary>
    Public Function AutoScan(Optional ByRef iMType As MachineTypeConstants = MachineTypeConstants.Any, Optional ByRef iReadModal As ReaderModal = ReaderModal.Any, Optional ByVal szSetPort As String = "") As Boolean
        Dim bResult As Boolean
        Dim i As Integer, j As Integer
        Dim p As clsCommPort
        Dim szSetSetting() As String, szSetstring As String = ""
        Dim iTimeout As Long
        Dim szPCommPort As String
        Dim szIn As String
        Dim szP() As String

        m_bCancel = False

        p = Me.m_oCommPort
        m_bAlwaysAutoMode = True
        bResult = False
        szPCommPort = ""
        If szSetPort <> "" Then
            szSetstring = vbNullChar & szSetPort
        End If
        Select Case iMType
            Case MachineTypeConstants.Programer
                If Left(m_szLastPCommPort, 3) = "COM" Then
                    szSetstring = szSetstring & vbNullChar & m_szLastPCommPort
                End If
            Case MachineTypeConstants.Reader
                If Left(m_szLastCommPort, 3) = "COM" Then
                    szSetstring = szSetstring & vbNullChar & m_szLastCommPort
                End If
            Case MachineTypeConstants.Any
                If Left(m_szLastPCommPort, 3) = "COM" Then
                    szSetstring = szSetstring & vbNullChar & m_szLastPCommPort
                End If
                If szSetstring = "" AndAlso Left(m_szLastCommPort, 3) = "COM" Then
                    szSetstring = szSetstring & vbNullChar & m_szLastCommPort
                End If
        End Select
        ' An enumerated name is skipped only when the list so far is exactly that one name. With
        ' no szSetPort, type Any and last programmer port COM1, the list starts as NUL COM1.
        ' Enumerated COM1 then matches and is skipped, and COM2 is appended. After Mid drops the
        ' leading NUL, the list splits to COM1, COM2.
        For i = 0 To 255
            szIn = p.EnumCommPort(i)
            If (Left(szIn, 3) = "COM") And ((vbNullChar & szIn) <> szSetstring) Then
                szSetstring = szSetstring & vbNullChar & szIn
            End If
        Next
        szSetstring = Mid(szSetstring, 2)
        szP = Split(szSetstring, vbNullChar)
        ' The settings list is split on semicolons; here it holds the single setting 38400.
        szSetSetting = Split("38400", ";")
        iTimeout = GNetTimeout
        GNetTimeout = 500
        For i = 0 To UBound(szP)
            For j = 0 To UBound(szSetSetting)
                p.Settings = szSetSetting(j)
                If checkPort(szP(i), iMType, iReadModal) Then
                    szPCommPort = szP(i)
                    m_iMachineType = iMType
                    m_iMachineModal = iReadModal
                    m_szBaudrate = szSetSetting(j)
                    bResult = m_bGetSF500Info()
                    If bResult Then
                        Exit For
                    End If
                End If
            Next

            ' checkPort leaves the port open only on a match, so the scan stops at the first
            ' identified unit. If reading its limits failed, the result is then False.
            If p.PortOpen Or m_bCancel Then
                Exit For
            End If
        Next
        GNetTimeout = iTimeout

        ' iMType has been narrowed by checkPort, so a scan started with Any remembers the port
        ' under the type actually found.
        If bResult Then
            Select Case iMType
                Case MachineTypeConstants.Programer
                    m_szLastPCommPort = szPCommPort
                Case MachineTypeConstants.Reader
                    m_szLastCommPort = szPCommPort
            End Select
            RaiseEvent OnResult("AutoScan", 0, "Found on " & p.PortName)
        Else
            RaiseEvent OnResult("AutoScan", 0, "Not found")
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Any is the wildcard checkPort accepts for either type.
    ''' </summary>
    Public Enum MachineTypeConstants
        Any = -1
        Reader = 0
        Programer = 1
    End Enum

    ''' <summary>
    ''' Any also marks a version string that checkPort did not recognise.
    ''' </summary>
    Public Enum ReaderModal
        Any = -1
        SF500 = 0
        SF600 = 1
    End Enum

    Public Enum ModalNo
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
    End Enum

    ''' <summary>
    ''' Until AutoScan succeeds this is the 17000 default; afterwards it includes the 1000 that
    ''' m_bGetSF500Info adds to the unit's value.
    ''' </summary>
    Public ReadOnly Property BIOTimeout() As Integer
        Get
            Return CType(m_lBIOTimeout, Integer)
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

    Public ReadOnly Property MachineType() As Integer
        Get
            Return CType(m_iMachineType, Integer)
        End Get
    End Property

    ''' <summary>
    ''' Holds the 3 poll bytes: state, protocol size and buffer count. The state starts as 0xFF,
    ''' POLLING_NG, so an object that never received a reply reads as not polled.
    ''' </summary>
    Public Class PollingReply
        Private bReplyData(2) As Byte

        Public Sub New()
            bReplyData(0) = &HFF
        End Sub

        Public ReadOnly Property ReaderState() As StateEnum
            Get
                Return CType(bReplyData(0), StateEnum)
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

        Public Property ReplyData() As Byte()
            Get
                Return bReplyData
            End Get
            Set(ByVal value As Byte())
                ' Copies into the existing 3-byte array rather than replacing it, so the getter
                ' keeps returning the same array object.
                If value IsNot Nothing Then
                    If value.Length = bReplyData.Length Then
                        Array.Copy(value, bReplyData, bReplyData.Length)
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only ACT_NORMAL reads as Normal; every other state, 0xFF included, reads as Busy.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim szState As String = ""

            Select Case Me.ReaderState
                Case StateEnum.ACT_NORMAL
                    szState = "Normal"
                Case Else
                    szState = "Busy"
            End Select

            Return szState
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
    End Class

    ''' <summary>
    ''' Wire form of user data: finger number byte, length byte, then the data. bLength is a
    ''' separate field that the data setter does not keep in step with the array, so callers set
    ''' both.
    ''' </summary>
    Public Class SF500_USERDATA
        Public bFingerNO As Byte
        Public bLength As Byte
        Private m_bUserData(13) As Byte

        Public Property bUserData() As Byte()
            Get
                Return m_bUserData
            End Get
            Set(ByVal value As Byte())
                ' Cuts data to 14 bytes and shrinks the array to the given length. An empty array
                ' gives an empty store. bLength is not updated here.
                Dim iLength As Integer

                m_bUserData = Nothing
                iLength = value.Length
                If iLength > 14 Then iLength = 14
                ReDim m_bUserData(iLength - 1)
                Array.Copy(value, 0, m_bUserData, 0, iLength)
            End Set
        End Property

        ''' <summary>
        ''' The getter emits finger number, length and data, 16 bytes with the default 14-byte
        ''' array. The setter ignores anything of 2 bytes or fewer, and the data part goes through
        ''' the bUserData setter, so more than 14 data bytes are cut.
        ''' </summary>
        Public Property Datas() As Byte()
            Get
                Dim bTemp(m_bUserData.Length + 1) As Byte

                bTemp(0) = bFingerNO
                bTemp(1) = bLength
                Array.Copy(m_bUserData, 0, bTemp, 2, m_bUserData.Length)
                Return bTemp
            End Get
            Set(ByVal value As Byte())
                If value.Length > 2 Then
                    Dim bTemp(value.Length - 3) As Byte
                    bFingerNO = value(0)
                    bLength = value(1)
                    Array.Copy(value, 2, bTemp, 0, value.Length - 2)
                    bUserData = bTemp
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Prefixes the user data with a 2-byte FID, high byte first, as SetUserData sends it; only the
    ''' low 16 bits of iFID survive on a little-endian host.
    ''' </summary>
    Public Class SF500_FULL_USERDATA
        Public iFID As Integer
        Public tUserData As New SF500_USERDATA

        Public Property Datas() As Byte()
            Get
                Dim bTemp() As Byte
                Dim bRes(tUserData.Datas.Length + 1) As Byte

                bTemp = tUserData.Datas
                Array.Copy(BitConverter.GetBytes(iFID), 0, bRes, 0, 2)
                Array.Reverse(bRes, 0, 2)
                Array.Copy(tUserData.Datas, 0, bRes, 2, bTemp.Length)
                Return bRes
            End Get
            Set(ByVal value As Byte())
                ' Needs at least 2 bytes, and shorter input throws. Exactly 2 bytes sets only the
                ' FID, because the inner Datas setter ignores the empty remainder.
                Dim bID(3), bTemp(value.Length - 3) As Byte

                Array.Copy(value, 0, bID, 0, 2)
                ' High byte first, as the getter writes it.
                Array.Reverse(bID, 0, 2)
                iFID = BitConverter.ToInt32(bID, 0)
                Array.Copy(value, 2, bTemp, 0, value.Length - 2)
                tUserData.Datas = bTemp
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Four 2-byte values in reply order: biometric timeout, largest template size, templates per
    ''' card, templates per reader.
    ''' </summary>
    Public Class SF500_INFO
        Public iBIO_Timeout As Integer
        Public iMax_Template_Size As Integer
        Public iMax_Template_Card As Integer
        Public iMax_Template_Reader As Integer

        Public Property Datas() As Byte()
            Get
                Dim bTemp(7) As Byte

                ' Writes the low two bytes of each field in host byte order, the same order the
                ' setter reads back.
                Array.Copy(BitConverter.GetBytes(iBIO_Timeout), 0, bTemp, 0, 2)
                Array.Copy(BitConverter.GetBytes(iMax_Template_Size), 0, bTemp, 2, 2)
                Array.Copy(BitConverter.GetBytes(iMax_Template_Card), 0, bTemp, 4, 2)
                Array.Copy(BitConverter.GetBytes(iMax_Template_Reader), 0, bTemp, 6, 2)
                Return bTemp
            End Get
            Set(ByVal value As Byte())
                ' Each pair is copied into bytes 0 and 1 while bytes 2 to 4 stay zero, so ToInt32
                ' yields 0 to 65535; bytes 88 13 give 5000 on a little-endian host. Needs at least
                ' 8 bytes.
                Dim c(4) As Byte

                Array.Copy(value, 0, c, 0, 2)
                iBIO_Timeout = BitConverter.ToInt32(c, 0)
                Array.Copy(value, 2, c, 0, 2)
                iMax_Template_Size = BitConverter.ToInt32(c, 0)
                Array.Copy(value, 4, c, 0, 2)
                iMax_Template_Card = BitConverter.ToInt32(c, 0)
                Array.Copy(value, 6, c, 0, 2)
                iMax_Template_Reader = BitConverter.ToInt32(c, 0)
            End Set
        End Property
    End Class

End Class
