' Drives a test form for a fingerprint reader (SFReader) and a contactless card reader (SFMAD),
' plus a list of addressed readers that are polled for buffered data. Enroll, verify and identify
' run through frmTCFinger, which reports back through clsResult objects whose OnResult events are
' handled here. An auto test chains the fingerprint steps through m_szAutoStep: each handler
' writes the next step name only on success, and timerAuto clicks the matching button. The chain
' needs this order: enroll fills m_bFingerBuffers for verify and store, and store sets m_iFingerID
' for identify, user data, delete and read. Card issue enrolls a finger, then writes the template
' and an application block to the card; the polling path keeps ReaderContent items in lstReaders
' and uses m_bPolling to stop polls from overlapping.
Imports CYTEREN.NCF

Public Class frmSmaFingerTester
    ''' <summary>
    ''' One entry in lstReaders: a reader's slave address (RID), its 4-byte id, and the count of
    ''' buffers it reported. ToString produces the text the list shows, and Polling() searches that
    ''' text.
    ''' </summary>
    Class ReaderContent
        Private iRID As Integer
        ''' <summary>
        ''' Holds the id in big-endian order. Every setter copies into this same 4-byte array rather
        ''' than replacing it, so the array returned by XID keeps its identity.
        ''' </summary>
        Private bXID(3) As Byte
        Private iBufferCount As Integer
        Private bBuffer() As Byte

        ''' <summary>
        ''' Spinner phase in the range 0..4. Only the Polling setter advances it.
        ''' </summary>
        Private iCheckPolling As Integer

        ''' <summary>
        ''' The number is stored big-endian through XIDInt, so 258 becomes 00 00 01 02.
        ''' </summary>
        Public Sub New(ByVal iXID As Integer)
            XIDInt = iXID
        End Sub

        ''' <summary>
        ''' Parses the text as hex. Text that parses to 0 leaves the id at all-zero bytes.
        ''' </summary>
        Public Sub New(ByVal szXID As String)
            XIDStr = szXID
        End Sub


        Property RID() As Integer
            Get
                Return iRID
            End Get
            Set(ByVal value As Integer)
                iRID = value
            End Set
        End Property

        Property XID() As Byte()
            Get
                Return bXID
            End Get
            Set(ByVal value As Byte())
                ' An array of any length other than 4 is ignored and leaves the id unchanged.
                If value.Length = 4 Then
                    Array.Copy(value, bXID, 4)
                End If
            End Set
        End Property

        Property XIDStr() As String
            Get
                Dim sXID As String
                ' ToString of 4 bytes yields dash-separated pairs such as "00-00-01-02". Removing
                ' the dashes gives "00000102", the form isExistReader compares.
                sXID = BitConverter.ToString(bXID, 0, 4)
                Return Replace(sXID, "-", "")
            End Get
            Set(ByVal value As String)
                ' Val reads the text as hex because of the "&H" prefix. A result of 0, including
                ' from non-hex text, skips the update.
                If Val("&H" & value) <> 0 Then
                    Dim bTemp() As Byte
                    ' GetBytes of a Long yields 8 bytes. Reversing them puts the high byte first,
                    ' and the copy keeps the last 4, the low half. For example, "1234" gives 00 00
                    ' 12 34.
                    bTemp = BitConverter.GetBytes(CLng(Val("&H" & value)))
                    Array.Reverse(bTemp)
                    Array.Copy(bTemp, bTemp.Length - 4, bXID, 0, 4)
                End If
            End Set
        End Property

        Property XIDInt() As Integer
            Get
                ' Copies into a temporary before reversing, so bXID itself stays big-endian.
                Dim bTemp(3) As Byte
                Array.Copy(bXID, bTemp, 4)
                Array.Reverse(bTemp)
                Return BitConverter.ToInt32(bTemp, 0)
            End Get
            Set(ByVal value As Integer)
                Dim bTemp() As Byte
                ' Integer GetBytes gives exactly 4 bytes, so the copy offset bTemp.Length - 4 is
                ' 0. Reversing makes 258 stored as 00 00 01 02, and the getter reverses again to
                ' get 258 back.
                bTemp = BitConverter.GetBytes(value)
                Array.Reverse(bTemp)
                Array.Copy(bTemp, bTemp.Length - 4, bXID, 0, 4)
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' Choose is 1-based, so phase 0..4 maps to the five spinner strings. Text looks like
            ' "3,258(2) |". The comma right after RID lets Polling find "3," without also matching
            ' RID 31.
            Return RID & "," & XIDInt & "(" & BufferCount & ")" & Choose(iCheckPolling + 1, "  ", "--", " \", " |", " /")
        End Function

        Property BufferCount() As Integer
            Get
                Return iBufferCount
            End Get
            Set(ByVal value As Integer)
                iBufferCount = value
            End Set
        End Property

        WriteOnly Property Polling() As Boolean
            Set(ByVal value As Boolean)
                ' Setting False does nothing, so refreshes from getReadersData leave the spinner
                ' where it is. Each True steps it once and wraps from 4 back to 0.
                If value Then
                    iCheckPolling = iCheckPolling + 1
                    iCheckPolling = iCheckPolling Mod 5
                End If
            End Set
        End Property

        Property LastBuffer() As Byte()
            Get
                Return bBuffer
            End Get
            Set(ByVal value As Byte())
                ' Stores the reference given, with no copy.
                bBuffer = value
            End Set
        End Property
    End Class

    Public WithEvents m_oSFReader As SFReader
    Public WithEvents m_oMFReader As SFMAD

    ''' <summary>
    ''' The three WithEvents result holders are replaced before each request, which moves the
    ''' OnResult handler to the new object.
    ''' </summary>
    Private WithEvents m_oFPEnrollResult As clsResult
    Private WithEvents m_oFPVerifyResult As clsResult
    Private WithEvents m_oFPIdentifyResult As clsResult

    Private m_bIsShowFinger As Boolean
    ''' <summary>
    ''' Fingerprint id returned by StoreFinger. Identify, user data, delete and read finger all act
    ''' on it.
    ''' </summary>
    Private m_iFingerID As Integer
    Private m_lFingerBufferCount As Long
    Private m_iIssueMachine As Integer
    ''' <summary>
    ''' Template from the last successful enroll. Verify and store both send it to the reader.
    ''' </summary>
    Private m_bFingerBuffers() As Byte

    Private m_bAuto As Boolean
    Public m_bTCFingerClose As Boolean
    ''' <summary>
    ''' Either a bare step name or "Delete All,n", where n is the tick counter. timerAuto reads and
    ''' clears it.
    ''' </summary>
    Private m_szAutoStep As String
    Private m_szAppTitle As String
    ''' <summary>
    ''' Port confirmed by cmdConnect; empty after a failed connect. Later AutoScan calls receive it.
    ''' </summary>
    Private m_szSetPort As String

    ''' <summary>
    ''' Separate result holder so card issue gets its own OnResult handler rather than the plain
    ''' enroll one.
    ''' </summary>
    Private WithEvents m_oFPEnrollResult2 As clsResult

    ''' <summary>
    ''' Next slave address addXID will assign. It rises only after SetSlaveAddr succeeds.
    ''' </summary>
    Private m_iNewRID As Integer
    Private m_bContinuePolling As Boolean
    ''' <summary>
    ''' Re-entry guard. Polling pumps messages with DoEvents, so a timer tick or button click could
    ''' otherwise start a second poll inside the first.
    ''' </summary>
    Private m_bPolling As Boolean

    Private Sub cmdAutoTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAutoTest.Click

        ' -1 in both values lets AutoScan accept any machine type and model; on success they hold
        ' what was found.
        Dim iReaderType As SFReader.MachineTypeConstants = -1
        Dim iReaderModal As SFReader.ReaderModal = -1

        If m_oSFReader.AutoScan(iReaderType, iReaderModal, m_szSetPort) Then
            txtResult.SelectedText = IIf(iReaderModal = SFReader.ReaderModal.SF500, "SF500 series", "SF600 series") & " " & IIf(iReaderType = SFReader.MachineTypeConstants.PROGRAMMER, "Programmer", "Reader")
            txtResult.SelectedText = vbNewLine & "Delete All Fingerprints..."
            Cursor.Current = Cursors.WaitCursor
            ' While this step is set, timerAuto re-arms it with a counter and prints a dot every
            ' 50 or so ticks, as progress for the Delete call below.
            m_szAutoStep = "Delete All"
            m_oSFReader.Delete(65535)
            Cursor.Current = Cursors.Default
            txtResult.SelectedText = "OK"
            m_bAuto = True
            ' Overwrites the "Delete All" progress step, so the next tick starts the chain at
            ' cmdInfo.
            m_szAutoStep = "Info"
        Else
            MsgBox("Do not find SmaFinger Reader!", vbOKOnly, "No Reader")
        End If
    End Sub

    ''' <summary>
    ''' Returns the fingerprint reader to auto mode if its port is open, and closes the card
    ''' reader's port, before the form goes away.
    ''' </summary>
    Private Sub frmSmaFingerTester_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not m_oSFReader Is Nothing Then
            If m_oSFReader.CommPort.PortOpen Then
                m_oSFReader.AutoMode(True)
            End If
        End If

        If Not m_oMFReader Is Nothing Then
            If m_oMFReader.MFReader.CommPort.PortOpen Then
                m_oMFReader.MFReader.CommPort.PortOpen = False
            End If
        End If
    End Sub

    Private Sub frmSmaFingerTester_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim szTemp As String
        Dim i As Integer

        m_szAppTitle = "Test SmaFinger"
        m_oSFReader = New SFReader
        m_oMFReader = New SFMAD
        m_bAuto = False
        m_bTCFingerClose = True
        m_bContinuePolling = False


        ' Probes indexes 0..255 and keeps only names that start with "COM", skipping any already
        ' listed.
        For i = 0 To 255
            szTemp = m_oSFReader.CommPort.EnumCommPort(i)
            If Microsoft.VisualBasic.Left(szTemp, 3) = "COM" Then
                If Not cboCommport.Items.Contains(szTemp) Then cboCommport.Items.Add(szTemp)
            End If
        Next
        If cboCommport.Items.Count > 0 Then cboCommport.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Enables enroll after the information lines are shown. In auto mode it queues the enroll
    ''' step.
    ''' </summary>
    Private Sub cmdInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInfo.Click
        showResult("Information : " & m_oSFReader.Baudrate)
        showResult("Information : " & m_oSFReader.GetVersion())
        showResult("Information : Max BIO Timeout = " & m_oSFReader.BIOTimeout)
        showResult("Information : Max Template Size = " & m_oSFReader.MaxTemplateSize)
        showResult("Information : Max Template Count on Card = " & m_oSFReader.MaxTemplateOnCard)
        showResult("Information : Max Template Count on Reader = " & m_oSFReader.MaxTemplateOnReader)
        cmdEnrollFP.Enabled = True
        If m_bAuto Then m_szAutoStep = "EnrollFP"
    End Sub

    ''' <summary>
    ''' Assigning SelectedText inserts at the caret and replaces any selection. Pass False to
    ''' continue on the current line, as the "OK/NG" suffixes do.
    ''' </summary>
    Private Sub showResult(ByVal szResult As String, Optional ByVal bNewLine As Boolean = True)
        If bNewLine Then txtResult.SelectedText = vbNewLine
        txtResult.SelectedText = szResult
    End Sub

    Private Sub cmdEnrollFP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEnrollFP.Click
        ' Assigning a new object to the WithEvents field detaches the handler from any earlier
        ' result. A late event from an old request is therefore not seen.
        m_oFPEnrollResult = Nothing
        m_oFPEnrollResult = New clsResult

        frmTCFinger.m_oParent = Me
        frmTCFinger.ShowFinger(m_oSFReader, m_oFPEnrollResult, False)
    End Sub

    Private Sub m_oFPEnrollResult_OnResult() Handles m_oFPEnrollResult.OnResult
        Dim bSuccess As Boolean = False

        m_bIsShowFinger = True

        ' Value entries are read only when Result is true. On failure the earlier template stays
        ' in m_bFingerBuffers.
        If m_oFPEnrollResult.Result Then
            m_lFingerBufferCount = m_oFPEnrollResult.Value("FingerBufferCount")
            m_bFingerBuffers = m_oFPEnrollResult.Value("FingerBuffers")
            m_iIssueMachine = m_oFPEnrollResult.Value("IssueMachine")
            bSuccess = True
        End If
        showResult("Enroll Finger : " & IIf(bSuccess, "OK", "NG"))
        If bSuccess Then
            cmdVerifyFP.Enabled = True
            If m_bAuto Then m_szAutoStep = "VerifyFP"
        End If
    End Sub

    Private Sub cmdVerifyFP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVerifyFP.Click
        m_oFPVerifyResult = Nothing
        m_oFPVerifyResult = New clsResult

        frmTCFinger.m_oParent = Me
        ' Compares a live finger against the template saved by the last enroll.
        frmTCFinger.VerifyFinger(m_oSFReader, m_oFPVerifyResult, m_bFingerBuffers)

    End Sub

    Private Sub m_oFPVerifyResult_OnResult() Handles m_oFPVerifyResult.OnResult
        Dim bSuccess As Boolean = False

        ' Both the request and the match must succeed. A completed request with VerifyResult false
        ' still counts as NG.
        If m_oFPVerifyResult.Result Then
            If m_oFPVerifyResult.Value("VerifyResult") Then
                bSuccess = True
            End If
        End If
        showResult("Verify Finger : " & IIf(bSuccess, "OK", "NG"))
        If bSuccess Then
            cmdStoreFP.Enabled = True
            If m_bAuto Then m_szAutoStep = "StoreFP"
        End If
    End Sub

    Private Sub cmdStoreFP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStoreFP.Click
        Dim bSuccess As Boolean

        ' StoreFinger returns the id it used. Any value below 0 is treated as failure, but it is
        ' still written to m_iFingerID.
        m_iFingerID = m_oSFReader.StoreFinger(m_bFingerBuffers)

        bSuccess = (m_iFingerID > -1)
        If bSuccess Then showResult("Stroe Finger : FID = " & m_iFingerID)
        showResult(" Stroe Finger" & IIf(bSuccess, "OK", "NG"), False)


        If (bSuccess) Then
            cmdIdentifyFP.Enabled = True
            If m_bAuto Then m_szAutoStep = "IdentifyFP"
        End If
    End Sub

    ''' <summary>
    ''' Identify finger data from reader.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub cmdIdentifyFP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIdentifyFP.Click
        m_oFPIdentifyResult = Nothing
        m_oFPIdentifyResult = New clsResult

        frmTCFinger.m_oParent = Me
        frmTCFinger.Identify(m_oSFReader, m_oFPIdentifyResult)
    End Sub

    Private Sub m_oFPIdentifyResult_OnResult() Handles m_oFPIdentifyResult.OnResult
        Dim bSuccess As Boolean = False
        Dim iFID As Integer

        If m_oFPIdentifyResult.Result Then
            If m_oFPIdentifyResult.Value("IdentifyResult") Then
                iFID = m_oFPIdentifyResult.Value("FingerID")
                bSuccess = True
            End If
        End If
        ' A match counts only if it is the finger stored in this run. Identifying some other
        ' stored id is reported as NG.
        If bSuccess Then bSuccess = (m_iFingerID = iFID)
        If bSuccess Then showResult("Identify : FID = " & iFID)
        showResult(" Identify Finger " & IIf(bSuccess, "OK", "NG"), False)
        If bSuccess Then
            cmdUserData.Enabled = True
            If m_bAuto Then m_szAutoStep = "CheckUserData"
        End If
    End Sub

    ''' <summary>
    ''' Checks the user data.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub cmdUserData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUserData.Click
        Dim bSuccess As Boolean
        Dim iFID As Integer
        Dim bData() As Byte
        Dim bUserData(6) As Byte
        ' A programmer-type reader skips the user data check and still passes, so the chain
        ' continues.
        If (m_oSFReader.MachineType = SFReader.MachineTypeConstants.PROGRAMMER) Then
            showResult("Check User Data : Programer don't check UserData")
            bSuccess = True
        Else
            ' Seven bytes: the year split into hundreds and remainder so each part fits in a byte,
            ' then month, day, hour, minute and second. Now() is read separately for each field.
            bUserData(0) = Year(Now()) \ 100
            bUserData(1) = Year(Now()) Mod 100
            bUserData(2) = Month(Now())
            bUserData(3) = Day(Now())
            bUserData(4) = Hour(Now())
            bUserData(5) = Minute(Now())
            bUserData(6) = Second(Now())
            bSuccess = m_oSFReader.SetUserData(m_iFingerID, 1, bUserData)
            bData = m_oSFReader.GetUserData(m_iFingerID).bUserData
            ' Arrays compare by reference, so both are turned into hex strings. Success depends on
            ' this read-back comparison, which overwrites the SetUserData result.
            bSuccess = (BitConverter.ToString(bData) = BitConverter.ToString(bUserData))
            If (bSuccess) Then
                ' Searching by the same data must return the stored id. Another id holding
                ' identical bytes would make this check NG.
                iFID = m_oSFReader.FindFID(1, bUserData, True)
                bSuccess = (iFID > -1)
                If bSuccess Then bSuccess = (iFID = m_iFingerID)
            End If
            If bSuccess Then showResult("Check User Data : FID = " & m_iFingerID)
            showResult(" Check User Data " & IIf(bSuccess, "OK", "NG"), False)
        End If

        If bSuccess Then
            cmdDeleteFP.Enabled = True
            If m_bAuto Then m_szAutoStep = "DeleteFP"
        End If
    End Sub

    Private Sub cmdDeleteFP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteFP.Click
        Dim bSuccess As Boolean

        bSuccess = m_oSFReader.Delete(m_iFingerID)
        showResult("Delete Finger : " & m_iFingerID & " " & IIf(bSuccess, "OK", "NG"))

        If (bSuccess) Then
            If (m_bAuto) Then
                MsgBox("Test Success!!", vbOKOnly, "Auto Test")
            End If
        End If

        ' Puts the reader back in auto mode and closes its port. Commands after this must
        ' reconnect, which the buzzer, count and read handlers do through AutoScan.
        If m_oSFReader.CommPort.PortOpen Then
            m_oSFReader.AutoMode(True)
        End If
        m_oSFReader.CommPort.PortOpen = False
    End Sub


    Private Sub cmdBuzzer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBuzzer.Click
        ' OrElse means AutoScan runs only when the port is closed. -1 lets it accept any reader
        ' type and model.
        If m_oSFReader.CommPort.PortOpen OrElse m_oSFReader.AutoScan(-1, -1, m_szSetPort) Then
            MsgBox(m_oSFReader.Buzzer(5, 3, 50))
        Else
            MsgBox("Do not find SmaFinger Reader!", vbOKOnly, "No Reader")
        End If

    End Sub

    Private Sub cmdFingerCount_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFingerCount.Click
        If m_oSFReader.CommPort.PortOpen OrElse m_oSFReader.AutoScan(-1, -1, m_szSetPort) Then
            MsgBox(m_oSFReader.GetFingerCount())
        Else
            MsgBox("Do not find SmaFinger Reader!", vbOKOnly, "No Reader")
        End If

    End Sub

    Private Sub timerAuto_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerAuto.Tick
        Dim szStep As String
        Dim iCount As Integer

        ' A step is taken once: the name is cleared before the button is clicked. A handler that
        ' sets the next step during the click is therefore not wiped. A failed step sets nothing,
        ' and the chain stops there.
        If m_szAutoStep <> "" Then

            If InStr(m_szAutoStep, ",") > 0 Then
                szStep = Split(m_szAutoStep, ",")(0)
                ' The counter exists only in "Delete All,n". For bare names iCount stays 0.
                iCount = Split(m_szAutoStep, ",")(1)
            Else
                szStep = m_szAutoStep
            End If
            m_szAutoStep = ""
            Select Case szStep
                Case "Info"
                    cmdInfo.PerformClick()
                Case "EnrollFP"
                    cmdEnrollFP.PerformClick()
                Case "VerifyFP"
                    cmdVerifyFP.PerformClick()
                Case "StoreFP"
                    cmdStoreFP.PerformClick()
                Case "IdentifyFP"
                    cmdIdentifyFP.PerformClick()
                Case "CheckUserData"
                    cmdUserData.PerformClick()
                Case "DeleteFP"
                    cmdDeleteFP.PerformClick()
                Case "Delete All"
                    ' Trace: counter 0 gives "Delete All,1", and so on. When it passes 50 it
                    ' resets to 1 and a dot is printed, so one dot appears about every 50 ticks.
                    If iCount > 50 Then
                        iCount = 1
                        txtResult.SelectedText = "."
                    End If

                    m_szAutoStep = "Delete All," & iCount + 1
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Auto scan Mifare Reader for USB interface 
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub cmdAutoScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAutoScan.Click
        Dim szPort As String = ""
        Dim szError As String = ""

        Cursor.Current = Cursors.WaitCursor

        ' The card reader scans for itself. On success the window title shows the port it found.
        If (m_oMFReader.AutoScan(, szError) = True) Then
            Cursor.Current = Cursors.Default

            Me.Text = m_szAppTitle + " MF RWD ON " + m_oMFReader.MFReader.CommPort.PortName

            'Connect straight to the card reader
            m_oMFReader.MFReader.mfRequestEx()
            'Change to auto mode.
            m_oMFReader.MFReader.mfAutoMode(True)
        Else
            Cursor.Current = Cursors.Default
            MsgBox("Do not find Mifare Reader!", vbOKOnly, "No Reader")
        End If
    End Sub

    Private Sub cmdFormat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFormat.Click
        ' Format sets the keys, selects the card, formats it, and then assigns application ids in
        ' a fixed order. Each step runs only if the one before succeeded, so a failure leaves the
        ' later ids unassigned.
        With m_oMFReader
            Cursor.Current = Cursors.WaitCursor

            'Config the basic key setting or the default key value, this setting is required.
            .MadAdminKey = "FFFFFFFFFFF0"
            .AppAdminKey = "FFFFFFFFFFF1"
            .AppUserKey = "FFFFFFFFFFF2"
            ' The same key set and AID are used by cmdReadBlock and cmdWriteBlock, so all three
            ' handlers address the same application.
            .AppAID = 4703

            'Try to connect to the mifare card, the connect interface will connect to the card and also check the card is formatted
            'or not.
            If .MFReader.mfSelectCardEx() Then
                'Add the key value for trying, this is optional, you can try this function to find what kind of key value setting
                'is using on the same system.
                .MFReader.mfAddTryKey("FFFFFFFFFFF2")
                .MFReader.mfAddTryKey("FFFFFFFFFFF3")
                .MFReader.mfAddTryKey("FFFFFFFFFFF4")
                .MFReader.mfAddTryKey("FFFFFFFFFFF5")
                .MFReader.mfAddTryKey("FFFFFFFFFFF6")
                .MFReader.mfAddTryKey("FFFFFFFFFFF7")
                .MFReader.mfAddTryKey("FFFFFFFFFFF8")
                'Process the format action.
                'Remind: Formate the card will reset all data exist on the card. All user data will be lost.
                'If you formate the card by enable the enforce format, the card will formate the card
                'with the default bit format. Otherwise, the card will format the card with previous setting
                'bit format. The OEM code is "0001"
                If (.madFormat(, True, , "0001")) Then

                    MsgBox("Format OK")

                    'Write the setting of AID, you can assign the AID for application or for fingerprint
                    'by AssignAID function: AssignAID(Code, AID, Key, KeyType, AppType)

                    'AID size is limit in 0xFFF range, means can setup the data from 000 ~ FFF
                    'at of Fingerprint AID, the AID should be hard map as 0x4839XXX, and can setup the 
                    'XXX to meanning OEM or system code, 

                    'Here assign the para for Application writing, this is required function
                    If .AssignAID(SFMAD.AssignCode.ApplicationAID, "", "FFFFFFFFFFFF") Then

                        MsgBox("Assign APP AID OK")
                        'Sample create User AID with key value 0xFFFFFFFFFFF2.
                        If .AssignAID(SFMAD.AssignCode.FunctionAID, "1000", "FFFFFFFFFFF2") Then

                            MsgBox("Assign 1000 OK")

                            If .AssignAID(SFMAD.AssignCode.FunctionAID, "1001", "FFFFFFFFFFF3") Then

                                MsgBox("Assign 1001 OK")

                                If .AssignAID(SFMAD.AssignCode.FunctionAID, "1002", "FFFFFFFFFFF4") Then

                                    MsgBox("Assign 1002 OK")

                                    If .AssignAID(SFMAD.AssignCode.FunctionAID, "1003", "FFFFFFFFFFF5") Then

                                        MsgBox("Assign 1003 OK")

                                        If .AssignAID(SFMAD.AssignCode.FunctionAID, "1004", "FFFFFFFFFFF6") Then

                                            MsgBox("Assign 1004 OK")

                                            If .AssignAID(SFMAD.AssignCode.FunctionAID, "1005", "FFFFFFFFFFF7") Then

                                                MsgBox("Assign 1005 OK")

                                                If .AssignAID(SFMAD.AssignCode.FunctionAID, "1006", "FFFFFFFFFFF8") Then

                                                    MsgBox("Assign 1006 OK")

                                                    If .AssignAID(SFMAD.AssignCode.FingerprintAID, "", "FFFFFFFFFFFF") Then

                                                        MsgBox("Assign Fingerprint AID OK")

                                                    End If

                                                End If

                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        End If

                    End If

                End If
            End If

            ' Runs whether or not the select, format or assignments succeeded, so the reader
            ' always returns to card detection.
            m_oMFReader.MFReader.mfAutoMode(True)
            Cursor.Current = Cursors.Default
        End With

    End Sub


    ''' <summary>
    ''' Events other than absent and present give an empty string, so the log line ends after the
    ''' colon.
    ''' </summary>
    Private Function getCardEventString(ByVal iEvent As MifareReader.iCARD_EVENTS) As String
        Dim szEventString As String = ""

        Select Case iEvent
            Case MifareReader.iCARD_EVENTS.EVENT_CARD_ABSENT
                szEventString = "Card Remove"
            Case MifareReader.iCARD_EVENTS.EVENT_CARD_PRESENT
                szEventString = "Card Present"
        End Select
        Return szEventString
    End Function

    Private Sub m_oMFReader_OnCardEvent(ByVal iEvent As MifareReader.iCARD_EVENTS) Handles m_oMFReader.OnCardEvent
        showResult("Card Event : " & getCardEventString(iEvent))
    End Sub

    Private Sub m_oMFReader_OnComm() Handles m_oMFReader.OnComm
    End Sub

    Private Sub m_oMFReader_OnGNetEvent(ByVal szEvent As String) Handles m_oMFReader.OnGNetEvent

    End Sub

    Private Sub m_oMFReader_OnGNetPlus(ByVal lEvent As Long) Handles m_oMFReader.OnGNetPlus


    End Sub

    Private Sub m_oMFReader_OnMessages(ByVal iMsgType As MAD.MessageType, ByVal szMessage As String, ByVal iMessage As Integer) Handles m_oMFReader.OnMessages


        ' Only progress messages from these three operations move the bar. iMessage must lie
        ' within progBar's Minimum..Maximum, or setting Value throws.
        If iMsgType = MAD.MessageType.NORMAL_MESSAGE Then
            Select Case szMessage
                Case "Format", "AssignAID", "SetData"
                    progBar.Value = iMessage
            End Select

        End If

    End Sub


    Private Sub cmdCardIssue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCardIssue.Click
        ' Issue needs the card reader's port open (from cmdAutoScan) and a recognised card. The
        ' fingerprint step then runs and finishes in m_oFPEnrollResult2_OnResult.
        If m_oMFReader.MFReader.CommPort.PortOpen Then
            'Connect straight to the card reader
            'Here we auto detecting the card type is Mifare or FeliCa 
            m_oMFReader.MFReader.mfSelectCardEx()

            ' An UNDEFINED card class means nothing usable answered the select, so no enroll is
            ' started.
            If Not (m_oMFReader.CurrentCard.CardClass = MifareCard.CardTypeConstants.UNDEFINED) Then

                'Show the finger display window for get finger template.
                m_oFPEnrollResult2 = Nothing
                m_oFPEnrollResult2 = New clsResult

                ' Un-lock application for user to write data.
                With m_oMFReader
                    'Config the basic key setting or the default key value, this setting is required.
                    .AppAdminKey = "FFFFFFFFFFF1"
                    .AppUserKey = "FFFFFFFFFFF2"
                    .AppAID = 4703
                End With

                frmTCFinger.m_oParent = Me
                frmTCFinger.ShowFinger(m_oSFReader, m_oFPEnrollResult2, False)


            Else
                MsgBox("Cannot find Card on Reader!")
            End If

            'Change to auto mode.
            'This will auto detection card from reader and also other RF command 
            m_oMFReader.MFReader.mfAutoMode(True)
        Else
            MsgBox("Cannot find RWD!")
        End If
    End Sub

    Private Sub m_oFPEnrollResult2_OnResult() Handles m_oFPEnrollResult2.OnResult
        ' These locals reuse the names of the form fields, so this handler leaves the template and
        ' machine values used by verify and store unchanged.
        Dim m_bFingerBuffers() As Byte = Nothing
        Cursor.Current = Cursors.WaitCursor
        m_bIsShowFinger = True

        Dim bSuccess As Boolean = False
        Dim m_iIssueMachine As Integer
        Dim m_lFingerBufferCount As Long

        If m_oFPEnrollResult2.Result Then
            m_lFingerBufferCount = m_oFPEnrollResult2.Value("FingerBufferCount")
            m_bFingerBuffers = m_oFPEnrollResult2.Value("FingerBuffers")
            m_iIssueMachine = m_oFPEnrollResult2.Value("IssueMachine")
            bSuccess = True
        End If

        ' The fingerprint reader is put back in auto mode and its port closed before the card
        ' writes, so later fingerprint commands must reconnect.
        m_oSFReader.AutoMode(True)
        m_oSFReader.CommPort.PortOpen = False

        frmTCFinger.Visible = False

        ' Write Fingerprint data to Card.
        If (bSuccess) Then
            Dim oFingerprint As FingerprintData

            oFingerprint = New FingerprintData
            With oFingerprint
                .Type = m_iIssueMachine
                .Action = FingerprintData.FPAction.ENROLL_FP_BKUP
                .FingerNO = FingerprintData.FPNoNum.FP1_NUM
                .FingerSize = m_lFingerBufferCount
                .FingerDatas = m_bFingerBuffers
            End With
            bSuccess = m_oMFReader.writeFPBlock(oFingerprint)
        End If

        ' Write APP data.
        If (bSuccess) Then
            Dim oAppData As ApplicationData = New ApplicationData
            With oAppData.UserDataEx

                .setWGSetting(, , 0)
                .setWiegandValue(12345D, 100D)

                ' Serialises the configured user data back into the application data before the
                ' write.
                oAppData.UserDataEx = .ToArray()

            End With

            bSuccess = m_oMFReader.writeAPPBlock(oAppData)
        End If

        Cursor.Current = Cursors.Default
        MsgBox("Issue " & IIf(bSuccess, "OK", "NG"))
    End Sub

    Private Sub cmdConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdConnect.Click
        Dim szPort As String
        Dim iReaderModalNo As SFReader.ModalNo
        Dim iReaderType As SFReader.MachineTypeConstants
        Dim iReaderModal As SFReader.ReaderModal

        Cursor.Current = Cursors.WaitCursor
        ' Only names starting with "COM" are tried, so an empty combo box gives the "Please Select
        ' Commport" line.
        szPort = cboCommport.Text
        m_szSetPort = ""

        If Microsoft.VisualBasic.Left(szPort, 3) = "COM" Then
            m_oSFReader.CommPort.Settings = "38400"

            ' -1 for both filters lets checkPort accept any type and model it recognises.
            iReaderType = -1
            iReaderModal = -1

            If checkPort(szPort, iReaderType, iReaderModal, iReaderModalNo) Then
                showResult("SmaFinger Connect OK")
                showResult("Reader Type :" & IIf(iReaderType = SFReader.MachineTypeConstants.PROGRAMMER, "Programmer", "Reader"))
                ' Choose is 1-based and the value is offset by 2, so a model number of -1 picks
                ' "None" and 0 picks "SF500". A value beyond the list gives Nothing.
                showResult("Reader Modal :" & Choose(iReaderModalNo + 2, "None", "SF500", "SF500P", "SF600", "SF600P", "SF510", "SF510P", "SF610", "SF610P", "SF601", "SF601P", "SF600_SW", "SF610_8K"))
                m_szSetPort = szPort
                m_oSFReader.AutoScan(iReaderType, iReaderModal, szPort)
                ' Restarts slave address numbering for the multi-reader list at 1.
                m_iNewRID = 1
            Else
                showResult("SmaFinger Connect NG")
            End If
        Else
            showResult("Please Select Commport")
        End If
        Cursor.Current = Cursors.Default

    End Sub

    ''' <summary>
    ''' Opens the port, checks that a reader answers, and maps the first word of its version string
    ''' to a model. The result passes only if it fits the type and model filters, where -1 means
    ''' any. The port stays open only on success; the ByRef outputs change only then.
    ''' </summary>
    Private Function checkPort(ByVal szPort As String, ByRef iType As SFReader.MachineTypeConstants, ByRef iModal As SFReader.ReaderModal, ByRef iModalNO As SFReader.ModalNo) As Boolean
        Dim bValid As Boolean
        Dim szVersion As String
        Dim szTemp As String
        Dim iReaderModal As SFReader.ReaderModal
        Dim iReaderType As SFReader.MachineTypeConstants
        Dim iReaderModalNO As SFReader.ModalNo

        iReaderType = -1
        iReaderModal = -1
        bValid = False

        With m_oSFReader.CommPort
            .PortName = szPort
            .PortOpen = True

            If .PortOpen Then
                'Test Sma Finger Readers
                If m_oSFReader.Polling() <> -1 Then

                    szVersion = m_oSFReader.GetVersion()
                    ' Adding a space guarantees InStr finds one. "PGM-T0726P x" gives
                    ' "PGM-T0726P", a version with no space is kept whole, and an empty version
                    ' gives "".
                    szTemp = Microsoft.VisualBasic.Left(szVersion, InStr(1, szVersion & " ", " ") - 1)
                    Select Case szTemp
                        Case "PGM-T0726P"
                            iReaderModal = SFReader.ReaderModal.SF500
                            iReaderType = SFReader.MachineTypeConstants.PROGRAMMER
                            iReaderModalNO = SFReader.ModalNo.S500P
                        Case "PGM-T0695P"
                            iReaderModal = SFReader.ReaderModal.SF600
                            iReaderType = SFReader.MachineTypeConstants.PROGRAMMER
                            iReaderModalNO = SFReader.ModalNo.S600P

                        Case "PGM-T0726"
                            iReaderModal = SFReader.ReaderModal.SF500
                            iReaderType = SFReader.MachineTypeConstants.READER
                            iReaderModalNO = SFReader.ModalNo.S500

                        Case "PGM-T0695"
                            iReaderModal = SFReader.ReaderModal.SF600
                            iReaderType = SFReader.MachineTypeConstants.READER
                            iReaderModalNO = SFReader.ModalNo.S600

                        Case "PGM-T0852"
                            iReaderModal = SFReader.ReaderModal.SF500
                            iReaderType = SFReader.MachineTypeConstants.READER
                            iReaderModalNO = SFReader.ModalNo.SF600_FAS
                        Case "PGM-T0852P"
                            iReaderModal = SFReader.ReaderModal.SF500
                            iReaderType = SFReader.MachineTypeConstants.PROGRAMMER
                            iReaderModalNO = SFReader.ModalNo.SF600P_FAS

                        Case "PGM-T0859"
                            iReaderModal = SFReader.ReaderModal.SF600
                            iReaderType = SFReader.MachineTypeConstants.READER
                            iReaderModalNO = SFReader.ModalNo.SF500_8K
                        Case "PGM-T0859P"
                            iReaderModal = SFReader.ReaderModal.SF600
                            iReaderType = SFReader.MachineTypeConstants.PROGRAMMER
                            iReaderModalNO = SFReader.ModalNo.SF500P_8K
                        Case "PGM-T0854"
                            iReaderModal = SFReader.ReaderModal.SF600
                            iReaderType = SFReader.MachineTypeConstants.READER
                            iReaderModalNO = SFReader.ModalNo.SF600_AW
                        Case "PGM-T0851"
                            iReaderModal = SFReader.ReaderModal.SF600
                            iReaderType = SFReader.MachineTypeConstants.READER
                            iReaderModalNO = SFReader.ModalNo.SF600_SW

                        Case "PGM-T0851P"
                            iReaderModal = SFReader.ReaderModal.SF600
                            iReaderType = SFReader.MachineTypeConstants.PROGRAMMER
                            iReaderModalNO = SFReader.ModalNo.SF600P_SW

                        Case "PGM-T0870"
                            iReaderModal = SFReader.ReaderModal.SF600
                            iReaderType = SFReader.MachineTypeConstants.READER
                            iReaderModalNO = SFReader.ModalNo.SF610_8K
                    End Select

                    ' A version not listed above leaves the model at -1, so the port is rejected.
                    If iReaderModal <> -1 Then
                        ' Or and And here do not short-circuit, but every operand is a plain
                        ' comparison, so the result is the same.
                        If (iType = -1 Or iType = iReaderType) And (iModal = -1 Or iModal = iReaderModal) Then
                            iType = iReaderType
                            iModal = iReaderModal
                            iModalNO = iReaderModalNO
                            bValid = True
                        End If
                    End If
                End If
            End If

            If Not bValid Then .PortOpen = False
        End With

        Return bValid
    End Function

    Private Sub cmdReadBlock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReadBlock.Click
        Dim bData() As Byte
        With m_oMFReader

            Cursor.Current = Cursors.WaitCursor

            'Config the basic key setting or the default key value, this setting is required.
            .MadAdminKey = "FFFFFFFFFFF0"
            .AppAdminKey = "FFFFFFFFFFF1"
            .AppUserKey = "FFFFFFFFFFF2"
            .AppAID = 4703

            'Read APP block
            bData = .readAPPBlock(.AppAID)

            ' An empty or missing array counts as a failed read.
            If Not bData Is Nothing AndAlso bData.Length > 0 Then
                MsgBox("Read APP OK")
            Else
                MsgBox("Read APP NG")
            End If

            'Read Block.
            'The parameter nOID was changed from integer to byte data type.
            'Now it is checking whether or not the variable is out of range.
            'If the value of nOID is too big, there will be raised an exception.
            If .MFReader.mfReadEx(CByte((&H8 \ 4)), MifareCard.KeyTypeConstants.KEY_TYPE_A, "A0A1A2A3A4A5", (&H8 Mod 4), bData) Then
                MsgBox("Read Block OK")
            Else
                MsgBox("Read Block NG")
            End If

            'Change to auto mode.
            'This will auto detection card from reader and also other RF command 
            .MFReader.mfAutoMode(True)
        End With
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub cmdWriteBlock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdWriteBlock.Click
        Dim bData() As Byte

        With m_oMFReader
            Cursor.Current = Cursors.WaitCursor

            'Config the basic key setting or the default key value, this setting is required.
            .MadAdminKey = "FFFFFFFFFFF0"
            .AppAdminKey = "FFFFFFFFFFF1"
            .AppUserKey = "FFFFFFFFFFF2"
            .AppAID = 4703

            'Connect straight to the card reader
            If .MFReader.mfRequestEx(&H0) Then
                .madInitial(False)
                .MFReader.mfAddTryKey("FFFFFFFFFFF0")
                .MFReader.mfAddTryKey("FFFFFFFFFFF1")

                If .madFormat(, True, , "0001") Then
                    .AssignAID(SFMAD.AssignCode.ApplicationAID, "", "FFFFFFFFFFFF")
                End If
            End If

            'Write APP block
            ReDim bData(4)
            bData(0) = &H12
            bData(1) = &H34
            bData(2) = &H56
            bData(3) = &H78
            bData(4) = &H90

            If .writeAPPBlock(bData) Then
                MsgBox("Write APP OK")
            Else
                MsgBox("Write APP NG")
            End If

            'Write Block           
            'The parameter nOID was changed from integer to byte data type.
            'Now it is checking whether or not the variable is out of range.
            'If the value of nOID is too big, there will be raised an exception.
            If .MFReader.mfWriteEx(CByte((&H8 \ 4)), MifareCard.KeyTypeConstants.KEY_TYPE_B, "FFFFFFFFFFF0", (&H8 Mod 4), bData) Then
                MsgBox("Write Block OK")
            Else
                MsgBox("Write Block NG")
            End If

            Cursor.Current = Cursors.Default
        End With
    End Sub

    Private Sub cmdChangeLED_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdChangeLED.Click
        Dim bCommand(3) As Byte

        If MsgBox("Before test LED, please use 'Mifare Reader Utility' to setup 'Enable RS232 Command Set Control' setting in 'LED/Buzzer' tab. " & vbNewLine + "Are you ready?", MsgBoxStyle.Information + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Before Test") = MsgBoxResult.Yes Then

            ' The reader is taken out of auto mode and its settings set before raw bytes are
            ' written. The command frame is reused, and only byte 2 changes between sends.
            With m_oSFReader
                If .CommPort.PortOpen Then

                    .CommPort.Settings = "38400"
                    .AutoMode(False)

                    bCommand(0) = &H2       'STX
                    bCommand(1) = &H4A      'J
                    bCommand(2) = &H42      'B
                    bCommand(3) = &HD       'CR
                    .CommPort.Output = bCommand

                    'Red ON
                    bCommand(2) = &H38      '8
                    .CommPort.Output = bCommand
                    MsgBox("Red LED ON with Beep 3 Time")
                    'Green Led on(Blink), Beep 1 time
                    bCommand(2) = &H37      '7
                    .CommPort.Output = bCommand
                    MsgBox("Green LED ON with Beep 1 Time")

                    'Red OFF(Return to original config)  
                    bCommand(2) = &H30      '0
                    .CommPort.Output = bCommand

                    'RS232 OFF(Return to original config)
                    bCommand(2) = &H41      'A
                    .CommPort.Output = bCommand
                Else
                    MsgBox("Please connect SmaFinger Reader first!")
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Logs any receive buffer as dash-separated hex pairs. An empty or missing buffer logs only
    ''' the heading.
    ''' </summary>
    Private Sub m_oSFReader_OnComm() Handles m_oSFReader.OnComm
        Dim Buffer() As Byte

        showResult("SmaFinger OnComm")
        Buffer = m_oSFReader.CommPort.RxBuffer
        If Not Buffer Is Nothing AndAlso Buffer.Length > 0 Then
            showResult(BitConverter.ToString(Buffer))
        End If
    End Sub

    Private Sub cmdIsFormated_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIsFormated.Click

        ' Only the MAD admin key is set here. The check is read-only and does not return the
        ' reader to auto mode.
        With m_oMFReader

            'Config the basic key setting or the default key value, this setting is required.
            .MadAdminKey = "FFFFFFFFFFF0"
            'Connect straight to the card reader
            If .MFReader.mfRequestEx(&H0) Then
                .madInitial(False)

                showResult("MAD Format : " & .madIsMAD)
                showResult("AID List : " & Join(.madEnumAID(), ","))
                showResult("size of FP AID : " & .madGetAIDSize("4839"))
            End If

        End With
    End Sub

    Private Sub cmdMultiReaderTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMultiReaderTest.Click
        ' The two buttons each collapse the other test panel, so only one test mode is visible.
        splitTestTools.Panel1Collapsed = True
    End Sub

    Private Sub cmdNormalTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNormalTest.Click
        splitTestTools.Panel2Collapsed = True
    End Sub

    Private Sub cmdAddReader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddReader.Click
        ' IsNumeric keeps text like "abc" out, but decimals and signs still pass and are truncated
        ' by Val inside addXID.
        If txtXIDNo.Text <> "" AndAlso IsNumeric(txtXIDNo.Text) Then
            addXID(txtXIDNo.Text)
        End If
    End Sub

    Private Sub addXID(ByVal szXIDNo As String)
        Dim bReaderXID(3) As Byte
        Dim iReaderXID As Integer
        Dim oReader As ReaderContent

        ' Opens the port if needed and ensures numbering starts at 1 or above even if cmdConnect
        ' was never used.
        If Not m_oSFReader.CommPort.PortOpen Then
            m_oSFReader.CommPort.PortOpen = True
            m_oSFReader.CommPort.Settings = "38400"
            If m_iNewRID < 1 Then m_iNewRID = 1
        End If

        If m_oSFReader.CommPort.PortOpen Then
            With m_oSFReader
                ' Val reads the text as decimal, unlike XIDStr, which reads hex. "258" is stored
                ' as 00 00 01 02.
                iReaderXID = Val(szXIDNo)
                oReader = New ReaderContent(iReaderXID)
                bReaderXID = oReader.XID
                ' Duplicates are decided by the 4-byte id. Adding an id that is already listed
                ' does nothing.
                If Not isExistReader(oReader) Then
                    ' Example: id 258 with m_iNewRID 3 adds "3,258(0)" and moves the next address
                    ' to 4. If SetSlaveAddr fails, neither the list nor the counter changes.
                    If .SetSlaveAddr(m_iNewRID, bReaderXID) Then
                        oReader.RID = m_iNewRID
                        lstReaders.Items.Add(oReader)
                        m_iNewRID = m_iNewRID + 1
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Linear scan comparing hex forms of the ids. An empty list returns False.
    ''' </summary>
    Private Function isExistReader(ByVal oReader As ReaderContent) As Boolean
        Dim isExist As Boolean = False
        For Each oItem As ReaderContent In lstReaders.Items
            If oItem.XIDStr = oReader.XIDStr Then
                isExist = True
                Exit For
            End If
        Next
        Return isExist
    End Function

    Private Sub timerPolling_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerPolling.Tick
        ' Runs a poll only while continuous polling is on and no poll is already in progress.
        ' Buffered data is fetched only after a successful poll.
        If m_bContinuePolling AndAlso Not m_bPolling Then
            m_bPolling = True
            If Polling() Then
                getReadersData()
            End If
            m_bPolling = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True after a successful broadcast poll and list update, and False on failure. With
    ''' the port closed no branch returns, so the function yields the default False.
    ''' </summary>
    Private Function Polling() As Boolean
        Dim oLastBuffer() As Byte = Nothing
        Dim oPollingReaders As SFReader.PollingReply = New SFReader.PollingReply()

        With m_oSFReader
            If .CommPort.PortOpen Then
                If chkPollingLog.Checked Then
                    showResult("Polling...")
                End If
                ' Polling, set back ACTIVE ADDRESS to 0
                .GNetTimeout = 5000
                .ActiveAddress = 0

                ' Ticks must pass until the reply count holds steady between two checks 100 ms
                ' apart. The loop leaves after its 52nd pass, about 5.2 s, if replies keep
                ' arriving. DoEvents here is why m_bPolling guards re-entry.
                If .Polling(oPollingReaders) Then
                    If chkPollingLog.Checked Then
                        showResult("ok:", False)
                    End If
                    Dim bAllArrive As Boolean = False
                    Dim iEachReaderNum As Integer
                    Dim iCountReader As Integer
                    iEachReaderNum = .GetReplyValuesCount
                    iCountReader = 0
                    Do Until bAllArrive
                        System.Threading.Thread.Sleep(100)
                        System.Windows.Forms.Application.DoEvents()
                        bAllArrive = ((iEachReaderNum = .GetReplyValuesCount) Or (iCountReader > 50))
                        iEachReaderNum = .GetReplyValuesCount
                        iCountReader = iCountReader + 1
                    Loop
                    For index As Integer = 0 To .GetReplyValuesCount - 1
                        ' Replies shorter than 3 bytes or missing are skipped. Each valid one is
                        ' parsed by assigning it to ReplyData, which supplies BufferCount.
                        If .GetReplyValues(index, oLastBuffer) AndAlso Not oLastBuffer Is Nothing AndAlso oLastBuffer.Length >= 3 Then
                            oPollingReaders.ReplyData = oLastBuffer
                            If chkPollingLog.Checked Then
                                showResult("Reader-" & CStr(.GetReplyAddress(index)) & "(" & CStr(oPollingReaders.BufferCount) & ")", False)

                            End If
                            ' Finds the list item whose text starts with "RID,". Addresses not in
                            ' the list are ignored, and a match advances that item's spinner.
                            Dim oFindIndex As Integer = lstReaders.FindString(CStr(.GetReplyAddress(index)) & ",")
                            If oFindIndex >= 0 Then
                                refreshReaderLst(oFindIndex, oPollingReaders.BufferCount, True)
                            End If
                        End If
                    Next
                    If chkPollingLog.Checked Then
                        showResult("")
                    End If

                    Return True
                Else
                    ' On failure the error code and current reply count are appended to the log
                    ' without a new line.
                    showResult("ng:" & .GNetErrorCodeStr(), False)

                    showResult(.GetReplyValuesCount())
                    Return False

                End If

            End If
        End With

    End Function

    ''' <summary>
    ''' Fetches at most one buffer per listed reader per call, and only from readers whose count is
    ''' above zero. Every item is refreshed without advancing its spinner.
    ''' </summary>
    Private Sub getReadersData()
        Dim oLastBuffer() As Byte
        Dim oReader As ReaderContent
        For i As Integer = 0 To lstReaders.Items.Count - 1
            oReader = lstReaders.Items(i)
            If oReader.BufferCount > 0 Then
                oLastBuffer = getReaderData(oReader)
                If Not oLastBuffer Is Nothing Then
                    showResult("Reader" & oReader.RID & " Data : " & BitConverter.ToString(oLastBuffer))
                End If
            End If
            refreshReaderLst(i, oReader.BufferCount)
        Next
    End Sub

    ''' <summary>
    ''' Points ActiveAddress at this reader's RID, so the read goes to that reader alone. The count
    ''' drops by one only when a buffer was returned. LastBuffer is replaced even after a failed
    ''' read.
    ''' </summary>
    Private Function getReaderData(ByRef oReader As ReaderContent) As Byte()
        Dim oBuffer() As Byte = Nothing
        With m_oSFReader
            .ActiveAddress = oReader.RID
            If .GetBufferData(oBuffer) Then
                oReader.BufferCount = oReader.BufferCount - 1
            Else

            End If
            oReader.LastBuffer = oBuffer
        End With
        Return oBuffer
    End Function

    Private Sub cmdPolling_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPolling.Click
        ' m_bPolling keeps this poll and the timer's from running inside each other.
        If m_bPolling = False Then
            m_bPolling = True
            Polling()
            m_bPolling = False
        End If
    End Sub

    Private Sub cmdGetData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGetData.Click
        ' Uses counts from the last poll; until a poll sets them every item has 0, and nothing is
        ' fetched.
        getReadersData()
    End Sub

    Private Sub chkContinuePolling_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkContinuePolling.CheckedChanged
        ' The text is in seconds, so "2" gives 2000 ms and "0.5" gives 500. Empty or non-numeric
        ' text gives 0, which Timer.Interval rejects.
        timerPolling.Interval = Val(txtInterval.Text) * 1000

        m_bContinuePolling = chkContinuePolling.Checked
    End Sub

    Private Sub refreshReaderLst(ByVal iListIndex As Integer, ByVal iBufferCount As Integer, Optional ByVal bPolling As Boolean = False)
        Dim oRefreshItem As ReaderContent
        ' Updates the stored object in place. Writing it back into Items makes the list box redraw
        ' its text from ToString.
        oRefreshItem = lstReaders.Items(iListIndex)
        oRefreshItem.Polling = bPolling
        oRefreshItem.BufferCount = iBufferCount
        lstReaders.Items(iListIndex) = oRefreshItem
    End Sub

    Private Sub cmdReadFinger_Click(sender As System.Object, e As System.EventArgs) Handles cmdReadFinger.Click
        Dim bReaderBufferData() As Byte = Nothing
        If m_oSFReader.CommPort.PortOpen OrElse m_oSFReader.AutoScan(-1, -1, m_szSetPort) Then
            ' Reads the template stored under m_iFingerID. On success only its length is shown.
            If (m_oSFReader.ReadFinger(m_iFingerID, bReaderBufferData)) Then
                MsgBox("Reader Finger Success!" & vbCrLf & "Finger Buffer Size =" & bReaderBufferData.Length & " bytes", vbOKOnly, "No Finger")
            Else
                MsgBox("Reader Finger Fail!", vbOKOnly, "No Finger")
            End If
        Else
            MsgBox("Do not find SmaFinger Reader!", vbOKOnly, "No Reader")
        End If
    End Sub
End Class
