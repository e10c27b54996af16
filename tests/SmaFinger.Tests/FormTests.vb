Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The form's jobs on the stand-ins, on the ports the test config lists: the SmaFinger reader on
''' the first, the Mifare reader on the second.
''' </summary>
Public Class FormTests
    Private Const FINGER_PORT As String = "TCP:127.0.0.1:47011"

    ''' <summary>
    ''' Fixed ports instead of the free-port probe, because the form only offers the ports the test
    ''' config lists.
    ''' </summary>
    Private Shared Function Reader(Optional ByVal szArguments As String = "") As DeviceStandIn
        Return New DeviceStandIn("SmaFingerReader", szArguments, 47011)
    End Function

    Private Shared Function Mifare() As DeviceStandIn
        Return New DeviceStandIn("MifareReaderStandIn", "", 47012)
    End Function

    <Fact>
    Public Sub AutoTest_RunsEveryStepThroughTheDialogsToSuccess()
        Using oDevice = Reader(), oForm As New FormDriver
            Assert.Contains(FINGER_PORT, oForm.Control(Of ComboBox)("cboCommport").Items.Cast(Of String))
            ' An empty port box gives the "Please Select Commport" prompt instead of opening a
            ' port.
            oForm.Connect("")
            Assert.Contains("Please Select Commport", oForm.Result)

            oForm.Connect(FINGER_PORT)
            Assert.Contains("SmaFinger Connect OK", oForm.Result)
            oForm.Click("cmdAutoTest_Click")
            ' FormDriver's timer answers each message box Yes, so the auto test runs unattended;
            ' on timeout the form's Result text becomes the failure message.
            Assert.True(oForm.WaitFor(Function() oForm.Messages.Contains("Test Success!!"), 60), oForm.Result)
            ' Each step line is matched verbatim against what the form writes to Result.
            For Each szStep In {"Enroll Finger : OK", "Verify Finger : OK", "Stroe FingerOK", "Identify Finger OK",
                                "Check User Data OK", "Reader Fingerprint : 1 OK", "Delete Finger : 1 OK"}
                Assert.Contains(szStep, oForm.Result)
            Next
            ' Once the auto test finishes, the finger reader's port is closed.
            Assert.False(oForm.Form.m_oSFReader.PortOpen)
        End Using
    End Sub

    <Fact>
    Public Sub Dialog_CancelStopsAVerifyWaitingForAFinger()
        Using oDevice = Reader("--finger judy"), oForm As New FormDriver
            oForm.Connect(FINGER_PORT)
            oForm.Click("cmdInfo_Click")
            oForm.Click("cmdEnrollFP_Click")
            Assert.Contains("Enroll Finger : OK", oForm.Result)
            oDevice.Say("finger none")
            ' Cancel is pressed once the dialog has shown the reader's "no finger" guidance.
            Dim oCancel As New Timer With {.Interval = 100}
            ' Polls every 100 ms for an open form whose labMessage reads "No finger detected", and
            ' stops itself before clicking so Cancel is pressed only once.
            AddHandler oCancel.Tick, Sub()
                                         Dim oDialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Controls.Find("labMessage", True).Any(Function(c) c.Text = "No finger detected"))
                                         If oDialog IsNot Nothing Then
                                             oCancel.Stop()
                                             CType(oDialog.Controls.Find("cmdCancel", True).Single(), Button).PerformClick()
                                         End If
                                     End Sub
            ' Started before the click because a WinForms timer ticks only while a message loop
            ' runs, which here is the verify dialog's own loop.
            oCancel.Start()
            oForm.Click("cmdVerifyFP_Click")
            Assert.Contains("Verify Finger : NG", oForm.Result)
            oDevice.Say("finger judy")
            oForm.WaitFor(Function() False, 1)
            oForm.Click("cmdVerifyFP_Click")
            Assert.Contains("Verify Finger : OK", oForm.Result)
        End Using
    End Sub

    <Fact>
    Public Sub RawQueries_ShowTheMonitorAndTheHiddenButtonsReachTheReader()
        Using oDevice = Reader("--finger gina"), oForm As New FormDriver
            oForm.Connect(FINGER_PORT)
            ' With the monitor on, every request and answer is written to Result as dash-separated
            ' hex bytes.
            oForm.Control(Of CheckBox)("chkMonitor").Checked = True
            oForm.Control(Of TextBox)("txtFunc").Text = "3F"
            oForm.Control(Of TextBox)("txtParams").Text = "01"
            oForm.Click("cmdQuery_Click")
            ' The function and parameter boxes take hex text; 3F and 01 appear as the last two
            ' bytes of the request.
            Assert.Contains("SFReader Monitor: (Request)01-00-3F-01-01", oForm.Result)
            Assert.Contains("SFReader Monitor: (Answer)01-00-06-00", oForm.Result)
            ' Two command lines, each ending in a comma; only the D3 request is checked.
            oForm.Control(Of TextBox)("txtCMDs").Lines = {"D3,", "01,"}
            oForm.Click("cmdQuery2_Click")
            Assert.Contains("(Request)01-00-D3-00", oForm.Result)
            ' A line without a comma sends the command alone; an empty box sends nothing.
            oForm.Control(Of TextBox)("txtCMDs").Text = "D4"
            oForm.Click("cmdQuery2_Click")
            Assert.Contains("(Request)01-00-D4-00", oForm.Result)
            oForm.Control(Of TextBox)("txtCMDs").Text = ""
            ' An empty command box is only required not to throw.
            oForm.Click("cmdQuery2_Click")

            oForm.Click("cmdBuzzer_Click")
            oForm.Click("cmdFingerCount_Click")
            ' Buzzer and finger count each show one message box; their texts are recorded in click
            ' order, "True" first and then "0".
            Assert.True(oForm.WaitFor(Function() oForm.Messages.Count >= 2))
            Assert.Equal({"True", "0"}, oForm.Messages.Take(2))

            oForm.Click("cmdChangeLED_Click")
            Assert.True(oForm.WaitFor(Function() oDevice.Output.Where(Function(l) l.StartsWith("raw J")).Count() = 5, 10))
            Assert.Equal({"raw J 42", "raw J 38", "raw J 37", "raw J 30", "raw J 41"}, oDevice.Output.Where(Function(l) l.StartsWith("raw")))

            oForm.Click("cmdDisconnect_Click")
            Assert.False(oForm.Form.m_oSFReader.PortOpen)
            ' After Disconnect, refreshing the list still offers the finger port.
            oForm.Click("cmdRefreshPorts_Click")
            Assert.Contains(FINGER_PORT, oForm.Control(Of ComboBox)("cboCommport").Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Public Sub MultiReader_AddsReadersByXidPollsAndFetchesTheirRecords()
        Using oDevice = Reader("--xids 3,4,5"), oForm As New FormDriver
            oForm.Connect(FINGER_PORT)
            oForm.Click("cmdMultiReaderTest_Click")
            ' The multi-reader view collapses Panel1 of the split container.
            Assert.True(oForm.Control(Of SplitContainer)("splitTestTools").Panel1Collapsed)
            For Each szXID In {"3", "4"}
                oForm.Control(Of TextBox)("txtXIDNo").Text = szXID
                oForm.Click("cmdAddReader_Click")
            Next
            Dim oReaders = oForm.Control(Of ListBox)("lstReaders")
            Assert.Equal(2, oReaders.Items.Count)
            ' XID 4 is the second reader added, so item 1 starts "2,4"; one poll raises its count
            ' to (1), and fetching its data ("Reader2 Data") brings it back to (0).
            oDevice.Say("touch 4 hank")
            oForm.Control(Of CheckBox)("chkPollingLog").Checked = True
            oForm.Click("cmdPolling_Click")
            Assert.StartsWith("2,4(1)", oReaders.Items(1).ToString())
            oForm.Click("cmdGetData_Click")
            Assert.Contains("Reader2 Data : FF-FF-", oForm.Result)
            Assert.StartsWith("2,4(0)", oReaders.Items(1).ToString())

            oDevice.Say("touch 3 hank")
            ' With the interval at 0.2 and continuous polling on, the touch on XID 3, the first
            ' reader, shows up as Reader1 data within 10 seconds.
            oForm.Control(Of TextBox)("txtInterval").Text = "0.2"
            oForm.Control(Of CheckBox)("chkContinuePolling").Checked = True
            Assert.True(oForm.WaitFor(Function() oForm.Result.Contains("Reader1 Data : FF-FF-"), 10))
            oForm.Control(Of CheckBox)("chkContinuePolling").Checked = False
            ' An empty interval keeps the one set before.
            oForm.Control(Of TextBox)("txtInterval").Text = ""
            oForm.Control(Of CheckBox)("chkContinuePolling").Checked = True
            ' Turning continuous polling on and off with an empty interval is only required not to
            ' throw.
            oForm.Control(Of CheckBox)("chkContinuePolling").Checked = False

            ' A reader added after Connect is pressed again gets the next RID, not a listed one.
            oForm.Connect(FINGER_PORT)
            oForm.Control(Of TextBox)("txtXIDNo").Text = "5"
            oForm.Click("cmdAddReader_Click")
            ' The third reader added gets RID 3 and XID 5, so its item starts "3,5".
            Assert.StartsWith("3,5", oReaders.Items(2).ToString())
            Dim oSplit = oForm.Control(Of SplitContainer)("splitTestTools")
            ' Normal test collapses Panel2 and shows Panel1; pressing multi-reader test again
            ' flips both back.
            oForm.Click("cmdNormalTest_Click")
            Assert.True(oSplit.Panel2Collapsed)
            Assert.False(oSplit.Panel1Collapsed)
            oForm.Click("cmdMultiReaderTest_Click")
            Assert.True(oSplit.Panel1Collapsed)
            Assert.False(oSplit.Panel2Collapsed)
        End Using
    End Sub

    <Fact>
    Public Sub Mifare_ScanFormatIssueAndBlockButtons()
        Using oDevice = Reader("--finger ivy"), oCard = Mifare(), oForm As New FormDriver
            oForm.Click("cmdAutoScan_Click")
            Assert.EndsWith("MF RWD ON TCP:127.0.0.1:47012", oForm.Form.Text)
            oCard.Say("remove")
            oForm.Click("cmdCardIssue_Click")
            ' With the card removed, Card Issue ends in the "Cannot find Card on Reader!" message
            ' box.
            Assert.True(oForm.WaitFor(Function() oForm.Messages.Contains("Cannot find Card on Reader!")))
            oCard.Say("put")
            Assert.True(oForm.WaitFor(Function() oForm.Result.Contains("Card Event : Card Present")))
            ' The remove event written before the card was put back is also in Result.
            Assert.Contains("Card Event : Card Remove", oForm.Result)

            ' On the blank card, Write Block formats it with the application only, so sector 2
            ' stays free under the MAD keys, and Read Block reads the application block back.
            oForm.Click("cmdWriteBlock_Click")
            ' The first of the three messages is not checked; only the last two are compared.
            Assert.True(oForm.WaitFor(Function() oForm.Messages.Count = 3, 60))
            Assert.Equal({"Write APP OK", "Write Block OK"}, oForm.Messages.Skip(1))
            ' Messages is cleared between actions, so each count and sequence starts from zero.
            oForm.Messages.Clear()
            oForm.Click("cmdReadBlock_Click")
            Assert.True(oForm.WaitFor(Function() oForm.Messages.Count = 2))
            Assert.Equal({"Read APP OK", "Read Block OK"}, oForm.Messages)

            Dim oProgress As New List(Of Integer)
            ' Records the progress bar's value at each "Format" message; a maximum of 100 shows
            ' the bar reached full during the format.
            AddHandler oForm.Form.m_oMFReader.OnMessages, Sub(t, szMessage, i) If szMessage = "Format" Then oProgress.Add(oForm.Control(Of ProgressBar)("progBar").Value)
            oForm.Messages.Clear()
            oForm.Click("cmdFormat_Click")
            Assert.True(oForm.WaitFor(Function() oForm.Messages.Contains("Assign Fingerprint AID OK"), 60), String.Join("|", oForm.Messages))
            Assert.Equal(100, oProgress.Max())
            ' The format reports each assignment in this order: the application AID, 1000 to 1006,
            ' then the fingerprint AID.
            Assert.Equal({"Format OK", "Assign APP AID OK", "Assign 1000 OK", "Assign 1001 OK", "Assign 1002 OK", "Assign 1003 OK",
                          "Assign 1004 OK", "Assign 1005 OK", "Assign 1006 OK", "Assign Fingerprint AID OK"}, oForm.Messages)
            oForm.Click("cmdIsFormated_Click")
            Assert.Contains("MAD Format : True", oForm.Result)
            ' The listed AIDs are the ones the format assigned, in the same order.
            Assert.Contains("AID List : 4719,1000,1001,1002,1003,1004,1005,1006,4839", oForm.Result)
            Assert.Contains("size of FP AID : 336", oForm.Result)

            ' The finger reader is connected only after the card is formatted, and then Card Issue
            ' runs with both readers open.
            oForm.Connect(FINGER_PORT)
            oForm.Messages.Clear()
            oForm.Click("cmdCardIssue_Click")
            Assert.True(oForm.WaitFor(Function() oForm.Messages.Any(Function(m) m.StartsWith("Issue")), 60))
            ' Only the last message is required to be "Issue OK"; WaitFor stops at the first one
            ' starting with "Issue".
            Assert.Equal("Issue OK", oForm.Messages.Last())

            ' Sector 2 now belongs to AID 1000 under its own keys: the MAD key reads it no more.
            oForm.Messages.Clear()
            oForm.Click("cmdReadBlock_Click")
            Assert.True(oForm.WaitFor(Function() oForm.Messages.Count = 2))
            ' The application block still reads, but the block in sector 2 now fails.
            Assert.Equal({"Read APP OK", "Read Block NG"}, oForm.Messages)
        End Using
    End Sub
End Class
