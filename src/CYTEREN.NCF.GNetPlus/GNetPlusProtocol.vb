' Runs a request/reply exchange with devices on a serial bus through an ICommunicationPort. Nearly
' every public operation ends in the array overload of Query. It builds a GNetPlusPackage from the
' current address, a function code and parameter bytes, writes it to the port, and then polls with
' DoEvents until the reply package m_tGNetPlus, which is shared with the GNetPlusBufferReceiver,
' reports bReceived, retrying up to GNetRetry times. The outcome is kept in m_iGNetErrorCode and
' the reply stays in m_tGNetPlus, so GetReplyValue and GNetErrorCode must be read after the Query
' they belong to and before the next one. A port must be set through the constructor or
' setCommPort before any Query, because Query reads m_oCommPort.PortOpen directly.
Option Explicit On 
Option Strict On
Imports System.Text
Imports System.Windows.Forms
Public Class GNetPlusProtocol
    ''' <summary>
    ''' Error codes kept in m_iGNetErrorCode. Members from &amp;HC9 to &amp;H1B7 are what Query
    ''' copies from a device reply whose function is &amp;H15. Members from &amp;H200 to &amp;H207
    ''' are set by this class itself for port, timeout, checksum, size, reentry and cancel failures.
    ''' </summary>
    Public Enum GNetErrorConstants
        IDS_MF_ERR_OK = &H0&
        IDS_MF_ERR_01 = &HC9 '201 Not Zero
        IDS_MF_ERR_02 = &HCA '202 CRC
        IDS_MF_ERR_03 = &HCB '203 Emty
        IDS_MF_ERR_04 = &HCC '204 Authentication Error
        IDS_MF_ERR_05 = &HCD '205 Parity Error
        IDS_MF_ERR_06 = &HCE '206 Code Error
        IDS_MF_ERR_07 = &HCF '207 Unknow
        IDS_MF_ERR_08 = &HD0 '208 Sernr Error
        IDS_MF_ERR_09 = &HD1 '209 Key Error
        IDS_MF_ERR_10 = &HD2 '210 Not Authenticate Error
        IDS_MF_ERR_11 = &HD3 '211 Bit Count Error
        IDS_MF_ERR_12 = &HD4 '212 Byte Count Error
        IDS_MF_ERR_13 = &HD5 '213 Iidle
        IDS_MF_ERR_14 = &HD6 '214 Transfer Error
        IDS_MF_ERR_15 = &HD7 '215 Write Error
        IDS_MF_ERR_16 = &HD8 '216 Increment Error
        IDS_MF_ERR_17 = &HD9 '217 Decrement Error
        IDS_MF_ERR_18 = &HDA '218 Read Error
        IDS_MF_ERR_19 = &HDB '219 Overflow
        IDS_MF_ERR_20 = &HDC '220 Polling
        IDS_MF_ERR_21 = &HDD '221 Framing Error
        IDS_MF_ERR_22 = &HDE '222 Access Error
        IDS_MF_ERR_23 = &HDF '223 Unknow Command
        IDS_MF_ERR_24 = &HE0 '224 Collisio   Error
        IDS_MF_ERR_25 = &HE1 '225 Initialize Error
        IDS_MF_ERR_26 = &HE2 '226 Interface Error
        IDS_MF_ERR_27 = &HE3 '227 Access Timeout
        IDS_MF_ERR_28 = &HE4 '228 No Bit Wise Anticollision
        IDS_MF_ERR_29 = &HE5 '229 Unknow
        IDS_MF_ERR_30 = &HE6 '230 Quit
        IDS_MF_ERR_31 = &HE7 '231 No Tag Error
        IDS_MF_ERR_32 = &HE8 '232 Check Failed
        IDS_MF_ERR_33 = &HE9 '233 Check Comp Error
        IDS_MF_ERR_34 = &HEA '234 Receive Buffer Overflow
        IDS_MF_ERR_35 = &HEB '235 Send Byte NR
        IDS_MF_ERR_36 = &HEC '236 Transmit Buffer Overflow
        IDS_MF_ERR_37 = &HED '237 Baud Rate Not Support
        IDS_MF_ERR_38 = &HEE '238 Same Baudrate_Required
        IDS_MF_ERR_39 = &HEF '239 Wrong Parameter Value
        IDS_MF_ERR_40 = &HF0 '240 Break
        IDS_MF_ERR_41 = &HF1 '241 NY Implemented
        IDS_MF_ERR_42 = &HF2 '242 No Mifare RC500
        IDS_MF_ERR_43 = &HF3 '243 Mifrare RC500 Not Authenticate
        IDS_MF_ERR_44 = &HF4 '244 Wrong DES Mode
        IDS_MF_ERR_45 = &HF5 '245 Host Authenticate Failed
        IDS_MF_ERR_46 = &HF6 '246 Wrong Load Mode
        IDS_MF_ERR_47 = &HF7 '247 Wrong DES Key
        IDS_MF_ERR_48 = &HF8 '248 Key Load Failed
        IDS_MF_ERR_49 = &HF9 '249 FIFO Buffer Error
        IDS_MF_ERR_50 = &HFA '250 Address Error
        IDS_MF_ERR_51 = &HFB '251 DES Key Load Failed
        IDS_MF_ERR_52 = &HFC '252 Wrong Select CNT
        IDS_MF_ERR_53 = &HFD '253 Wrong Test Mode
        IDS_MF_ERR_54 = &HFE '254 Test Failed
        IDS_MF_ERR_55 = &HFF '255 Timeout Count Error
        IDS_MF_ERR_56 = &H100 '256 Command Abort
        IDS_MF_ERR_57 = &H101 '257 Invalid Base
        IDS_MF_ERR_58 = &H102 '258 Mifare RC500 Reset
        IDS_MF_ERR_59 = &H103 '259 Wrong Value
        IDS_MF_ERR_60 = &H104 '260 Value Error
        IDS_MF_ERR_61 = &H105 '261 SAK Error

        IDS_MF_ERR_224 = &H1A8 '424 Deny 
        IDS_MF_ERR_228 = &H1AC '428 Illegal 
        IDS_MF_ERR_230 = &H1AE '430 Overrun CRC Error 
        IDS_MF_ERR_231 = &H1AF '431 CRC Error 
        IDS_MF_ERR_237 = &H1B5 '437 Out of memory 
        IDS_MF_ERR_238 = &H1B6 '438 Out of range
        IDS_MF_ERR_239 = &H1B7 '439 Unknown
        IDS_GNET_ERR_UNKNOWN = &H200 '512 UNKNOWN ERROR
        IDS_GNET_ERR_PORTCLOSE = &H201 '513 Port Closed
        IDS_GNET_ERR_TIMEOUT = &H202 '514 Comm Timeout
        IDS_GNET_ERR_LOSTBYTE = &H203 '515 Lost Bytes
        IDS_GNET_ERR_OUTOFSIZE = &H204 '516 Out Of Size
        IDS_GNET_ERR_GNETCHKERR = &H205 '517 CRC16 or Sum Error
        IDS_GNET_ERR_WAITCMDDONE = &H206 '518 Waitting the Command Done
        IDS_GNET_ERR_USERCANCEL = &H207 '519 User Cancel

        '                       Define   Error   User Share
        GNETPLUS_NAK_ACCESSDENIE0 = &HE0 '224 Reusing IDS_MF_ERR_224 Deny
        ''' <summary>
        ''' Several GNETPLUS_NAK_* members share their values with earlier members: &amp;HE0 with
        ''' IDS_MF_ERR_24 and &amp;HE4 with IDS_MF_ERR_28. Select Case in GNetErrorCodeStr therefore
        ''' reports them as "Collision Error" and "No Bit Wise Anticollision", and code cannot tell
        ''' them apart from those members.
        ''' </summary>
        GNETPLUS_NAK_ILLQUERYCODE = &HE4 '228 Reusing IDS_MF_ERR_228 Illegal
        GNETPLUS_NAK_OVERRUN = &HE0 '224 Overrun
        GNETPLUS_NAK_CRCERR = &HE0 '224 Check CRC ERROR
        GNETPLUS_NAK_QUERYNOSUPPORT = &HE0 '224 Reusing IDS_MF_ERR_224 Deny
        GNETPLUS_NAK_OUTMEMRANGE = &HE0 '224 Reusing IDS_MF_ERR_224  Out of memory
        GNETPLUS_NAK_ADDROUTRANGE = &HE0 '224 Reusing IDS_MF_ERR_224  Address Out of range
        GNETPLUS_NAK_UNKNOWN = &HE0 '224 TRACE("error b==228")
    End Enum
    ''' <summary>
    ''' A bit set in which bit 0 marks that a Query is in progress. The mask &amp;HFFFFFFFE is the
    ''' Integer -2, so And-ing with it clears only bit 0 and leaves any other bits as they were.
    ''' </summary>
    Private Enum GNetCMDModeConstants
        GNetCMD_None = &H0&
        GNetCMD_GNetPlus = &H1&
        GNetCMD_GNetPlus_Mask = &HFFFFFFFE
    End Enum
    ''' <summary>
    ''' WithEvents lets this class re-raise the port's OnComm and OnPort events. Assigning a new
    ''' port through setCommPort moves those handlers to the new object.
    ''' </summary>
    Protected WithEvents m_oCommPort As ICommunicationPort
    Protected m_oEncode As New ASCIIEncoding
    ''' <summary>
    ''' The single reply package. It is handed to the receiver at construction. Query reads its
    ''' bReceived, bCheckSum, QueryFunc and Address, and every GetReplyValue overload and typed
    ''' reader reads its data. Each new Query's reply replaces what a caller has not yet fetched.
    ''' </summary>
    Protected m_tGNetPlus As GNetPlusPackage
    ''' <summary>
    ''' Raises OnGNetPlusEvent, which is forwarded to doReceiverEvent. It also stores indexed
    ''' replies for GetReplyValues and GetReplyAddress.
    ''' </summary>
    Private WithEvents m_oReceiver As GNetPlusBufferReceiver
    Private m_iGNetCMDMode As GNetCMDModeConstants = GNetCMDModeConstants.GNetCMD_None 'CMD Mode
    ''' <summary>
    ''' Reset to IDS_MF_ERR_OK at the start of every Query, so it describes only the latest call.
    ''' The reply readers may later raise it to IDS_GNET_ERR_LOSTBYTE, and size checks set
    ''' IDS_GNET_ERR_OUTOFSIZE without any Query.
    ''' </summary>
    Private m_iGNetErrorCode As GNetErrorConstants = GNetErrorConstants.IDS_MF_ERR_OK 'Save the Last Error Code
    ''' <summary>
    ''' Set by GNetCancel and polled by Query's wait loop. Each Query that finds the port open
    ''' clears it at the start, so a cancel made before a Query begins does not stop that Query.
    ''' </summary>
    Private m_bGNetPlus_Cancel As Boolean = False
    ''' <summary>
    ''' Nesting depth of Query rather than a flag. A second Query entered through DoEvents while the
    ''' first waits raises it to 2, and every path out of Query lowers it by one.
    ''' </summary>
    Private m_iBusy As Integer = 0 'Busing in GNet
    ''' <summary>
    ''' Attempts per Query, held between 1 and 10 by the GNetRetry setter.
    ''' </summary>
    Private m_iGNetRetry As Integer = 3 '重試次數
    ''' <summary>
    ''' Reply wait per attempt in milliseconds. With the default of 1000 and 3 retries, a device
    ''' that never answers costs about 3 seconds plus two 50 ms pauses.
    ''' </summary>
    Private m_iGNetTimeout As Integer = 1000 'Timeout的數值，In Ms
    ''' <summary>
    ''' Bus address placed in every outgoing package. It is replaced by the address of every reply
    ''' that passes its checksum, which is how SetSlaveAddr confirms a change.
    ''' </summary>
    Private m_bCurAddr As Byte = &H0
    Private m_bReSyncGNetPackage As Boolean = False 'GNet is reSync
    '一次傳輸的最大值才Buffer Size
    Private m_iGNetPlusBufferSize As Integer = &H80
    ''' <summary>
    ''' Holds the exception from the last failed port write in Query.
    ''' </summary>
    Private m_oLastError As Exception
    ''' <summary>
    ''' The thread that entered the outermost Query. GNetCancel compares it with its own thread to
    ''' detect that it is running inside that Query's DoEvents.
    ''' </summary>
    Private m_oQueryThread As System.Threading.Thread
    ''' <summary>
    ''' Leaves the port, reply package and receiver unset; setCommPort must be called before any
    ''' Query.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Configures the port for 19200 baud, no parity, 8 data bits and 1 stop bit with 1024-byte
    ''' buffers. The reply package must exist before the receiver, which is built around it; the
    ''' receiver is then attached to the port.
    ''' </summary>
    Public Sub New(ByRef oComm As ICommunicationPort)
        m_oCommPort = oComm
        With m_oCommPort
            .Settings = "19200,N,8,1"
            .InBufferSize = 1024
            .OutBufferSize = 1024

        End With
        m_tGNetPlus = New GNetPlusPackage
        m_oReceiver = New GNetPlusBufferReceiver(m_tGNetPlus)
        m_oCommPort.setReceiver(m_oReceiver)
    End Sub
    ''' <summary>
    ''' The cancel command is function 27 (&amp;H1B), the same code Query accepts as a successful
    ''' reply. With bWithoutCMD True only the flag is set, and a running Query ends with
    ''' IDS_GNET_ERR_USERCANCEL at its next poll.
    ''' </summary>
    Public Sub GNetCancel(Optional ByVal bWithoutCMD As Boolean = False)
        m_bGNetPlus_Cancel = True
        If bWithoutCMD = False AndAlso m_iBusy <> 0 AndAlso m_oQueryThread Is System.Threading.Thread.CurrentThread Then
            ' Called from inside the running Query (through its DoEvents), which cannot end while
            ' this waits: the cancel goes out at once, and that Query ends on the flag.
            Dim oCMD As New GNetPlusPackage
            oCMD.Address = m_bCurAddr
            oCMD.QueryFunc = 27
            m_oCommPort.Output = oCMD.getBuffer()
        ElseIf bWithoutCMD = False Then
            ' Waits for every running Query to finish. The flag is set again on each pass because
            ' a Query started during this wait would clear it; setting it again cancels that Query
            ' too.
            Do While (m_iBusy <> 0)
                m_bGNetPlus_Cancel = True
                System.Threading.Thread.Sleep(10)
                Application.DoEvents()
            Loop
            ' The flag is still True here, but Query clears it on entry when the port is open, so
            ' the cancel command itself waits for its reply normally.
            Query(27)
        End If
    End Sub
    ''' <summary>
    ''' True while any Query is in progress, including one nested through DoEvents.
    ''' </summary>
    Public ReadOnly Property GNetBusy() As Boolean
        Get
            GNetBusy = m_iBusy <> 0
        End Get
    End Property
    'Retry
    Public Property GNetRetry() As Integer
        Get
            GNetRetry = m_iGNetRetry
        End Get
        Set(ByVal Value As Integer)
            ' Clamps to 1..10: 0 becomes 1 and 15 becomes 10.
            If Value <= 1 Then
                m_iGNetRetry = 1
            ElseIf Value > 10 Then
                m_iGNetRetry = 10
            Else
                m_iGNetRetry = Value
            End If
        End Set
    End Property
    'Timeout
    Public Property GNetTimeout() As Integer
        Get
            GNetTimeout = m_iGNetTimeout
        End Get
        Set(ByVal Value As Integer)
            ' No range check. A value of zero or less gives the wait loop no time after each send,
            ' so an attempt succeeds only if the reply is already marked received.
            m_iGNetTimeout = Value
        End Set
    End Property
    Public Property GNetPlusBufferSize() As Integer
        Get
            GNetPlusBufferSize = m_iGNetPlusBufferSize
        End Get
        Set(ByVal Value As Integer)
            ' Values outside 1..255 reset to the default of 128 instead of clamping, so 300
            ' becomes 128, not 255. The upper bound matches GetRegister, which sends each chunk
            ' length as one byte.
            Select Case Value
                Case 1 To &HFF
                    m_iGNetPlusBufferSize = Value
                Case Else
                    m_iGNetPlusBufferSize = &H80
            End Select
        End Set
    End Property
    '-----------------------------------------------------------------------------
    'Query
    '   Query to GNetPlus Device
    '
    'Syntax
    '   Boolean = Device.Query(bFunction)   : Query no Parameter
    '   Boolean = Device.Query(bFunction,bParam)    : Query Byte Type one Parameter
    '   Boolean = Device.Query(bFunction,iParam)    : Query Short Value Type Parameters
    '   Boolean = Device.Query(bFunction,lParam)    : Query Int Value(l infact)
    '   Boolean = Device.Query(bFunction,strParam)  : Query String type Parameters
    '   Boolean = Device.Query(bFunction,bParams[])
    '   Boolean = Device.Query(bFunction,bParams[],iLength,iStart)
    '                           : Query Array Type Parameters from index iStart,
    '                               with length iLength
    ' Default:
    '   iStart = 0
    '    ilength = -1 ; Upper Bound of Array
    '
    'Parameters
    '       Return: True For Success,False for else
    '    bFunction: USB-GNetPlus
    '-----------------------------------------------------------------------------
    Public Function Query(ByVal bFunction As Byte) As Boolean
        ' Nothing is treated by the array overload as zero parameter bytes.
        Dim bParam() As Byte = Nothing
        Return Query(bFunction, bParam, -1, 0)
    End Function
    Public Function Query(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Dim bParam(0) As Byte
        bParam(0) = Param
        Return Query(bFunction, bParam, -1, 0)
    End Function
    Public Function Query(ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        ' BitConverter uses the platform byte order, which puts the low byte first on
        ' little-endian machines: 4660 (&H1234) is sent as &H34, &H12.
        Return Query(bFunction, System.BitConverter.GetBytes(Param))
    End Function
    Public Function Query(ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return Query(bFunction, System.BitConverter.GetBytes(Param))
    End Function
    Public Function Query(ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        ' Always sends all 8 bytes of the Long, including high zero bytes.
        Return Query(bFunction, System.BitConverter.GetBytes(Param))
    End Function
    Public Function Query(ByVal bFunction As Byte, ByVal Param As String) As Boolean
        ' ASCII encoding turns characters outside 0..127 into "?" before sending.
        Return Query(bFunction, m_oEncode.GetBytes(Param))
    End Function
    ''' <summary>
    ''' Returns True only when a reply arrives that passes its checksum and carries function &amp;H6
    ''' or &amp;H1B. Every other outcome returns False with a reason in m_iGNetErrorCode. Params is
    ''' only read, never changed, even though it is passed ByRef.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte, ByRef Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim oCMD As New GNetPlusPackage
        Dim bParam() As Byte = Nothing
        Dim bResult As Boolean = False
        Dim ti As Integer
        'iBusy=-1 is reentry
        m_iBusy += 1
        ' Only the outermost call records its thread, so a nested Query entered through DoEvents
        ' does not overwrite it.
        If m_iBusy = 1 Then m_oQueryThread = System.Threading.Thread.CurrentThread
        m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
        '1: Port Open
        If m_oCommPort.PortOpen = False Then
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
        Else
            ' Clearing the flag only when the port is open means that a call failing with
            ' IDS_GNET_ERR_PORTCLOSE leaves an earlier cancel request standing.
            m_bGNetPlus_Cancel = False
            '2: Accept reentry ; in GNetPlus 
            If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) <> 0 Then
                ' A Query nested inside another one's wait returns False at once without touching
                ' the port or the shared reply package.
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
            Else
                m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNetPlus
                '3: Check Length & Start
                If Params Is Nothing Then
                    ' A Nothing array or a start past the end sends no data. For a 10-byte array
                    ' with iStart 4 and iLength -1, the length becomes 10 and is then cut to 6, so
                    ' bytes 4..9 are sent.
                    iLength = 0
                    iStart = 0
                ElseIf iStart >= Params.Length Then
                    iLength = 0
                    iStart = 0
                Else
                    If iLength = -1 Then
                        iLength = Params.Length
                    End If
                    If (iStart + iLength) > Params.Length Then
                        iLength = Params.Length - iStart
                    End If
                End If
                ' Lengths above 255 wrap rather than clamp. 300 (&H12C) becomes 44 (&H2C), so only
                ' the first 44 bytes from iStart are sent, and 256 sends no data at all.
                iLength = iLength And &HFFS
                '4: start the Retry
                '4.1 Build CMD Package
                oCMD.Address = m_bCurAddr
                oCMD.QueryFunc = bFunction
                ' bParam stays Nothing for zero length, so the package carries an empty data part.
                If iLength > 0 Then
                    ReDim bParam(iLength - 1)
                    Array.Copy(Params, iStart, bParam, 0, iLength)
                End If
                oCMD.Datas = bParam
                ' The same package is sent again on each attempt; only the send and the wait
                ' repeat.
                For ti = 1 To m_iGNetRetry
                    '4.2.reset m_bReSyncGNetPackage
                    m_bReSyncGNetPackage = True
                    '4.3 Send CMD
                    If m_oCommPort.PortOpen Then
                        Try
                            ' A write failure stops the retries. The checks after the loop then
                            ' set the final code from the reply state, so when no reply is marked
                            ' received the recorded code becomes IDS_GNET_ERR_TIMEOUT or
                            ' IDS_GNET_ERR_PORTCLOSE.
                            m_oCommPort.Output = oCMD.getBuffer()
                        Catch ex As Exception
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                            m_oLastError = ex
                            Exit For
                        End Try
                    Else
                        'Port be closed
                        Exit For
                    End If
                    '4.3.Wait the buffer full or Timeout
                    Dim dStart As Double
                    Dim dEnd As Double
                    ' Timer counts seconds since midnight as a Double, so a 1000 ms timeout gives
                    ' dEnd = dStart + 1.0.
                    dStart = Microsoft.VisualBasic.Timer
                    dEnd = dStart + m_iGNetTimeout / 1000.0
                    Do While (Microsoft.VisualBasic.Timer <= dEnd) And (m_bGNetPlus_Cancel = False)
                        'Timer
                        System.Threading.Thread.Sleep(1)
                        Application.DoEvents()
                        ' Timer drops back to 0 at midnight. A reading below the previous one ends
                        ' this wait early instead of waiting for the clock to reach dEnd the next
                        ' day, so dStart is moved to each new reading.
                        If Microsoft.VisualBasic.Timer < dStart Then
                            Exit Do
                        Else
                            dStart = Microsoft.VisualBasic.Timer
                        End If
                        If (m_tGNetPlus.bReceived = True) Then
                            ' Exit For leaves both the wait and the retry loop as soon as a reply
                            ' is flagged, so no further attempts are sent.
                            Exit For
                        End If
                    Loop
                    '4.6.如果是按下Cancel Key。 Reset所有的Query
                    If m_bGNetPlus_Cancel Then
                        Exit For
                    End If
                    'Sleep 50 ms
                    If (ti < 3) Then
                        System.Threading.Thread.Sleep(50)
                    End If
                Next ti
                '5.0 Check USBComm Receiver is bReceived
                If (m_bGNetPlus_Cancel = True) Then
                    bResult = False
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                ElseIf (m_tGNetPlus.bReceived = True) Then
                    If m_tGNetPlus.bCheckSum Then
                        Dim iErrorCode As Integer
                        ' Only a checksum-valid reply updates the active address, whatever its
                        ' function code.
                        m_bCurAddr = m_tGNetPlus.Address
                        ' &H15 marks a device error whose code is read from the reply data and
                        ' stored as the error code; a code of &HE7 becomes IDS_MF_ERR_31. If the
                        ' data cannot be read and iErrorCode stays 0, the call returns False with
                        ' IDS_MF_ERR_OK.
                        If (m_tGNetPlus.QueryFunc = &H6) Or (m_tGNetPlus.QueryFunc = &H1B) Then
                            bResult = True
                        ElseIf m_tGNetPlus.QueryFunc = &H15 Then
                            m_tGNetPlus.getData(iErrorCode, True)
                            m_iGNetErrorCode = CType(iErrorCode, GNetErrorConstants)
                        Else
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                        End If
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                    End If
                Else
                    ' Without a reply, a port that closed during the wait is reported as
                    ' IDS_GNET_ERR_PORTCLOSE rather than as a timeout.
                    If m_oCommPort.PortOpen Then
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                    End If
                End If
                ' Clears the in-progress bit on every path that set it, so the next Query is
                ' accepted.
                m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus_Mask
            End If

        End If
        ' Lowered on every return path, including the early port-closed and reentry exits.
        m_iBusy -= 1
        Return bResult
    End Function
    '-----------------------------------------------------------------------------
    'GetReplyValue
    '   Get the Reply of All Call from latest GNet .Query function
    '
    'Syntax
    '   DeviceReply.GetReplyValue(bValue) : Fetch Byte type parameter
    '   DeviceReply.GetReplyValue(bValue[]) : Fetch All of the Byte Type value.
    '   DeviceReply.GetReplyValue(bValue[],iLength,iStart) : Fetch the Array of
    '                       Byte Type parameter form iStart to Length(iStart+iLength)
    '   DeviceReply.GetReplyValue(iValue) : Fetch Short Type parameter
    '   DeviceReply.GetReplyValue(lValue) : Fetch Int (l) type parameter
    '   DeviceReply.GetReplyValue(strValue) : Fetch String Type parameter
    ' Default:
    '   iStart = 0
    '    ilength = -1 ; Upper Bound of Array
    '
    'Parameters
    '       Return: True for Success, False for else
    '-----------------------------------------------------------------------------
    Public Function GetReplyValue(ByRef Value As Byte) As Boolean
        ' Reads from the reply of the latest Query. m_bCheckLostByte leaves the Boolean as it is
        ' and only records lost bytes as the error.
        Return m_bCheckLostByte(m_tGNetPlus.getData(Value))
    End Function
    ''' <summary>
    ''' The parameter order differs: this method takes (iLength, iStart) but passes them to getData
    ''' as (iStart, iLength).
    ''' </summary>
    Public Function GetReplyValue(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Return m_bCheckLostByte(m_tGNetPlus.getData(Value, iStart, iLength))
    End Function
    Public Function GetReplyValue(ByRef Value As Short) As Boolean
        Return m_bCheckLostByte(m_tGNetPlus.getData(Value, True))
    End Function
    Public Function GetReplyValue(ByRef Value As Integer) As Boolean
        Return m_bCheckLostByte(m_tGNetPlus.getData(Value, True))
    End Function
    Public Function GetReplyValue(ByRef Value As String) As Boolean
        Return m_bCheckLostByte(m_tGNetPlus.getData(Value))
    End Function

    ''' <summary>
    ''' The data length of the last reply.
    ''' </summary>
    Public Function GetReplyValueSize() As Integer
        ' The data length of the reply currently held in m_tGNetPlus, which is overwritten by each
        ' Query.
        Return m_tGNetPlus.DataLength
    End Function
    ''' <summary>
    ''' The receiver's reply at index, or Nothing.
    ''' </summary>
    Protected Function GetReplyPackage(ByVal index As Integer) As GNetPlusPackage
        Return m_oReceiver.getReplyData(index)
    End Function
    'Return the Reply Count, Start from 0, 
    Public Function GetReplyValuesCount() As Integer
        ' The number of replies held by the receiver, as used with the index of GetReplyValues and
        ' GetReplyAddress.
        Return m_oReceiver.ReplyCount()
    End Function
    ''' <summary>
    ''' Returns -1 when the receiver has no reply at index; otherwise the reply's one-byte address,
    ''' 0..255.
    ''' </summary>
    Public Function GetReplyAddress(ByVal index As Integer) As Integer
        Dim oGNetPlus As GNetPlusPackage
        oGNetPlus = m_oReceiver.getReplyData(index)
        If oGNetPlus Is Nothing Then
            Return -1
        Else
            Return oGNetPlus.Address
        End If
    End Function
    ''' <summary>
    ''' Reads the reply stored at index instead of the latest one, and returns False without
    ''' touching Value when there is none.
    ''' </summary>
    Public Function GetReplyValues(ByVal index As Integer, ByRef Value As Byte) As Boolean
        Dim oGNetPlus As GNetPlusPackage
        oGNetPlus = m_oReceiver.getReplyData(index)
        If oGNetPlus Is Nothing Then
            Return False
        Else
            Return m_bCheckLostByte(m_oReceiver.getReplyData(index).getData(Value))
        End If

    End Function
    ''' <summary>
    ''' Uses the same (iLength, iStart) to getData (iStart, iLength) swap as GetReplyValue.
    ''' </summary>
    Public Function GetReplyValues(ByVal index As Integer, ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim oGNetPlus As GNetPlusPackage
        oGNetPlus = m_oReceiver.getReplyData(index)
        If oGNetPlus Is Nothing Then
            Return False
        Else
            Return m_bCheckLostByte(m_oReceiver.getReplyData(index).getData(Value, iStart, iLength))
        End If

    End Function
    Public Function GetReplyValues(ByVal index As Integer, ByRef Value As Short) As Boolean
        Dim oGNetPlus As GNetPlusPackage
        oGNetPlus = m_oReceiver.getReplyData(index)
        If oGNetPlus Is Nothing Then
            Return False
        Else
            Return m_bCheckLostByte(m_oReceiver.getReplyData(index).getData(Value, True))
        End If

    End Function
    Public Function GetReplyValues(ByVal index As Integer, ByRef Value As Integer) As Boolean
        Dim oGNetPlus As GNetPlusPackage
        oGNetPlus = m_oReceiver.getReplyData(index)
        If oGNetPlus Is Nothing Then
            Return False
        Else
            Return m_bCheckLostByte(m_oReceiver.getReplyData(index).getData(Value, True))
        End If

    End Function
    Public Function GetReplyValues(ByVal index As Integer, ByRef Value As String) As Boolean
        Dim oGNetPlus As GNetPlusPackage
        oGNetPlus = m_oReceiver.getReplyData(index)
        If oGNetPlus Is Nothing Then
            Return False
        Else
            Return m_bCheckLostByte(m_oReceiver.getReplyData(index).getData(Value))
        End If

    End Function
    ''' <summary>
    ''' Sets IDS_GNET_ERR_LOSTBYTE only when the read failed, no earlier error was recorded and
    ''' m_tGNetPlus reports lost bytes. For the indexed readers this means the latest reply's
    ''' lost-byte state is consulted, not that of the package at index.
    ''' </summary>
    Private Function m_bCheckLostByte(ByVal bResult As Boolean) As Boolean
        If (bResult = False) And (m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK) And m_tGNetPlus.LostByte Then
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
        End If
        Return bResult
    End Function
    '-----------------------------------------------------------------------------
    ' Following function are GNetPlus Standard Call
    ' Refer GNetPlus Protocol Document
    '-----------------------------------------------------------------------------
    Public Overloads Function Polling(ByRef bValue() As Byte, Optional ByVal iAddr As Integer = &H0) As Boolean
        Dim bData() As Byte = Nothing
        Dim bConnect As Boolean
        Me.ActiveAddress = iAddr
        If Query(&H0) Then
            bConnect = False
            ' The Boolean from the read is not used. The read matters only for its effect on the
            ' error code, and bData being Nothing is what signals failure.
            m_bCheckLostByte(m_tGNetPlus.getData(bData, 0, -1))
            bConnect = bData IsNot Nothing
            If bConnect Then
                bValue = bData
            End If
        End If
        Return bConnect
    End Function
    ''' <summary>
    ''' Polls the current address and returns the first reply data byte, 0..255. &amp;HFFFFS is -1
    ''' as a Short and is returned both when Query fails and when the reply has no data.
    ''' </summary>
    Public Overloads Function Polling() As Short
        Dim bValue() As Byte = Nothing
        Dim sFlg As Short = &HFFFFS 'Nofliter, not Gnet Device
        If Query(&H0) Then
            sFlg = &HFFFFS 'Not Target Device
            m_bCheckLostByte(m_tGNetPlus.getData(bValue, 0, -1))
            If bValue Is Nothing Then
                sFlg = &HFFFFS
            Else
                sFlg = bValue(0)
            End If
        End If
        Return sFlg
    End Function
    ''' <summary>
    ''' The address goes out as a data byte (intAddr And &amp;HFF, so &amp;H1FF sends &amp;HFF) to
    ''' the current ActiveAddress, which stays unchanged; the return values are as in Polling().
    ''' </summary>
    Public Overloads Function Polling(ByVal intAddr As Integer) As Short
        Dim bValue() As Byte = Nothing
        Dim sFlg As Short = &HFFFFS 'Nofliter, not Gnet Device
        If Query(&H0, CType(intAddr And &HFF, Byte)) Then
            sFlg = &HFFFFS 'Not Target Device
            m_bCheckLostByte(m_tGNetPlus.getData(bValue, 0, -1))
            If bValue Is Nothing Then
                sFlg = &HFFFFS
            Else
                sFlg = bValue(0)
            End If
        End If
        Return sFlg
    End Function
    'Protocol Version
    Public Function GetVersion() As String
        Dim Value As Char
        Dim str As String = Nothing
        If Query(&H1) Then
            m_tGNetPlus.getData(str)
            str = str & ""
            Try
                If str.Length > 0 Then
                    Value = CType(str.Substring(str.Length - 1, 1), Char)
                    If (Value = vbNullChar) Then
                        str = str.Remove(str.Length - 1, 1)
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
        Return str
    End Function
    '設定CUP在GNetBus的對應位置、波特率(19200)、停止位元(1 stop bit)、同位檢查(No Panity)、資料位元(8)
    Public Function SetSlaveAddr(ByVal Addr As Byte) As Boolean
        Dim bRet As Boolean = False
        If Query(&H2, Addr) Then
            '確認設定
            If m_bCurAddr = Addr Then
                bRet = True
            End If
        End If
        Return bRet
    End Function
	''' <summary>
	''' The packet is Addr followed by the four bytes of bXIDNo, five bytes in all. Any other length
	''' returns False without sending and without changing the error code.
	''' </summary>
	Public Function SetSlaveAddr(ByVal Addr As Byte, ByVal bXIDNo() As Byte) As Boolean
		Dim bRet As Boolean = False
		Dim bBuf(4) As Byte
		If (bXIDNo IsNot Nothing) AndAlso (bXIDNo.Length = 4) Then
			bBuf(0) = Addr
			Array.Copy(bXIDNo, 0, bBuf, 1, 4)
			' Zeroing the active address sends the request to address 0. If no valid reply
			' arrives, ActiveAddress stays 0 after the call.
			m_bCurAddr = 0
			If Query(&H2, bBuf) Then
				'確認設定
				If m_bCurAddr = Addr Then
					bRet = True
				End If
			End If
		End If
		Return bRet
	End Function
	Public Function getSlaveAddr() As Integer
        Return m_bCurAddr
    End Function
    Public Property ActiveAddress() As Integer
        Get
            Return m_bCurAddr
        End Get
        Set(ByVal Value As Integer)
            ' Keeps only the low byte, so &H123 becomes &H23.
            m_bCurAddr = CType(Value And &HFFS, Byte)
        End Set
    End Property
    ''' <summary>
    ''' Years outside 2000..2099 are rejected here with IDS_GNET_ERR_OUTOFSIZE and nothing is sent.
    ''' The date bytes come from GNetPlusPackage.GNetDateConvert.
    ''' </summary>
    Public Function SetDateTime(ByRef dtValue As DateTime) As Boolean
        Dim bResult As Boolean = False
        Dim bData(6) As Byte
        Dim i As Integer
        i = Year(dtValue)
        If (i >= 2000) AndAlso (i <= 2099) Then
            If Query(&H7, GNetPlusPackage.GNetDateConvert(dtValue)) Then
                bResult = True
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        Return bResult
    End Function
    Public Function GetDateTime(ByRef dtValue As DateTime) As Boolean
        Dim bResult As Boolean = False
        Dim bData(6) As Byte
        ' Function 8; the DateTime is decoded from the reply by the package's getData and passes
        ' through the lost-byte check.
        If Query(&H8) Then
            bResult = m_bCheckLostByte(m_tGNetPlus.getData(dtValue))
        End If
        Return bResult
    End Function
    'Get a Register，return 0 for Failded, Others for Success
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Byte) As Boolean
        Dim bResult As Boolean = False
        Dim iBufSize As Integer = 1
        Dim bData(iBufSize - 1) As Byte
        bResult = m_bCheckLostByte(GetRegister(iAddr, bData, iBufSize, 0))
        If bResult Then
            Value = bData(0)
        End If
        Return bResult
    End Function
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Short) As Boolean
        Dim bResult As Boolean = False
        Dim iBufSize As Integer = 2
        Dim bData(iBufSize - 1) As Byte
        bResult = m_bCheckLostByte(GetRegister(iAddr, bData, iBufSize, 0))
        If bResult Then
            ' BitConverter decodes in the platform byte order, matching the way the SetRegister
            ' overloads encode.
            Value = BitConverter.ToInt16(bData, 0)
        End If
        Return bResult
    End Function
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Integer) As Boolean
        Dim bResult As Boolean = False
        Dim iBufSize As Integer = 4
        Dim bData(iBufSize - 1) As Byte
        bResult = m_bCheckLostByte(GetRegister(iAddr, bData, iBufSize, 0))
        If (bResult) Then
            Value = BitConverter.ToInt32(bData, 0)
        End If
        Return bResult
    End Function
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Long) As Boolean
        Dim bResult As Boolean = False
        Dim iBufSize As Integer = 8
        Dim bData(iBufSize - 1) As Byte
        bResult = m_bCheckLostByte(GetRegister(iAddr, bData, iBufSize, 0))
        If (bResult) Then
            Value = BitConverter.ToInt64(bData, 0)
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' The read length is the current length of Value, so Value "ABCD" reads 4 bytes. Nothing gives
    ''' an empty array, which the array overload rejects with IDS_GNET_ERR_OUTOFSIZE.
    ''' </summary>
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As String) As Boolean
        Dim bResult As Boolean = False
        Dim iBufSize As Integer
        If Value Is Nothing Then
            iBufSize = 0
        Else
            iBufSize = Value.Length
        End If
        Dim bData(iBufSize - 1) As Byte
        bResult = m_bCheckLostByte(GetRegister(iAddr, bData, iBufSize, 0))
        If (bResult) Then
            Value = m_oEncode.GetString(bData, 0, bData.Length)
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' An iLength of 0 gives an empty array and the same IDS_GNET_ERR_OUTOFSIZE failure.
    ''' </summary>
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As String, ByVal iLength As Integer) As Boolean
        Dim bResult As Boolean = False
        Dim bData(iLength - 1) As Byte
        bResult = m_bCheckLostByte(GetRegister(iAddr, bData, iLength, 0))
        If (bResult) Then
            Value = m_oEncode.GetString(bData, 0, bData.Length)
        End If
        Return bResult
    End Function
    '讀取Mass Memory裡面記錄register的資料
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value() As Byte, Optional ByVal iRegLen As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bcmd(2) As Byte
        Dim bResult As Boolean = False
        Dim i As Integer, iChunkAddr As Integer, iChunkLen As Integer
        Dim oPkg As New GNetPlusPackage
        '初始值指定
        If (iRegLen = -1) And (Value IsNot Nothing) Then
            iRegLen = Value.Length
        End If
        ' With iRegLen 0 or less, or -1 and Value Nothing, the loop below does not run and the
        ' result is False.
        If iRegLen > 0 Then
            oPkg.AllocMem(iRegLen)
            bResult = True
        Else
            'Error
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        'Start to read
        For i = 0 To iRegLen - 1 Step m_iGNetPlusBufferSize 'start LSB
            '一個packet一個packet來讀.
            iChunkLen = iRegLen - i
            If iChunkLen > m_iGNetPlusBufferSize Then
                iChunkLen = m_iGNetPlusBufferSize
            End If
            iChunkAddr = iAddr + i
            ' Only bits 8..15 and 0..7 of the chunk address are sent, so &H12345 goes out as &H23,
            ' &H45.
            bcmd(0) = CByte((iChunkAddr >> 8) And &HFF) 'MSB first
            bcmd(1) = CByte(iChunkAddr And &HFF)
            bcmd(2) = CByte(iChunkLen And &HFF)
            If Query(&H9, bcmd) Then
                ' Each chunk's reply data is placed at offset i of the assembly buffer, so chunks
                ' land in address order.
                If m_bCheckLostByte(m_tGNetPlus.getData(oPkg.Buffer, i, iChunkLen)) Then
                Else
                    bResult = False
                    Exit For
                End If
            Else
                bResult = False
                Exit For
            End If
        Next i
        '複製資料
        If bResult Then
            If (Value IsNot Nothing) Then '如果是Nothing就只丟掉，Mass Memerory Garbage Collection會自動收回。
                ' Value is left unchanged on any failed chunk, so a partial read never reaches the
                ' caller.
                oPkg.CopyTo(Value, iStart, iRegLen)
            End If
        End If
        Return bResult
    End Function
    'Set a Register，Value is byte type.
    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Byte) As Boolean
        ' The byte is widened to Short, so two bytes are written: 5 becomes &H05, &H00 on
        ' little-endian machines.
        Return SetRegister(iAddr, System.BitConverter.GetBytes(CType(Value, Short)))
    End Function
    'Set a Register，Value is Short type.
    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Short) As Boolean
        Return SetRegister(iAddr, BitConverter.GetBytes(Value))
    End Function
    'Set a Register，Value is Integer type.
    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Integer) As Boolean
        Return SetRegister(iAddr, BitConverter.GetBytes(Value))
    End Function
    'Set a Register，Value is Long type.
    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Long) As Boolean
        Return SetRegister(iAddr, BitConverter.GetBytes(Value))
    End Function
    'Set a Register，Value is String type.
    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As String) As Boolean
        Return SetRegister(iAddr, m_oEncode.GetBytes(Value))
    End Function
    '設定Mass Memory裡面記錄register的資料
    Public Function SetRegister(ByVal iAddr As Integer, ByRef Value() As Byte, Optional ByVal iRegLen As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bcmd(1) As Byte
        Dim bResult As Boolean = False
        Dim i As Integer, iChunkAddr As Integer, iChunkStart As Integer, iChunkLen As Integer
        Dim oPkg As New GNetPlusPackage
        '初始值指定
        If (iRegLen = -1) And (Value IsNot Nothing) Then
            iRegLen = Value.Length
        End If
        If iRegLen > 0 Then
            oPkg.AllocMem(0)
            oPkg.Append(bcmd)
            oPkg.Append(Value, iStart, iRegLen)
            'Start to write
            For i = 0 To iRegLen - 1 Step m_iGNetPlusBufferSize - 2 'start LSB
                '一個packet一個packet來寫.
                iChunkLen = iRegLen - i
                If iChunkLen > (m_iGNetPlusBufferSize - 2) Then
                    iChunkLen = (m_iGNetPlusBufferSize - 2)
                End If
                iChunkAddr = iAddr + i
                ' An empty package ends the write with False.
                If oPkg.GetSize = 0 Then
                    bResult = False
                    Exit For
                End If
                iChunkStart = oPkg.LBound
                ' The two bytes at LBound take this chunk's address. Query then sends them plus
                ' iChunkLen data bytes as one slice of the same buffer.
                oPkg.Buffer(iChunkStart) = CByte((iChunkAddr >> 8) And &HFF) 'MSB first
                oPkg.Buffer(iChunkStart + 1) = CByte(iChunkAddr And &HFF)
                ' Query clamps iChunkLen + 2 to what remains after iChunkStart, so the final short
                ' chunk is sent with its real length.
                bResult = Query(&HA, oPkg.Buffer, iChunkLen + 2, iChunkStart)
                ' A failed chunk stops the loop. Chunks already written are not undone, so the
                ' device may hold part of the data.
                If Not bResult Then
                    Exit For
                End If
                oPkg.DumpBuffer(m_iGNetPlusBufferSize - 2)
            Next i
        Else
            'Error
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        Return bResult
    End Function
    '傳回Mass Memory裡記錄的筆數，傳回-1為錯誤，否則傳回目前記錄的筆數
    Public Function GetRecordCount() As Integer
        ' Returns -1 when Query fails; otherwise it returns the Integer read from the reply data.
        Dim iResult As Integer = -1
        If Query(&HB) Then
            m_bCheckLostByte(m_tGNetPlus.getData(iResult, True))
        End If
        Return iResult
    End Function
    '讀取Mass Memory裡的第一筆記錄，傳回True表讀取成功，否則讀取失敗
    Public Overloads Function GetFirstRecord() As Boolean
        Return Query(&HC)
    End Function
    '讀取Mass Memory裡的第一筆記錄到字串
    Public Overloads Function GetFirstRecord(ByRef Value As String) As Boolean
        ' The string and array forms return only the Query result. A failed read of the reply
        ' still returns True and at most sets IDS_GNET_ERR_LOSTBYTE.
        Dim bResult As Boolean = Query(&HC)
        If (bResult) Then
            GetReplyValue(Value)
        End If
        Return bResult
    End Function

    '讀取Mass Memory裡的第一筆記錄到字串
    Public Overloads Function GetFirstRecord(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean = Query(&HC)
        If (bResult) Then
            GetReplyValue(Value, iLength, iStart)
        End If
        Return bResult
    End Function
    '讀取Mass Memory裡的下一筆記錄，傳回True表讀取成功，否則讀取失敗
    Public Overloads Function GetNextRecord() As Boolean
        ' Function &HD, with the same three forms and return rule as GetFirstRecord.
        Return Query(&HD)
    End Function
    '讀取Mass Memory裡的下一筆記錄到字串
    Public Overloads Function GetNextRecord(ByRef Value As String) As Boolean
        Dim bResult As Boolean = Query(&HD)
        If (bResult) Then
            GetReplyValue(Value)
        End If
        Return bResult
    End Function
    '讀取Mass Memory裡的下一筆記錄到字串
    Public Overloads Function GetNextRecord(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean = Query(&HD)
        If (bResult) Then
            GetReplyValue(Value, iLength, iStart)
        End If
        Return bResult
    End Function
    '清空Massmemory裡的所有記錄，傳回True表成功，否則刪除失敗
    Public Function EraseRecords() As Boolean
        ' Function &HE; True means the device acknowledged.
        Return Query(&HE)
    End Function
    '把一筆記錄加到Massmemory中，不管失敗或沒有空間都傳回False
    Public Overloads Function AddRecord(ByVal Value As String) As Boolean
        Return AddRecord(m_oEncode.GetBytes(Value))
    End Function
    '把一筆記錄加到Massmemory中，不管失敗或沒有空間都傳回False
    Public Overloads Function AddRecord(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean = False
        If (iLength = -1) And (Value IsNot Nothing) Then
            iLength = Value.Length
        End If
        If iLength > 0 Then
            bResult = Query(&HF, Value, iLength, iStart)
        Else
            '長度為0 Or 沒有指定長度且Array是Nothing
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        Return bResult
    End Function
    '在記錄滿後，用此Function可傳回記錄滿以前的所有資料，在第一次傳回記錄滿之後就可使用GetFirstRecord讀取
    Public Function RecoverRecords() As Boolean
        ' Function &H10, sent with no data.
        Return Query(&H10)
    End Function
    'Thermometer，Refer GNetPlug Document
    '讀取溫度
    '   Return: 成功是傳回溫度的值，溫度是接DS1620所傳回的一半值。
    '           溫度設定在-55~+125之間，失敗傳回-1
    Public Function Thermometer(Optional ByVal isFloat As Boolean = False) As Short
        Dim iResult As Short = -1
        Dim bResult As Boolean
        If (isFloat = True) Then
            bResult = Query(&H14, CByte(1))
        Else
            bResult = Query(&H14)
        End If
        If bResult Then
            GetReplyValue(iResult)
            If (isFloat = True) Then
                iResult = CType(iResult / 10.0, Short)
            End If
        End If
        Return iResult
    End Function
    '讀取緩衝區資料
    Public Function GetBufferData(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        ' The function code is &H15, but Query treats a reply with that code as a device error, so
        ' success needs an &H6 or &H1B reply.
        Dim bResult As Boolean = Query(&H15)
        If (bResult = True) Then
            GetReplyValue(Value, iLength, iStart)
        End If
        Return bResult
    End Function
    '索取背景版的序列號碼，預設為索取目前的Active Device
    Public Function GetXIDNo(ByRef Value() As Byte, Optional ByVal iAddr As Integer = -1) As Boolean
        If iAddr = -1 Then iAddr = m_bCurAddr
        Dim bResult As Boolean = Query(&H16, CType(iAddr, Byte))
        If (bResult) Then
            GetReplyValue(Value)
        End If
        Return bResult
    End Function
    '設定GNet進入靜音模式
    Public Function SetDevicesSlient(ByVal bOn As Boolean, Optional ByVal bExceptAddr As Byte = &H0) As Boolean
        Dim bParam(1) As Byte
        Dim bResult As Boolean
        Dim bOp As Byte
        bOp = CType(IIf(bOn, 1, 0), Byte)
        If bExceptAddr = 0 Then
            bResult = Query(&H17, bOp)
        Else
            bParam(0) = bOp
            bParam(1) = bExceptAddr
            bResult = Query(&H17, bParam)
        End If
        Return bResult
    End Function
    'Function to control device.
    '    Reset Device
    Public Function Reset() As Boolean
        ' Function &H1E with no data; True only if the device answers before any reset takes
        ' effect.
        Return Query(&H1E)
    End Function
    '    Go to ISP
    Public Function GoToISP() As Boolean
        ' Function &H1F with no data, under the same reply rule as Reset.
        Return Query(&H1F)
    End Function
    ''' <summary>
    ''' Turns the last error code into text, with an empty string for success. Codes from a device
    ''' reply that have no member here, such as &amp;H10, fall to "Unknown". Derived classes can
    ''' override it to add their own codes.
    ''' </summary>
    Public Overridable Function GNetErrorCodeStr() As String
        Select Case m_iGNetErrorCode
            Case GNetErrorConstants.IDS_MF_ERR_OK : GNetErrorCodeStr = ""
            Case GNetErrorConstants.IDS_MF_ERR_01 : GNetErrorCodeStr = "CRC Not Zero"
            Case GNetErrorConstants.IDS_MF_ERR_02 : GNetErrorCodeStr = "CRC Error"
            Case GNetErrorConstants.IDS_MF_ERR_03 : GNetErrorCodeStr = "Empty"
            Case GNetErrorConstants.IDS_MF_ERR_04 : GNetErrorCodeStr = "Authentication Error"
            Case GNetErrorConstants.IDS_MF_ERR_05 : GNetErrorCodeStr = "Parity Error"
            Case GNetErrorConstants.IDS_MF_ERR_06 : GNetErrorCodeStr = "Code Error"
            Case GNetErrorConstants.IDS_MF_ERR_07 : GNetErrorCodeStr = "Unknow"
            Case GNetErrorConstants.IDS_MF_ERR_08 : GNetErrorCodeStr = "Sernr Error"
            Case GNetErrorConstants.IDS_MF_ERR_09 : GNetErrorCodeStr = "Key Error"
            Case GNetErrorConstants.IDS_MF_ERR_10 : GNetErrorCodeStr = "Not Authenticate Error"
            Case GNetErrorConstants.IDS_MF_ERR_11 : GNetErrorCodeStr = "Bit Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_12 : GNetErrorCodeStr = "Byte Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_13 : GNetErrorCodeStr = "Idle"
            Case GNetErrorConstants.IDS_MF_ERR_14 : GNetErrorCodeStr = "Transfer Error"
            Case GNetErrorConstants.IDS_MF_ERR_15 : GNetErrorCodeStr = "Write Error"
            Case GNetErrorConstants.IDS_MF_ERR_16 : GNetErrorCodeStr = "Increment Error"
            Case GNetErrorConstants.IDS_MF_ERR_17 : GNetErrorCodeStr = "Decrement Error"
            Case GNetErrorConstants.IDS_MF_ERR_18 : GNetErrorCodeStr = "Read Error"
            Case GNetErrorConstants.IDS_MF_ERR_19 : GNetErrorCodeStr = "Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_20 : GNetErrorCodeStr = "Polling"
            Case GNetErrorConstants.IDS_MF_ERR_21 : GNetErrorCodeStr = "Framing Error"
            Case GNetErrorConstants.IDS_MF_ERR_22 : GNetErrorCodeStr = "Access Error"
            Case GNetErrorConstants.IDS_MF_ERR_23 : GNetErrorCodeStr = "Unknow Command"
            Case GNetErrorConstants.IDS_MF_ERR_24 : GNetErrorCodeStr = "Collision Error"
            Case GNetErrorConstants.IDS_MF_ERR_25 : GNetErrorCodeStr = "Initialize Error"
            Case GNetErrorConstants.IDS_MF_ERR_26 : GNetErrorCodeStr = "Interface Error"
            Case GNetErrorConstants.IDS_MF_ERR_27 : GNetErrorCodeStr = "Access Timeout"
            Case GNetErrorConstants.IDS_MF_ERR_28 : GNetErrorCodeStr = "No Bit Wise Anticollision"
            Case GNetErrorConstants.IDS_MF_ERR_29 : GNetErrorCodeStr = "Unknow"
            Case GNetErrorConstants.IDS_MF_ERR_30 : GNetErrorCodeStr = "Quit"
            Case GNetErrorConstants.IDS_MF_ERR_31 : GNetErrorCodeStr = "No Tag Error"
            Case GNetErrorConstants.IDS_MF_ERR_32 : GNetErrorCodeStr = "Check Failed"
            Case GNetErrorConstants.IDS_MF_ERR_33 : GNetErrorCodeStr = "Check Comp Error"
            Case GNetErrorConstants.IDS_MF_ERR_34 : GNetErrorCodeStr = "Receive Buffer Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_35 : GNetErrorCodeStr = "Send Byte NR"
            Case GNetErrorConstants.IDS_MF_ERR_36 : GNetErrorCodeStr = "Transmit Buffer Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_37 : GNetErrorCodeStr = "Baudrate Not Support"
            Case GNetErrorConstants.IDS_MF_ERR_38 : GNetErrorCodeStr = "Same Baudrate Required"
            Case GNetErrorConstants.IDS_MF_ERR_39 : GNetErrorCodeStr = "Wrong Parameter Value"
            Case GNetErrorConstants.IDS_MF_ERR_40 : GNetErrorCodeStr = "Break"
            Case GNetErrorConstants.IDS_MF_ERR_41 : GNetErrorCodeStr = "NY Implemented"
            Case GNetErrorConstants.IDS_MF_ERR_42 : GNetErrorCodeStr = "No Mifare RC500"
            Case GNetErrorConstants.IDS_MF_ERR_43 : GNetErrorCodeStr = "Mifrare RC500 Not Authenticate"
            Case GNetErrorConstants.IDS_MF_ERR_44 : GNetErrorCodeStr = "Wrong DES Mode"
            Case GNetErrorConstants.IDS_MF_ERR_45 : GNetErrorCodeStr = "Host Authenticate Failed"
            Case GNetErrorConstants.IDS_MF_ERR_46 : GNetErrorCodeStr = "Wrong Load Mode"
            Case GNetErrorConstants.IDS_MF_ERR_47 : GNetErrorCodeStr = "Wrong DES Key"
            Case GNetErrorConstants.IDS_MF_ERR_48 : GNetErrorCodeStr = "Key Load Failed"
            Case GNetErrorConstants.IDS_MF_ERR_49 : GNetErrorCodeStr = "FIFO Buffer Error"
            Case GNetErrorConstants.IDS_MF_ERR_50 : GNetErrorCodeStr = "Address Error"
            Case GNetErrorConstants.IDS_MF_ERR_51 : GNetErrorCodeStr = "DES Key Load Failed"
            Case GNetErrorConstants.IDS_MF_ERR_52 : GNetErrorCodeStr = "Wrong Select CNT"
            Case GNetErrorConstants.IDS_MF_ERR_53 : GNetErrorCodeStr = "Wrong Test Mode"
            Case GNetErrorConstants.IDS_MF_ERR_54 : GNetErrorCodeStr = "Test Failed"
            Case GNetErrorConstants.IDS_MF_ERR_55 : GNetErrorCodeStr = "Timeout Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_56 : GNetErrorCodeStr = "Command Abort"
            Case GNetErrorConstants.IDS_MF_ERR_57 : GNetErrorCodeStr = "Invalid Base"
            Case GNetErrorConstants.IDS_MF_ERR_58 : GNetErrorCodeStr = "Mifare RC500 Reset"
            Case GNetErrorConstants.IDS_MF_ERR_59 : GNetErrorCodeStr = "Wrong Value"
            Case GNetErrorConstants.IDS_MF_ERR_60 : GNetErrorCodeStr = "Value Error"
            Case GNetErrorConstants.IDS_MF_ERR_61 : GNetErrorCodeStr = "SAK Error"

            Case GNetErrorConstants.IDS_MF_ERR_224 : GNetErrorCodeStr = "Deny" '424 Deny 
            Case GNetErrorConstants.IDS_MF_ERR_228 : GNetErrorCodeStr = "Illegal" '428 Illegal 
            Case GNetErrorConstants.IDS_MF_ERR_230 : GNetErrorCodeStr = "Overrun" '430 Overrun CRC Error 
            Case GNetErrorConstants.IDS_MF_ERR_231 : GNetErrorCodeStr = "CRC Error" '431 CRC Error 
            Case GNetErrorConstants.IDS_MF_ERR_237 : GNetErrorCodeStr = "Out of memory" '437 Out of memory 
            Case GNetErrorConstants.IDS_MF_ERR_238 : GNetErrorCodeStr = "Out of range" '438 Out of range
            Case GNetErrorConstants.IDS_MF_ERR_239 : GNetErrorCodeStr = "Unknown" '439 Unknown
            Case GNetErrorConstants.IDS_GNET_ERR_UNKNOWN : GNetErrorCodeStr = "Unknown Error" '512 UNKNOWN ERROR
            Case GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE : GNetErrorCodeStr = "Port Closed" '513 Port Closed
            Case GNetErrorConstants.IDS_GNET_ERR_TIMEOUT : GNetErrorCodeStr = "Communication Timeout" '514 Comm Timeout
            Case GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE : GNetErrorCodeStr = "Lost Bytes" '515 Lost Bytes
            Case GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE : GNetErrorCodeStr = "Out Of Size" '516 Out Of Size
            Case GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR : GNetErrorCodeStr = "GNetPlus CRC16/GNet CheckSum Error" '517 CRC16 or Sum Error
            Case GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE : GNetErrorCodeStr = "Waiting the Command Finish" '518 Waitting the Command Done
            Case GNetErrorConstants.IDS_GNET_ERR_USERCANCEL : GNetErrorCodeStr = "User Cancel" '519 User Cancel
            Case Else : GNetErrorCodeStr = "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' The raw code, including values copied from a device reply that have no enum member.
    ''' </summary>
    Public Function GNetErrorCode() As Integer
        GNetErrorCode = m_iGNetErrorCode
    End Function

    Public Event OnComm(ByRef oSender As CYTEREN.IO.ISerialPort, ByVal iCommEvent As ICommunicationPort.CommEventConstants)
    ''' <summary>
    ''' Forwards the port's OnComm event unchanged to users of this class.
    ''' </summary>
    Private Sub m_oCommPort_OnComm(ByRef oSender As CYTEREN.IO.ISerialPort, ByVal iCommEvent As ICommunicationPort.CommEventConstants) Handles m_oCommPort.OnComm
        RaiseEvent OnComm(oSender, iCommEvent)
    End Sub
    Public Event OnGNetPlus(ByVal lEvent As Long)
    Public Event OnGNetEvent(ByVal szEvent As String)
    Public Event OnPort(ByVal iAction As ICommunicationPort.CommPortEventConstants, ByVal CommPort As Short)
    ''' <summary>
    ''' Forwards the port's OnPort event unchanged.
    ''' </summary>
    Private Sub m_oCommPort_OnPort(ByVal iAction As ICommunicationPort.CommPortEventConstants, ByVal CommPort As Short) Handles m_oCommPort.OnPort
        RaiseEvent OnPort(iAction, CommPort)
    End Sub
    ''' <summary>
    ''' Receiver events are passed to the overridable doReceiverEvent so derived classes can handle
    ''' the bytes differently.
    ''' </summary>
    Private Sub m_oReceiver_OnGNetPlusEvent(ByVal bValue() As System.Byte) Handles m_oReceiver.OnGNetPlusEvent
        doReceiverEvent(bValue)
    End Sub
    ''' <summary>
    ''' The default handler decodes the bytes as ASCII and raises OnGNetEvent with the resulting
    ''' string.
    ''' </summary>
    Protected Overridable Sub doReceiverEvent(ByVal bValue() As Byte)
        RaiseEvent OnGNetEvent(m_oEncode.GetString(bValue, 0, bValue.Length))
    End Sub

    ''' <summary>
    ''' Applies the same port settings as the constructor. It keeps any existing reply package and
    ''' receiver, so replies stored in the receiver survive a port change, and then attaches the
    ''' receiver to the new port.
    ''' </summary>
    Public Sub setCommPort(ByRef oComm As ICommunicationPort)
        m_oCommPort = oComm
        With m_oCommPort
            .Settings = "19200,N,8,1"
            .InBufferSize = 1024
            .OutBufferSize = 1024

        End With
        If m_tGNetPlus Is Nothing Then
            m_tGNetPlus = New GNetPlusPackage
        End If
        If m_oReceiver Is Nothing Then
            m_oReceiver = New GNetPlusBufferReceiver(m_tGNetPlus)
        End If
        m_oCommPort.setReceiver(m_oReceiver)
    End Sub

    ' Return the Port is Assigned to Communication System
    Public Function isCommPortSet() As Boolean
        isCommPortSet = m_oCommPort IsNot Nothing
    End Function
End Class
