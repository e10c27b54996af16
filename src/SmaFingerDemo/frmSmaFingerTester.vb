' Drives a fingerprint reader (m_oSFReader) and a card reader-writer (m_oMFReader) from one test
' form, with each operation on its own button and output sent through showResult. The fingerprint
' test is a chain of steps. When a step's handler succeeds, it enables the next button, and if
' m_bAuto is set it also writes the next step name into m_szAutoStep. timerAuto_Tick then clears
' that name and clicks the matching button. Enroll, verify and identify go through frmTCFinger and
' finish later in the OnResult handlers of new clsResult objects. The card buttons format the card
' directory, assign AIDs and write enrolled fingerprint and application data, while a multi-reader
' panel assigns RIDs by XID, keeps ReaderContent items in lstReaders and polls them for buffered
' data on a timer.
Imports CYTEREN
Imports CYTEREN.NCF
Public Class frmSmaFingerTester

    Public WithEvents m_oSFReader As CYTEREN.SFReader
    Public WithEvents m_oMFReader As CYTEREN.NCF.SFMAD
    ''' <summary>
    ''' Each result object is replaced by a new instance before its request, so WithEvents detaches
    ''' the handler from the previous object and only the latest request's OnResult reaches this
    ''' form.
    ''' </summary>
    Private WithEvents m_oFPEnrollResult As clsResult
    Private WithEvents m_oFPVerifyResult As clsResult
    Private WithEvents m_oFPIdentifyResult As clsResult
    Private WithEvents m_oFPEnrollResult2 As clsResult

    Private m_bIsShowFinger As Boolean
    ''' <summary>
    ''' FID returned by the first AppendFinger in cmdStoreFP_Click; the identify, user data,
    ''' template read and delete steps all compare against it or act on it.
    ''' </summary>
    Private m_iFingerID As Integer
    Private m_lFingerBufferCount As Long
    Private m_iIssueMachine As Integer
    ''' <summary>
    ''' Template from the last successful enrollment: verify matches against it, store writes it,
    ''' and cmdReadFinger_Click compares the reader's copy with it byte for byte.
    ''' </summary>
    Private m_bFingerBuffers() As Byte

    ''' <summary>
    ''' Finger number of the first stored copy, also passed as the finger type to FindFIDEx when the
    ''' user data is checked.
    ''' </summary>
    Private Const FINGER_NO_FOR_TEST As Integer = 1
    ''' <summary>
    ''' Set by cmdAutoTest_Click; while it is True, each step that succeeds queues the next one in
    ''' m_szAutoStep.
    ''' </summary>
    Private m_bAuto As Boolean
    Public m_bTCFingerClose As Boolean
    ''' <summary>
    ''' Name of the next auto-test step, read and cleared by timerAuto_Tick; the "Delete All" step
    ''' may carry a tick counter after a comma, as in "Delete All,7".
    ''' </summary>
    Private m_szAutoStep As String
    Private m_szAppTitle As String
    ''' <summary>
    ''' Port on which cmdConnect_Click found a reader, reused by later AutoScan calls; it is cleared
    ''' at the start of each connect, so a failed connect leaves it empty.
    ''' </summary>
    Private m_szSetPort As String

    Private m_iNewRID As Integer  '多機連線時起始RID
    Private m_bContinuePolling As Boolean  'timerPolling.Enable
    Private m_bPolling As Boolean  ' Is Polling.

    ''' <summary>
    ''' Four bytes from BitConverter.GetBytes in cmdInfo_Click, in the machine's byte order; they
    ''' are stored with the fingerprint and compared with what the reader returns in
    ''' cmdUserData_Click.
    ''' </summary>
    Private m_bUserData() As Byte

    Private Sub cmdAutoTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAutoTest.Click
        ' Both values are passed to AutoScan and read afterwards to label the device that was
        ' found.
        Dim iReaderModal As CYTEREN.SFReader.ReaderModal = -1
        Dim iMachineType As CYTEREN.SFReader.MachineTypeConstants = -1
        Dim bResult As Boolean
        Dim iResult As Integer

        iResult = m_oSFReader.NumOfPorts

        m_oSFReader.IsMonitorIO = True
        bResult = m_oSFReader.AutoScan(iMachineType, iReaderModal, m_szSetPort, chkOnlyTestSet.Checked)
        If bResult Then
            ' Any modal other than SF500 is reported as SF600 series, and any machine type other
            ' than Programer is reported as Reader.
            txtResult.SelectedText = IIf(iReaderModal = CYTEREN.SFReader.ReaderModal.SF500, "SF500 series", "SF600 series") & " " & IIf(iMachineType = CYTEREN.SFReader.MachineTypeConstants.Programer, "Programmer", "Reader")
            txtResult.SelectedText = vbCrLf & "Delete All Fingerprints..."
            Cursor.Current = Cursors.WaitCursor
            m_szAutoStep = "Delete All"
            ' m_szAutoStep reads "Delete All" while this call runs and is replaced by "Info" once
            ' it returns, so timerAuto_Tick then starts the chain with cmdInfo.
            m_oSFReader.Delete(65535)
            Cursor.Current = Cursors.Default
            txtResult.SelectedText = "OK"

            m_bAuto = True
            m_szAutoStep = "Info"
        Else
            MsgBox("Do not find SmaFinger Reader!", MsgBoxStyle.OkOnly, "No Reader")
        End If
    End Sub

    ''' <summary>
    ''' Before the form closes, an open fingerprint port is put back into AutoMode(True) and the
    ''' card reader's port is closed; each object is checked for Nothing first.
    ''' </summary>
    Private Sub frmSmaFingerTester_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If m_oSFReader IsNot Nothing Then
            If m_oSFReader.PortOpen Then
                m_oSFReader.AutoMode(True)
            End If

        End If
        If m_oMFReader IsNot Nothing Then
            If m_oMFReader.MFReader.CommPort.PortOpen Then
                m_oMFReader.MFReader.CommPort.PortOpen = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both reader objects are created here, so every handler that uses them depends on Load having
    ''' run. The port box is filled from EnumCommPortEx, and the first port is selected if there is
    ''' one.
    ''' </summary>
    Private Sub frmSmaFingerTester_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_szAppTitle = "Test SmaFinger"
        m_oSFReader = New CYTEREN.SFReader
        m_oMFReader = New CYTEREN.NCF.SFMAD

        m_bAuto = False
        m_bTCFingerClose = True
        m_bContinuePolling = False

        cboCommport.Items.AddRange(m_oSFReader.EnumCommPortEx())
        If cboCommport.Items.Count > 0 Then
            cboCommport.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Prints the reader's settings, version and limits, then sets the user data used by the store
    ''' and user-data steps; enrolling becomes possible only after this step.
    ''' </summary>
    Private Sub cmdInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInfo.Click
        showResult("Information : " & m_oSFReader.Settings)
        showResult("Information : " & m_oSFReader.GetVersion())
        showResult("Information : Max BIO Timeout = " & m_oSFReader.BIOTimeout)
        showResult("Information : Max Template Size = " & m_oSFReader.MaxTemplateSize)
        showResult("Information : Max Template Count on Card = " & m_oSFReader.MaxTemplateOnCard)
        showResult("Information : Max Template Count on Reader = " & m_oSFReader.MaxTemplateOnReader)
        ' The four bytes of this fixed integer become the user data, and cmdUserData_Click later
        ' expects the reader to give back exactly these bytes.
        m_bUserData = BitConverter.GetBytes(CInt(10056932))
        cmdEnrollFP.Enabled = True
        If m_bAuto Then
            m_szAutoStep = "EnrollFP"
        End If
    End Sub

    ''' <summary>
    ''' Writes through SelectedText, so text goes in at the caret and replaces any selected text.
    ''' With bNewLine False the text joins the current line, which lets the store, identify and
    ''' user-data steps put OK or NG after their FID line.
    ''' </summary>
    Private Sub showResult(ByVal szResult As String, Optional ByVal bNewLine As Boolean = True)
        If bNewLine Then
            txtResult.SelectedText = vbCrLf
        End If
        txtResult.SelectedText = szResult
    End Sub

    Private Sub cmdEnrollFP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEnrollFP.Click
        m_oFPEnrollResult = Nothing
        m_oFPEnrollResult = New clsResult()

        ' The outcome is not returned here; it arrives later through the OnResult handler of the
        ' clsResult passed in.
        frmTCFinger.m_oParent = Me
        frmTCFinger.ShowFinger(m_oSFReader, m_oFPEnrollResult, False)

    End Sub

    Private Sub m_oFPEnrollResult_OnResult() Handles m_oFPEnrollResult.OnResult
        m_bIsShowFinger = True

        Dim bResult As Boolean = False

        ' Only on a successful result are the template, its count and the issue machine read by
        ' key and kept for the later steps.
        If m_oFPEnrollResult.Result Then
            m_lFingerBufferCount = CLng(m_oFPEnrollResult.Value("FingerBufferCount"))
            m_bFingerBuffers = CType(m_oFPEnrollResult.Value("FingerBuffers"), Byte())
            m_iIssueMachine = CInt(m_oFPEnrollResult.Value("IssueMachine"))
            bResult = True
        End If
        showResult("Enroll Finger : " & IIf(bResult, "OK", "NG"))

        If bResult Then
            cmdVerifyFP.Enabled = True
            If m_bAuto Then
                m_szAutoStep = "VerifyFP"
            End If
        End If
    End Sub

    Private Sub cmdVerifyFP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVerifyFP.Click
        m_oFPVerifyResult = Nothing
        m_oFPVerifyResult = New clsResult()
        frmTCFinger.m_oParent = Me
        ' Matches a new finger against the template kept from enrollment; the answer arrives in
        ' m_oFPVerifyResult_OnResult.
        frmTCFinger.VerifyFinger(m_oSFReader, m_oFPVerifyResult, m_bFingerBuffers)


    End Sub

    Private Sub m_oFPVerifyResult_OnResult() Handles m_oFPVerifyResult.OnResult
        Dim bResult As Boolean = False
        Dim bVerify As Boolean
        ' Passing needs both a successful request and a true VerifyResult; a failed request
        ' reports NG without reading the value.
        If m_oFPVerifyResult.Result Then
            bVerify = CType(m_oFPVerifyResult.Value("VerifyResult"), Boolean)
            If bVerify Then
                bResult = True
            End If
        End If
        showResult("Verify Finger : " & IIf(bResult, "OK", "NG"))

        If bResult Then
            cmdStoreFP.Enabled = True
            If m_bAuto Then
                m_szAutoStep = "StoreFP"
            End If
        End If
    End Sub

    Private Sub cmdStoreFP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStoreFP.Click
        ' Stores the same template and user data twice, under finger numbers FINGER_NO_FOR_TEST
        ' and 2. Only the FID from the first call is kept and checked, and the second call's
        ' return is not looked at. An FID above zero counts as success.
        m_iFingerID = m_oSFReader.AppendFinger(m_bFingerBuffers, FINGER_NO_FOR_TEST, m_bUserData, "SFTest UserName")
        m_oSFReader.AppendFinger(m_bFingerBuffers, 2, m_bUserData, "SFTest UserName")
        Dim bResult As Boolean = m_iFingerID > 0
        If bResult Then
            showResult("Stroe Finger : FID = " & m_iFingerID)
        End If
        showResult(" Stroe Finger" & IIf(bResult, "OK", "NG"), False)

        If bResult Then
            cmdIdentifyFP.Enabled = True
            If m_bAuto Then
                m_szAutoStep = "IdentifyFP"
            End If
        End If
    End Sub

    Private Sub cmdIdentifyFP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIdentifyFP.Click
        m_oFPIdentifyResult = Nothing
        m_oFPIdentifyResult = New clsResult()
        frmTCFinger.m_oParent = Me
        ' No template is passed; the matched FID comes back in m_oFPIdentifyResult_OnResult.
        frmTCFinger.Identify(m_oSFReader, m_oFPIdentifyResult)

    End Sub

    Private Sub m_oFPIdentifyResult_OnResult() Handles m_oFPIdentifyResult.OnResult
        Dim bIdentify As Boolean
        Dim bResult As Boolean = False
        Dim iFingerID As Integer
        If m_oFPIdentifyResult.Result Then
            bIdentify = CType(m_oFPIdentifyResult.Value("IdentifyResult"), Boolean)
            If bIdentify Then
                iFingerID = CInt(m_oFPIdentifyResult.Value("FingerID"))
                bResult = True
            End If
        End If

        ' A match alone is not enough: the identified FID must equal the one stored earlier. With
        ' FID 5 stored, an answer of 5 passes and 6 fails.
        If bResult Then
            bResult = (m_iFingerID = iFingerID)
        End If

        If bResult Then
            showResult("Identify : FID = " & iFingerID)
        End If
        showResult(" Identify Finger " & IIf(bResult, "OK", "NG"), False)

        If bResult Then
            cmdUserData.Enabled = True
            If m_bAuto Then
                m_szAutoStep = "CheckUserData"
            End If
        End If
    End Sub

    Private Sub cmdUserData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUserData.Click
        Dim bResult As Boolean
        Dim bUserData() As Byte = Nothing
        Dim iFingerType As Byte
        Dim iUserIndex As Integer
        Dim iUserAllocNo As Integer

        ' Programer machines skip the check and go straight on to the next step.
        If m_oSFReader.MachineType = CYTEREN.SFReader.MachineTypeConstants.Programer Then
            showResult("Check User Data : Programer don't check UserData")
            bResult = True
        Else
            ' With NewStoreFingerFunc, the check passes the user data to GetUserIndex and
            ' FindFIDEx: iUserAllocNo must come back above zero, and FindFIDEx must return the
            ' stored FID. Otherwise GetUserData is called with the FID to fill bUserData.
            If m_oSFReader.NewStoreFingerFunc Then
                bResult = False
                iFingerType = FINGER_NO_FOR_TEST
                bUserData = m_bUserData
                iUserIndex = m_oSFReader.GetUserIndex(bUserData, iUserAllocNo)
                If iUserAllocNo > 0 Then
                    bResult = (m_iFingerID = m_oSFReader.FindFIDEx(iFingerType, bUserData, True, True))
                End If
            Else
                bResult = m_oSFReader.GetUserData(m_iFingerID, iFingerType, bUserData)
            End If

            If bResult Then
                ' Compares contents through their hex strings, so the arrays must match in length
                ' and in every byte.
                bResult = (BitConverter.ToString(bUserData) = BitConverter.ToString(m_bUserData))
            End If
            If bResult Then
                showResult("Check User Data : FID = " & m_iFingerID)
            End If
            showResult(" Check User Data " & IIf(bResult, "OK", "NG"), False)
        End If

        If bResult Then
            cmdReadFinger.Enabled = True
            If m_bAuto Then
                m_szAutoStep = "ReadFP"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Last step of the chain. It deletes the stored FID and shows the success box only in auto
    ''' mode. It then returns an open reader to AutoMode(True) and closes the port whether or not
    ''' the delete worked.
    ''' </summary>
    Private Sub cmdDeleteFP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteFP.Click
        Dim bResult As Boolean

        bResult = m_oSFReader.Delete(m_iFingerID)
        showResult("Delete Finger : " & m_iFingerID & " " & IIf(bResult, "OK", "NG"))

        If bResult Then
            If m_bAuto Then
                MsgBox("Test Success!!", MsgBoxStyle.OkOnly, "Auto Test")
            End If
        End If

        If m_oSFReader.PortOpen Then
            m_oSFReader.AutoMode(True)
        End If
        m_oSFReader.PortOpen = False

    End Sub

    ''' <summary>
    ''' Opens a reader on demand through AutoScan, using the port from the last connect, then shows
    ''' the value Buzzer returns; a failed scan jumps to the not-found message.
    ''' </summary>
    Private Sub cmdBuzzer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBuzzer.Click
        If m_oSFReader.PortOpen = False Then
            If m_oSFReader.AutoScan(-1, -1, m_szSetPort, False) = False Then
                GoTo Reader_Not_Found
            End If
        End If

        MsgBox(m_oSFReader.Buzzer(5, 3, 50))
        Exit Sub

Reader_Not_Found:
        MsgBox("Do not find SmaFinger Reader!", MsgBoxStyle.OkOnly, "No Reader")
    End Sub

    ''' <summary>
    ''' Uses the same on-demand connect as cmdBuzzer_Click, then shows what GetFingerCount returns.
    ''' </summary>
    Private Sub cmdFingerCount_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFingerCount.Click
        If m_oSFReader.PortOpen = False Then
            If m_oSFReader.AutoScan(-1, -1, m_szSetPort, False) = False Then
                GoTo Reader_Not_Found
            End If
        End If
        MsgBox(m_oSFReader.GetFingerCount)
        Exit Sub
Reader_Not_Found:
        MsgBox("Do not find SmaFinger Reader!", MsgBoxStyle.OkOnly, "No Reader")
    End Sub

    ''' <summary>
    ''' Runs one queued step per tick. The step is cleared before its button is clicked, so a
    ''' handler that succeeds can queue the next step. A failing handler leaves the queue empty,
    ''' which stops the chain.
    ''' </summary>
    Private Sub timerAuto_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerAuto.Tick
        Dim szStep As String
        Dim iNextStep As Integer

        If m_szAutoStep <> "" Then
            If InStr(m_szAutoStep, ",") > 0 Then
                szStep = Split(m_szAutoStep, ",")(0)
                ' The text after the comma is converted to Integer implicitly; a step without a
                ' comma leaves iNextStep at 0.
                iNextStep = Split(m_szAutoStep, ",")(1)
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
                Case "ReadFP"
                    cmdReadFinger.PerformClick()
                Case "DeleteFP"
                    cmdDeleteFP.PerformClick()
                Case "Delete All"
                    ' While the step stays "Delete All", it re-queues itself every tick with a
                    ' counter. "Delete All" becomes "Delete All,1", and so on up to "Delete
                    ' All,51". At that point the counter resets to 1, a dot is printed, and
                    ' "Delete All,2" is queued, so one dot appears every 50 ticks.
                    If iNextStep > 50 Then
                        iNextStep = 1
                        txtResult.SelectedText = "."
                    End If
                    m_szAutoStep = "Delete All," & iNextStep + 1
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Scans for the card reader with empty arguments; on success the title shows its port, and
    ''' mfRequestEx(0) and mfAutoMode(True) are then called on it.
    ''' </summary>
    Private Sub cmdAutoScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAutoScan.Click
        Cursor.Current = Cursors.WaitCursor
        With m_oMFReader
            If .AutoScan("", "") Then
                Cursor.Current = Cursors.Default
                Me.Text = m_szAppTitle & " MF RWD ON " & .MFReader.CommPort.PortName
                .MFReader.mfRequestEx(0)
                .MFReader.mfAutoMode(True)
            Else
                Cursor.Current = Cursors.Default
                MsgBox("Do not find Mifare Reader!", MsgBoxStyle.OkOnly, "No Reader")
            End If
        End With
    End Sub

    ''' <summary>
    ''' The directory and application keys and the AID are set first. Everything after that runs
    ''' only if mfSelectCardEx returns nonzero, and the extra try keys are added before formatting.
    ''' </summary>
    Private Sub cmdFormat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFormat.Click
        With m_oMFReader
            Cursor.Current = Cursors.WaitCursor
            .MadAdminKey = "FFFFFFFFFFF0"
            .AppAdminKey = "FFFFFFFFFFF1"
            .AppUserKey = "FFFFFFFFFFF2"
            .AppAID = CStr(&H126F)
            If .MFReader.mfSelectCardEx() <> 0 Then
                .MFReader.mfAddTryKey("FFFFFFFFFFF2")
                .MFReader.mfAddTryKey("FFFFFFFFFFF3")
                .MFReader.mfAddTryKey("FFFFFFFFFFF4")
                .MFReader.mfAddTryKey("FFFFFFFFFFF5")
                .MFReader.mfAddTryKey("FFFFFFFFFFF6")
                .MFReader.mfAddTryKey("FFFFFFFFFFF7")
                .MFReader.mfAddTryKey("FFFFFFFFFFF8")
                ' Each AssignAID is tried and reported on its own, so one failure does not stop
                ' the next. The APP AID and the seven CT AIDs, 1000 to 1006, each get their own
                ' key, and the fingerprint AID comes last.
                If .madFormat(0, True, -1, "0001") Then
                    MsgBox("Format OK")
                    If .AssignAID(SFMAD.AssignCode.APP_AID, "", "FFFFFFFFFFFF", 1) Then
                        MsgBox("Assign APP AID OK")
                    End If
                    If .AssignAID(SFMAD.AssignCode.CT_AID, "1000", "FFFFFFFFFFF2", 1) Then
                        MsgBox("Assign 1000 OK")
                    End If
                    If .AssignAID(SFMAD.AssignCode.CT_AID, "1001", "FFFFFFFFFFF3", 1) Then
                        MsgBox("Assign 1001 OK")
                    End If
                    If .AssignAID(SFMAD.AssignCode.CT_AID, "1002", "FFFFFFFFFFF4", 1) Then
                        MsgBox("Assign 1002 OK")
                    End If
                    If .AssignAID(SFMAD.AssignCode.CT_AID, "1003", "FFFFFFFFFFF5", 1) Then
                        MsgBox("Assign 1003 OK")
                    End If
                    If .AssignAID(SFMAD.AssignCode.CT_AID, "1004", "FFFFFFFFFFF6", 1) Then
                        MsgBox("Assign 1004 OK")
                    End If
                    If .AssignAID(SFMAD.AssignCode.CT_AID, "1005", "FFFFFFFFFFF7", 1) Then
                        MsgBox("Assign 1005 OK")
                    End If
                    If .AssignAID(SFMAD.AssignCode.CT_AID, "1006", "FFFFFFFFFFF8", 1) Then
                        MsgBox("Assign 1006 OK")
                    End If
                    If .AssignAID(SFMAD.AssignCode.FP_AID, "", "FFFFFFFFFFFF", 1) Then
                        MsgBox("Assign Fingerprint AID OK")
                    End If
                End If
            End If
            ' Runs whether or not a card was selected or formatted.
            .MFReader.mfAutoMode(True)
            Cursor.Current = Cursors.Default
        End With
    End Sub

    ''' <summary>
    ''' Events other than card remove and card present give an empty name.
    ''' </summary>
    Private Function getCardEventString(ByVal iEvent As MifareReader.iCARD_EVENTS) As String
        Dim szResult As String = ""

        Select Case iEvent
            Case MifareReader.iCARD_EVENTS.iCardRemove
                szResult = "Card Remove"
            Case MifareReader.iCARD_EVENTS.iCardPresent
                szResult = "Card Present"
            Case Else
        End Select

        Return szResult
    End Function

    Private Sub m_oMFReader_OnCardEvent(ByVal iEvent As MifareReader.iCARD_EVENTS) Handles m_oMFReader.OnCardEvent
        showResult("Card Event : " & getCardEventString(iEvent))
    End Sub

    ''' <summary>
    ''' Only progress messages named Format, AssignAID or SetData move the progress bar, and
    ''' iMessage is written to it unchanged.
    ''' </summary>
    Private Sub m_oMFReader_OnMessages(ByVal iMsgType As NCF.MAD.MessageType, ByVal szMessage As String, ByVal iMessage As Integer) Handles m_oMFReader.OnMessages
        If iMsgType = MAD.MessageType.MsgProgress Then
            Select Case szMessage
                Case "Format"
                    progBar.Value = iMessage
                Case "AssignAID"
                    progBar.Value = iMessage
                Case "SetData"
                    progBar.Value = iMessage
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Needs the card reader's port open and a card whose CardClass is true. The application keys
    ''' and AID are set before enrollment starts, and the card is written later in
    ''' m_oFPEnrollResult2_OnResult from the template frmTCFinger returns.
    ''' </summary>
    Private Sub cmdCardIssue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCardIssue.Click
        If m_oMFReader.MFReader.CommPort.PortOpen Then
            m_oMFReader.MFReader.mfSelectCardEx()
            If m_oMFReader.CurrentCard.CardClass Then
                m_oFPEnrollResult2 = Nothing
                m_oFPEnrollResult2 = New clsResult
                With m_oMFReader
                    .AppAdminKey = "FFFFFFFFFFF1"
                    .AppUserKey = "FFFFFFFFFFF2"
                    .AppAID = CStr(&H126F)
                End With
                frmTCFinger.m_oParent = Me
                frmTCFinger.ShowFinger(m_oSFReader, m_oFPEnrollResult2, False)
            Else
                MsgBox("Cannot find Card on Reader!")
            End If
            ' Called on both the card-found and no-card paths, right after enrollment is started.
            m_oMFReader.MFReader.mfAutoMode(True)
        Else
            MsgBox("Cannot find RWD!")
        End If
    End Sub

    ''' <summary>
    ''' The card writes are chained: the application block is written only if the fingerprint block
    ''' was, and a failed enrollment skips both and reports NG. Before any card write, the
    ''' fingerprint reader is put back in AutoMode(True), its port is closed and frmTCFinger is
    ''' hidden, whatever the result.
    ''' </summary>
    Private Sub m_oFPEnrollResult2_OnResult() Handles m_oFPEnrollResult2.OnResult
        Dim bBuffer() As Byte = Nothing

        Cursor.Current = Cursors.WaitCursor

        m_bIsShowFinger = True

        Dim bResult As Boolean = False
        Dim iIssueMachine As Integer
        Dim lBufferCount As Long

        Dim oMFAPP As NCF.ApplicationData
        Dim oFPData As NCF.FingerprintData
        Dim oIConvert As NCF.InterfaceConverter

        With m_oFPEnrollResult2
            If .Result Then
                lBufferCount = CLng(.Value("FingerBufferCount"))
                bBuffer = CType(.Value("FingerBuffers"), Byte())
                iIssueMachine = CInt(.Value("IssueMachine"))
                bResult = True
            End If
        End With

        m_oSFReader.AutoMode(True)
        m_oSFReader.PortOpen = False
        frmTCFinger.Visible = False

        If bResult Then
            oFPData = New NCF.FingerprintData()
            With oFPData
                ' The issue machine number from enrollment becomes the Type byte; CByte raises an
                ' overflow error for values outside 0 to 255.
                .Type = CByte(iIssueMachine)
                .Action = NCF.FingerprintData.FPAction.FPAct_ADD_FINGER
                .FingerNO = NCF.FingerprintData.FPNoNum.LEFT_THUMBER
                .FingerSize = lBufferCount
                .FingerDatas = bBuffer

            End With
            bResult = m_oMFReader.writeFPBlock(oFPData)
        End If

        If bResult Then
            oMFAPP = New NCF.ApplicationData
            ' The converter is read from UserDataEx, changed, and then assigned back, so the
            ' application data carries the Wiegand setting and value when it is written.
            oIConvert = oMFAPP.UserDataEx
            oIConvert.setWGSetting(16, 8, 0)
            oIConvert.setWiegandValue(12345, 100, 0)
            oMFAPP.UserDataEx = oIConvert
            bResult = m_oMFReader.writeAPPBlock(oMFAPP)
        End If

        Cursor.Current = Cursors.Default

        MsgBox("Issue " & IIf(bResult, "OK", "NG"))

    End Sub

    ''' <summary>
    ''' Only port names starting with COM or TCP are tried; anything else prints a prompt and leaves
    ''' m_szSetPort empty.
    ''' </summary>
    Private Sub cmdConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdConnect.Click
        Dim szPort As String
        Dim iReaderModal As CYTEREN.SFReader.ReaderModal
        Dim iMachineType As CYTEREN.SFReader.MachineTypeConstants

        Cursor.Current = Cursors.WaitCursor
        szPort = cboCommport.Text
        m_szSetPort = ""

        If Microsoft.VisualBasic.Left(szPort, 3) = "COM" Or Microsoft.VisualBasic.Left(szPort, 3) = "TCP" Then
            iMachineType = -1
            iReaderModal = -1
            If m_oSFReader.AutoScan(iMachineType, iReaderModal, szPort, True) Then
                showResult("SmaFinger Connect OK")
                showResult("Reader Type :" & IIf(iMachineType = CYTEREN.SFReader.MachineTypeConstants.Programer, "Programmer", "Reader"))
                showResult("Reader Modal :" & m_oSFReader.MachineModalStr(-2))
                m_szSetPort = szPort

                ' Repeats the scan with the flag off once m_szSetPort is recorded. lstReaders keeps
                ' its entries, so m_iNewRID goes on after the RIDs they hold.
                m_oSFReader.AutoScan(iMachineType, iReaderModal, szPort, False)
                m_iNewRID = lstReaders.Items.Count + 1
            Else
                showResult("SmaFinger Connect NG")
            End If
        Else
            showResult("Please Select Commport")
        End If

        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Sets the same keys and AID as formatting, reads the application block by AID, then calls
    ''' mfReadEx with its own fixed key A; both results are only reported.
    ''' </summary>
    Private Sub cmdReadBlock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReadBlock.Click
        With m_oMFReader
            Cursor.Current = Cursors.WaitCursor
            .MadAdminKey = "FFFFFFFFFFF0"
            .AppAdminKey = "FFFFFFFFFFF1"
            .AppUserKey = "FFFFFFFFFFF2"
            .AppAID = CStr(&H126F)
            Dim bytAppData As Byte() = .readAPPBlock(.AppAID)

            If (Not bytAppData Is Nothing AndAlso bytAppData.Length > 0) Then
                MsgBox("Read APP OK")
            Else
                MsgBox("Read APP NG")
            End If

            If .MFReader.mfReadEx(2, MifareCard.KeyTypeConstants.KEY_A, "A0A1A2A3A4A5", 0, bytAppData, -1, 0) Then
                MsgBox("Read Block OK")
            Else
                MsgBox("Read Block NG")
            End If
            .MFReader.mfAutoMode(True)
            Cursor.Current = Cursors.Default
        End With

    End Sub

    ''' <summary>
    ''' Whenever a card answers mfRequestEx, the directory is initialised, two try keys are added,
    ''' and the card is formatted and given the APP AID before writing. The same five bytes then go
    ''' to the application block and through mfWriteEx with key B.
    ''' </summary>
    Private Sub cmdWriteBlock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdWriteBlock.Click
        Dim bData() As Byte
        With m_oMFReader
            Cursor.Current = Cursors.WaitCursor
            .MadAdminKey = "FFFFFFFFFFF0"
            .AppAdminKey = "FFFFFFFFFFF1"
            .AppUserKey = "FFFFFFFFFFF2"
            .AppAID = CStr(&H126F)

            If .MFReader.mfRequestEx(0) <> 0 Then
                .madInitial(False)
                .MFReader.mfAddTryKey("FFFFFFFFFFF0")
                .MFReader.mfAddTryKey("FFFFFFFFFFF1")
                If .madFormat(0, True, -1, "0001") Then
                    .AssignAID(SFMAD.AssignCode.APP_AID, "", "FFFFFFFFFFFF", 1)
                End If
            End If

            ReDim bData(4)
            bData(0) = 18
            bData(1) = 52
            bData(2) = 86
            bData(3) = 120
            bData(4) = 144
            If .writeAPPBlock(bData) Then
                MsgBox("Write APP OK")
            Else
                MsgBox("Write APP NG")
            End If

            If .MFReader.mfWriteEx(2, MifareCard.KeyTypeConstants.KEY_B, "FFFFFFFFFFF0", 0, bData, -1, 0) Then
                MsgBox("Write Block OK")
            Else
                MsgBox("Write Block NG")
            End If
            Cursor.Current = Cursors.Default
        End With


    End Sub

    ''' <summary>
    ''' Runs only after the user confirms the reader is set up, and the port must already be open;
    ''' the port is set to 38400 and AutoMode(False) before the writes.
    ''' </summary>
    Private Sub cmdChangeLED_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdChangeLED.Click
        Dim bValue(3) As Byte
        If MsgBox("Before test LED, please use 'Mifare Reader Utility' to setup 'Enable RS232 Command Set Control' setting in 'LED/Buzzer' tab. " & vbCrLf & "Are you ready?", MsgBoxStyle.Information + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Before Test") = MsgBoxResult.Yes Then
            With m_oSFReader
                If .PortOpen Then
                    .Settings = "38400"
                    .AutoMode(False)

                    bValue(0) = &H2
                    bValue(1) = &H4A
                    bValue(2) = &H42
                    bValue(3) = &HD
                    ' Each write sends the same four-byte frame with only the third byte changed.
                    ' The message boxes between writes hold each state until they are dismissed,
                    ' and the last two writes follow each other with no pause.
                    .Output = bValue

                    bValue(2) = &H38
                    .Output = bValue
                    MsgBox("Red LED ON with Beep 3 Time")

                    bValue(2) = &H37
                    .Output = bValue
                    MsgBox("Green LED ON with Beep 1 Time")

                    bValue(2) = &H30
                    .Output = bValue
                    bValue(2) = &H41
                    .Output = bValue

                Else
                    MsgBox("Please connect SmaFinger Reader first!")
                End If
            End With
        End If
    End Sub


    ''' <summary>
    ''' Prints the Input bytes as dash-separated hex, and nothing when Input is empty or Nothing.
    ''' </summary>
    Private Sub m_oSFReader_OnComm(ByRef sender As CYTEREN.IO.ISerialPort, ByVal iCommEvent As CYTEREN.IO.ISerialPort.CommEventConstants) Handles m_oSFReader.OnComm
        Dim bData() As Byte

        showResult("SmaFinger OnComm")
        bData = m_oSFReader.Input
        If bData IsNot Nothing AndAlso bData.Length > 0 Then
            showResult(BitConverter.ToString(bData))
        End If
    End Sub

    ''' <summary>
    ''' Needs a card that answers mfRequestEx. It then reports whether a directory is present, the
    ''' AIDs from madEnumAID(0) joined with commas, and madGetAIDSize for the given AID.
    ''' </summary>
    Private Sub cmdIsFormated_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIsFormated.Click
        With m_oMFReader
            .MadAdminKey = "FFFFFFFFFFF0"

            If .MFReader.mfRequestEx(0) Then
                .madInitial(False)
                showResult("MAD Format : " & .madIsMAD)
                showResult("AID List : " & Join(.madEnumAID(0), ","))
                showResult("size of FP AID : " & .madGetAIDSize("4839"))
            End If
        End With
    End Sub

    Private Sub cmdMultiReaderTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMultiReaderTest.Click
        ' Shows the other panel, then collapses this one, so this switches views (Mono's
        ' SplitContainer does not expand the other panel by itself).
        splitTestTools.Panel2Collapsed = False
        splitTestTools.Panel1Collapsed = True
    End Sub

    Private Sub cmdNormalTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNormalTest.Click
        ' Reverses cmdMultiReaderTest_Click: the first panel is shown before the second is
        ' collapsed.
        splitTestTools.Panel1Collapsed = False
        splitTestTools.Panel2Collapsed = True
    End Sub

    Private Sub cmdAddReader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddReader.Click
        ' Only non-blank numeric text reaches addXID, and it is read as decimal, so "3" becomes
        ' XID 00-00-00-03.
        If txtXIDNo.Text <> "" AndAlso IsNumeric(txtXIDNo.Text) Then
            addXID(txtXIDNo.Text)
        End If
    End Sub

    ''' <summary>
    ''' Opens the port at 38400 if it is closed and makes sure RIDs start at 1 or more. A reader
    ''' whose XID is not yet listed is sent SetSlaveAddr with the next RID. Only on success is it
    ''' added with that RID and the counter advanced, so a failed attempt reuses the same RID next
    ''' time. A duplicate XID is skipped without any call.
    ''' </summary>
    Private Sub addXID(ByVal szXIDNo As String)
        Dim bData(3) As Byte  ' XID data
        Dim aReader As ReaderContent

        If m_oSFReader.PortOpen = False Then
            m_oSFReader.PortOpen = True
            m_oSFReader.Settings = "38400"
            If m_iNewRID < 1 Then
                m_iNewRID = 1
            End If
        End If
        If m_oSFReader.PortOpen Then
            With m_oSFReader
                aReader = New ReaderContent(CInt(Val(szXIDNo)))
                bData = aReader.XID
                If isExistReader(aReader) = False Then
                    If .SetSlaveAddr(m_iNewRID, bData) Then
                        aReader.RID = m_iNewRID
                        lstReaders.Items.Add(aReader)
                        m_iNewRID += 1
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Linear search that compares the eight-digit hex XID strings and stops at the first match.
    ''' </summary>
    Private Function isExistReader(ByVal oReader As ReaderContent) As Boolean
        Dim bExist As Boolean = False
        Dim aReader As ReaderContent  ' To Check is Add before.

        For Each aReader In lstReaders.Items
            If aReader.XIDStr = oReader.XIDStr Then
                bExist = True
                Exit For
            End If
        Next
        Return bExist
    End Function

    ''' <summary>
    ''' m_bPolling blocks re-entry, which matters because Polling calls Application.DoEvents and so
    ''' lets another Tick run in the middle of a poll. Reader data is fetched only after a poll that
    ''' returned True.
    ''' </summary>
    Private Sub timerPolling_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerPolling.Tick
        If m_bContinuePolling AndAlso m_bPolling = False Then
            m_bPolling = True
            If Polling() Then
                getReadersData()
            End If
            m_bPolling = False
        End If
    End Sub

    ''' <summary>
    ''' Broadcasts a poll with ActiveAddress 0, then waits for replies to stop arriving. Every 100
    ''' ms it checks whether GetReplyValuesCount has changed since the last look, and it stops when
    ''' the count holds still or after more than 50 checks. With counts 0, 2, 3, 3 it stops at the
    ''' fourth check. It returns False when the port is closed, because the result is never set on
    ''' that path.
    ''' </summary>
    Private Function Polling() As Boolean
        Dim oPollingReply As New CYTEREN.SFReader.PollingReply
        Dim bData() As Byte = Nothing
        Dim bPolling As Boolean
        Dim iMaxCount As Integer
        Dim iQueryRetry As Integer

        With m_oSFReader
            If .PortOpen Then
                If chkPollingLog.Checked Then
                    showResult("Polling...")
                End If
                .GNetTimeout = 5000
                .ActiveAddress = 0
                bPolling = .Polling(oPollingReply, 0)
                If bPolling Then
                    If chkPollingLog.Checked Then
                        showResult("ok:", False)
                    End If
                    bPolling = False
                    iMaxCount = .GetReplyValuesCount
                    iQueryRetry = 0
                    Do Until bPolling
                        Threading.Thread.Sleep(100)
                        Application.DoEvents()
                        bPolling = (iMaxCount = .GetReplyValuesCount) Or (iQueryRetry > 50)
                        iMaxCount = .GetReplyValuesCount
                        iQueryRetry += 1
                    Loop
                    ' Skips replies shorter than three bytes and any that GetReplyValues rejects.
                    ' A reply is matched to its list item by the "RID," prefix that
                    ' ReaderContent.ToString begins with, so address 1 finds "1,3(0)" but not
                    ' "12,...".
                    For ix = 0 To .GetReplyValuesCount() - 1
                        If .GetReplyValues(ix, bData, -1, 0) AndAlso bData IsNot Nothing AndAlso bData.Length >= 3 Then
                            oPollingReply.ReplyData = bData
                            If chkPollingLog.Checked Then
                                showResult("Reader-" & .GetReplyAddress(ix) & "(" & oPollingReply.BufferCount & ")", False)
                            End If
                            Dim iFind As Integer
                            iFind = lstReaders.FindString(.GetReplyAddress(ix) & ",")
                            If iFind >= 0 Then
                                ' Stores the buffer count the reply reported and advances the
                                ' item's spinner mark.
                                refreshReaderLst(iFind, oPollingReply.BufferCount, True)
                            End If
                        End If
                    Next
                    If chkPollingLog.Checked Then
                        showResult("")
                    End If
                    Polling = True
                Else
                    showResult("ng:", False)
                    showResult(.GetReplyValuesCount)
                    Polling = False
                End If
            End If
        End With
    End Function

    ''' <summary>
    ''' Fetches at most one buffer per reader per call, so a reader showing BufferCount 3 gives one
    ''' record and drops to 2. Every item is written back, even one with nothing to fetch, so each
    ''' line shows its current count and the spinner mark stays as it was.
    ''' </summary>
    Private Sub getReadersData()
        Dim bData() As Byte
        Dim bReader As ReaderContent
        For ix = 0 To lstReaders.Items.Count - 1
            bReader = lstReaders.Items(ix)
            If bReader.BufferCount > 0 Then
                bData = getReaderData(bReader)
                If bData IsNot Nothing Then
                    showResult("Reader" & bReader.RID & " Data : " & BitConverter.ToString(bData))
                End If
            End If
            refreshReaderLst(ix, bReader.BufferCount)
        Next

    End Sub

    ''' <summary>
    ''' oReader refers to the list item itself, so the count and LastBuffer changes land there.
    ''' LastBuffer is overwritten with whatever bData holds after the call, whether it succeeded or
    ''' not.
    ''' </summary>
    Private Function getReaderData(ByRef oReader As ReaderContent) As Byte()
        Dim bData() As Byte = Nothing

        With m_oSFReader
            ' 1. Change Active Address.
            ' 2. request reader data.
            .ActiveAddress = oReader.RID
            If .GetBufferData(bData) Then
                ' 3. If get reader data success then count down reader Buffer count.
                oReader.BufferCount -= 1
            End If
            ' 4. Update content to List.
            oReader.LastBuffer = bData
        End With

        getReaderData = bData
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
        getReadersData()
    End Sub

    Private Sub chkContinuePolling_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkContinuePolling.CheckedChanged
        ' Seconds times 1000, so "1.5" gives 1500 ms. Zero or non-numeric text, which gives no
        ' whole millisecond, keeps the interval set before. The text is read only when the box is
        ' toggled.
        If Val(txtInterval.Text) * 1000 >= 1 Then timerPolling.Interval = Val(txtInterval.Text) * 1000
        m_bContinuePolling = chkContinuePolling.Checked
    End Sub

    ''' <summary>
    ''' Writing the item back into the list makes the list redraw that line from ToString. Polling
    ''' True advances the spinner mark one of five steps, and False leaves it.
    ''' </summary>
    Private Sub refreshReaderLst(ByVal iListIndex As Integer, ByVal iBufferCount As Integer, Optional ByVal bPolling As Boolean = False)
        Dim aReader As ReaderContent
        aReader = lstReaders.Items(iListIndex)
        aReader.Polling = bPolling
        aReader.BufferCount = iBufferCount
        lstReaders.Items(iListIndex) = aReader
    End Sub


    ''' <summary>
    ''' Reads the stored template back by FID. Passing needs both a successful read and a
    ''' byte-for-byte match with the enrolled template, though the Success line reports only the
    ''' read. A failed connect falls through to the final line with bResult still False.
    ''' </summary>
    Private Sub cmdReadFinger_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReadFinger.Click
        Dim bResult As Boolean
        Dim bFingerBuffers() As Byte = Nothing

        If m_oSFReader.PortOpen = False Then
            If m_oSFReader.AutoScan(-1, -1, m_szSetPort, False) = False Then
                GoTo Reader_Not_Found
            End If
        End If

        bResult = m_oSFReader.GetFingerTmp(m_iFingerID, bFingerBuffers)
        If bResult Then
            'Compare
            bResult = (BitConverter.ToString(m_bFingerBuffers) = BitConverter.ToString(bFingerBuffers))
            showResult("Reader Fingerprint Success!" & vbCrLf & "Finger Buffer Size =" & bFingerBuffers.Length & " bytes")
        Else
            showResult("Reader Fingerprint Fail!")
        End If

        GoTo MySub_End

Reader_Not_Found:
        showResult("Do not find SmaFinger Reader!")

MySub_End:
        showResult("Reader Fingerprint : " & m_iFingerID & " " & IIf(bResult, "OK", "NG"))

        If bResult Then
            cmdDeleteFP.Enabled = True
            If m_bAuto Then
                m_szAutoStep = "DeleteFP"
            End If
        End If
    End Sub


    ''' <summary>
    ''' Prints only while chkMonitor is checked. For port open and close, a first buffer byte of 1
    ''' is shown as OK and anything else as NG.
    ''' </summary>
    Private Sub m_oSFReader_OnMonitor(ByRef oSender As CYTEREN.IO.ISerialPort, ByVal iEvent As CYTEREN.IO.ISerialPort.CommMonitorEventConstants, ByRef bBuffer() As Byte) Handles m_oSFReader.OnMonitor
        If chkMonitor.Checked Then
            Select Case iEvent
                Case CYTEREN.IO.ISerialPort.CommMonitorEventConstants.ComAnswer
                    showResult("SFReader Monitor: (Answer)" & BitConverter.ToString(bBuffer))
                Case CYTEREN.IO.ISerialPort.CommMonitorEventConstants.ComRequest
                    showResult("SFReader Monitor: (Request)" & BitConverter.ToString(bBuffer))
                Case CYTEREN.IO.ISerialPort.CommMonitorEventConstants.ComPortOpen
                    showResult("SFReader Monitor: Port Open " & IIf(bBuffer(0) = 1, "OK", "NG"))
                Case CYTEREN.IO.ISerialPort.CommMonitorEventConstants.ComPortClosing
                    showResult("SFReader Monitor: Port Closing ... ")
                Case CYTEREN.IO.ISerialPort.CommMonitorEventConstants.ComPortClose
                    showResult("SFReader Monitor: Port Close " & IIf(bBuffer(0) = 1, "OK", "NG"))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Connects with AutoScan on an empty port if needed. It then sends the typed command once, or
    ''' repeatedly while chkContinue is checked and each query succeeds.
    ''' </summary>
    Private Sub cmdQuery_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuery.Click
        Dim bResult As Boolean

        If m_oSFReader.PortOpen = False Then
            m_oSFReader.AutoScan(-1, -1, "", False)
        End If
        If m_oSFReader.PortOpen Then
            m_oSFReader.IsMonitorIO = True
            Do
                bResult = QueryEx(txtFunc.Text & "," & txtParams.Text)
                If chkContinue.Checked = False Then bResult = False
            Loop Until bResult = False
        End If

    End Sub

    Private Function QueryEx(ByVal szCMD As String) As Boolean
        Dim bCMd As Byte
        Dim bCMDs() As Byte

        Dim aCMD() As String

        Dim szCmds As String

        ' A blank line sends nothing. A line without a comma sends the command without params.
        If Trim(szCMD) = "" Then Return True
        ' Appending a comma guarantees a second field, and text after a second comma is dropped,
        ' so "10,01,02" sends only 01.
        aCMD = Split(szCMD & ",", ",")

        ' Input is "cmd,params" in hex. The command is masked to one byte. Params are taken two
        ' digits at a time, and an odd count is padded with "0": "10,0102F" sends 0x10 with
        ' {01,02,F0}. Empty params send a zero-length payload.
        bCMd = CByte(Val("&H" & aCMD(0)) And 255)
        ' Starts as an empty array and grows by one byte for each pair of digits.
        ReDim bCMDs(-1)
        For ix = 1 To Len(aCMD(1)) Step 2
            szCmds = Mid(aCMD(1) & "0", ix, 2)
            ReDim Preserve bCMDs(bCMDs.Length)
            bCMDs(bCMDs.Length - 1) = Val("&H" & szCmds)
        Next
        With m_oSFReader
            QueryEx = .Query(bCMd, bCMDs, -1, 0)
        End With

    End Function

    Private Sub cmdDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDisconnect.Click
        m_oSFReader.PortOpen = False
    End Sub

    ''' <summary>
    ''' Sends the lines of txtCMDs in turn, wrapping to the first after the last, until a query
    ''' fails or chkContinue is unchecked. Blank lines count as success and keep the loop going, and
    ''' DoEvents lets the box be cleared during the run.
    ''' </summary>
    Private Sub cmdQuery2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuery2.Click
        Dim bResult As Boolean

        If m_oSFReader.PortOpen = False Then
            m_oSFReader.AutoScan(-1, -1, "", False)
        End If
        If m_oSFReader.PortOpen AndAlso txtCMDs.Lines.Length > 0 Then
            m_oSFReader.IsMonitorIO = True
            Dim ix As Integer
            ix = 0
            Do
                bResult = QueryEx(txtCMDs.Lines(ix))
                If chkContinue.Checked = False Then bResult = False
                ix += 1
                If ix >= txtCMDs.Lines.Length Then ix = 0
                My.Application.DoEvents()
            Loop Until bResult = False
        End If
    End Sub

    Private Sub cmdRefreshPorts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefreshPorts.Click
        ' Clears and refills the port list, so the previous selection is lost.
        With cboCommport.Items
            .Clear()
            .AddRange(m_oSFReader.EnumCommPortEx())
        End With
    End Sub


    ''' <summary>
    ''' Holds one bus reader: its RID, its four-byte XID stored most significant byte first, the
    ''' buffer count from the last poll, the last fetched data, and a spinner index for display.
    ''' </summary>
    Public Class ReaderContent
        'Class格式只為老師課程的例子
        Private iRID As Integer
        Private bXID() As Byte = New Byte(3) {}
        Private iBufferCount As Integer
        Private bBuffer() As Byte
        Private iCheckPolling As Integer

        Public Sub New(ByVal iXID As Integer)
            XIDInt = iXID
        End Sub

        Public Sub New(ByVal szXID As String)
            XIDStr = szXID
        End Sub

        Property RID As Integer
            Get
                Return iRID
            End Get
            Set(ByVal value As Integer)
                iRID = value
            End Set
        End Property

        ''' <summary>
        ''' The setter copies into the internal array and ignores arrays that are not four bytes
        ''' long. The getter hands out the internal array itself, so changing the returned bytes
        ''' changes the XID.
        ''' </summary>
        Property XID As Byte()
            Get
                Return bXID
            End Get
            Set(ByVal value As Byte())
                If value.Length = 4 Then
                    Array.Copy(value, bXID, 4)
                End If
            End Set
        End Property

        Property XIDStr As String
            ' 要看前面多少BYTE為零，要使用動態BYTE長度 
            ' 請同時兩個版本以COM3 (PC RS-422)來起始。
            ' 未設定前XID = "00-00-00-03" to 
            ' COM3 XID = 3
            ' COM4 XID = 4
            Get
                ' Eight hex digits without dashes, so XID 3 gives "00000003".
                Dim szXID As String
                szXID = BitConverter.ToString(bXID, 0, 4)
                Return Replace(szXID, "-", "")
            End Get
            Set(ByVal value As String)
                ' The text is parsed as hex, and zero or unparsable text leaves the XID as it was.
                ' The Long's eight little-endian bytes are reversed and the last four kept, so
                ' "1A2B" stores 00-00-1A-2B.
                If Val("&H" & value) <> 0 Then
                    Dim bXIDs() As Byte = BitConverter.GetBytes(CLng(Val("&H" & value)))
                    Array.Reverse(bXIDs)
                    Array.Copy(bXIDs, bXIDs.Length - 4, bXID, 0, 4)
                End If
            End Set
        End Property

        Property XIDInt As Integer
            Get
                Dim bXIDs() As Byte = New Byte(3) {}

                ' Reverses a copy back to little-endian order for ToInt32, which exactly undoes
                ' the setter: stored 00-00-00-03 gives 3.
                Array.Copy(bXID, bXIDs, 4)
                Array.Reverse(bXIDs)
                Return BitConverter.ToInt32(bXIDs, 0)
            End Get
            Set(ByVal value As Integer)
                ' Stores big-endian: 3 becomes {00,00,00,03}.
                Dim bXIDs() As Byte = BitConverter.GetBytes(value)
                Array.Reverse(bXIDs)
                Array.Copy(bXIDs, bXIDs.Length - 4, bXID, 0, 4)
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' The display text is "RID,XID(count)" followed by a two-character mark chosen by
            ' iCheckPolling, from 0 to 4; for example "2,3(1) |" when the index is 3. Polling
            ' finds items by the text before the first comma, so that prefix must stay first.
            ToString = iRID & "," & XIDInt & "(" & BufferCount & ")" & Choose(iCheckPolling + 1, "  ", "--", " \", " |", " /")
        End Function

        Public Property BufferCount As Integer
            Get
                Return iBufferCount
            End Get
            Set(ByVal value As Integer)
                iBufferCount = value
            End Set
        End Property

        WriteOnly Property Polling As Boolean
            Set(ByVal value As Boolean)
                ' Each True moves the mark through 0 to 4 and back to 0; False changes nothing.
                If value Then
                    iCheckPolling += 1
                    iCheckPolling = iCheckPolling Mod 5
                End If
            End Set
        End Property


        Property LastBuffer As Byte()
            Get
                Return bBuffer
            End Get
            Set(ByVal value As Byte())
                bBuffer = value
            End Set
        End Property


    End Class

End Class
