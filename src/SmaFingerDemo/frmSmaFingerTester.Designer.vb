<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSmaFingerTester
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdAutoTest = New System.Windows.Forms.Button()
        Me.cmdInfo = New System.Windows.Forms.Button()
        Me.cmdEnrollFP = New System.Windows.Forms.Button()
        Me.cmdVerifyFP = New System.Windows.Forms.Button()
        Me.cmdStoreFP = New System.Windows.Forms.Button()
        Me.cmdDeleteFP = New System.Windows.Forms.Button()
        Me.cmdUserData = New System.Windows.Forms.Button()
        Me.cmdIdentifyFP = New System.Windows.Forms.Button()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.cmdBuzzer = New System.Windows.Forms.Button()
        Me.cmdFingerCount = New System.Windows.Forms.Button()
        Me.timerAuto = New System.Windows.Forms.Timer(Me.components)
        Me.grpMifare = New System.Windows.Forms.GroupBox()
        Me.cmdCardIssue = New System.Windows.Forms.Button()
        Me.cmdFormat = New System.Windows.Forms.Button()
        Me.cmdAutoScan = New System.Windows.Forms.Button()
        Me.progBar = New System.Windows.Forms.ProgressBar()
        Me.cboCommport = New System.Windows.Forms.ComboBox()
        Me.cmdConnect = New System.Windows.Forms.Button()
        Me.cmdReadBlock = New System.Windows.Forms.Button()
        Me.cmdWriteBlock = New System.Windows.Forms.Button()
        Me.cmdChangeLED = New System.Windows.Forms.Button()
        Me.cmdIsFormated = New System.Windows.Forms.Button()
        Me.splitTestTools = New System.Windows.Forms.SplitContainer()
        Me.cmdMultiReaderTest = New System.Windows.Forms.Button()
        Me.cmdReadFinger = New System.Windows.Forms.Button()
        Me.chkContinuePolling = New System.Windows.Forms.CheckBox()
        Me.chkPollingLog = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtInterval = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdGetData = New System.Windows.Forms.Button()
        Me.cmdPolling = New System.Windows.Forms.Button()
        Me.cmdAddReader = New System.Windows.Forms.Button()
        Me.txtXIDNo = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lstReaders = New System.Windows.Forms.ListBox()
        Me.cmdNormalTest = New System.Windows.Forms.Button()
        Me.timerPolling = New System.Windows.Forms.Timer(Me.components)
        Me.txtFunc = New System.Windows.Forms.TextBox()
        Me.txtParams = New System.Windows.Forms.TextBox()
        Me.cmdQuery = New System.Windows.Forms.Button()
        Me.cmdDisconnect = New System.Windows.Forms.Button()
        Me.chkContinue = New System.Windows.Forms.CheckBox()
        Me.txtCMDs = New System.Windows.Forms.TextBox()
        Me.cmdQuery2 = New System.Windows.Forms.Button()
        Me.panelTest = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.chkMonitor = New System.Windows.Forms.CheckBox()
        Me.cmdRefreshPorts = New System.Windows.Forms.Button()
        Me.chkOnlyTestSet = New System.Windows.Forms.CheckBox()
        Me.grpMifare.SuspendLayout()
        Me.splitTestTools.Panel1.SuspendLayout()
        Me.splitTestTools.Panel2.SuspendLayout()
        Me.splitTestTools.SuspendLayout()
        Me.panelTest.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdAutoTest
        '
        Me.cmdAutoTest.Location = New System.Drawing.Point(4, 25)
        Me.cmdAutoTest.Name = "cmdAutoTest"
        Me.cmdAutoTest.Size = New System.Drawing.Size(91, 23)
        Me.cmdAutoTest.TabIndex = 0
        Me.cmdAutoTest.Text = "Auto Test"
        Me.cmdAutoTest.UseVisualStyleBackColor = True
        '
        'cmdInfo
        '
        Me.cmdInfo.Location = New System.Drawing.Point(4, 51)
        Me.cmdInfo.Name = "cmdInfo"
        Me.cmdInfo.Size = New System.Drawing.Size(91, 23)
        Me.cmdInfo.TabIndex = 1
        Me.cmdInfo.Text = "Infomation"
        Me.cmdInfo.UseVisualStyleBackColor = True
        '
        'cmdEnrollFP
        '
        Me.cmdEnrollFP.Enabled = False
        Me.cmdEnrollFP.Location = New System.Drawing.Point(4, 77)
        Me.cmdEnrollFP.Name = "cmdEnrollFP"
        Me.cmdEnrollFP.Size = New System.Drawing.Size(91, 23)
        Me.cmdEnrollFP.TabIndex = 2
        Me.cmdEnrollFP.Text = "Enroll Finger"
        Me.cmdEnrollFP.UseVisualStyleBackColor = True
        '
        'cmdVerifyFP
        '
        Me.cmdVerifyFP.Enabled = False
        Me.cmdVerifyFP.Location = New System.Drawing.Point(4, 103)
        Me.cmdVerifyFP.Name = "cmdVerifyFP"
        Me.cmdVerifyFP.Size = New System.Drawing.Size(91, 23)
        Me.cmdVerifyFP.TabIndex = 3
        Me.cmdVerifyFP.Text = "Verify Finger"
        Me.cmdVerifyFP.UseVisualStyleBackColor = True
        '
        'cmdStoreFP
        '
        Me.cmdStoreFP.Enabled = False
        Me.cmdStoreFP.Location = New System.Drawing.Point(4, 129)
        Me.cmdStoreFP.Name = "cmdStoreFP"
        Me.cmdStoreFP.Size = New System.Drawing.Size(91, 23)
        Me.cmdStoreFP.TabIndex = 4
        Me.cmdStoreFP.Text = "Store Finger"
        Me.cmdStoreFP.UseVisualStyleBackColor = True
        '
        'cmdDeleteFP
        '
        Me.cmdDeleteFP.Enabled = False
        Me.cmdDeleteFP.Location = New System.Drawing.Point(4, 233)
        Me.cmdDeleteFP.Name = "cmdDeleteFP"
        Me.cmdDeleteFP.Size = New System.Drawing.Size(91, 23)
        Me.cmdDeleteFP.TabIndex = 7
        Me.cmdDeleteFP.Text = "Delete Finger"
        Me.cmdDeleteFP.UseVisualStyleBackColor = True
        '
        'cmdUserData
        '
        Me.cmdUserData.Enabled = False
        Me.cmdUserData.Location = New System.Drawing.Point(4, 181)
        Me.cmdUserData.Name = "cmdUserData"
        Me.cmdUserData.Size = New System.Drawing.Size(91, 23)
        Me.cmdUserData.TabIndex = 6
        Me.cmdUserData.Text = "Check User Data"
        Me.cmdUserData.UseVisualStyleBackColor = True
        '
        'cmdIdentifyFP
        '
        Me.cmdIdentifyFP.Enabled = False
        Me.cmdIdentifyFP.Location = New System.Drawing.Point(4, 155)
        Me.cmdIdentifyFP.Name = "cmdIdentifyFP"
        Me.cmdIdentifyFP.Size = New System.Drawing.Size(91, 23)
        Me.cmdIdentifyFP.TabIndex = 5
        Me.cmdIdentifyFP.Text = "Indetify Finger"
        Me.cmdIdentifyFP.UseVisualStyleBackColor = True
        '
        'txtResult
        '
        Me.txtResult.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtResult.Location = New System.Drawing.Point(127, 12)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResult.Size = New System.Drawing.Size(414, 459)
        Me.txtResult.TabIndex = 8
        '
        'cmdBuzzer
        '
        Me.cmdBuzzer.Location = New System.Drawing.Point(473, 21)
        Me.cmdBuzzer.Name = "cmdBuzzer"
        Me.cmdBuzzer.Size = New System.Drawing.Size(75, 23)
        Me.cmdBuzzer.TabIndex = 9
        Me.cmdBuzzer.Text = "Buzzer"
        Me.cmdBuzzer.UseVisualStyleBackColor = True
        Me.cmdBuzzer.Visible = False
        '
        'cmdFingerCount
        '
        Me.cmdFingerCount.Location = New System.Drawing.Point(392, 21)
        Me.cmdFingerCount.Name = "cmdFingerCount"
        Me.cmdFingerCount.Size = New System.Drawing.Size(75, 23)
        Me.cmdFingerCount.TabIndex = 10
        Me.cmdFingerCount.Text = "GetFingerCount"
        Me.cmdFingerCount.UseVisualStyleBackColor = True
        Me.cmdFingerCount.Visible = False
        '
        'timerAuto
        '
        Me.timerAuto.Enabled = True
        Me.timerAuto.Interval = 10
        '
        'grpMifare
        '
        Me.grpMifare.Controls.Add(Me.cmdCardIssue)
        Me.grpMifare.Controls.Add(Me.cmdFormat)
        Me.grpMifare.Controls.Add(Me.cmdAutoScan)
        Me.grpMifare.Location = New System.Drawing.Point(11, 256)
        Me.grpMifare.Name = "grpMifare"
        Me.grpMifare.Size = New System.Drawing.Size(91, 96)
        Me.grpMifare.TabIndex = 11
        Me.grpMifare.TabStop = False
        Me.grpMifare.Text = "Mifare Card"
        '
        'cmdCardIssue
        '
        Me.cmdCardIssue.Location = New System.Drawing.Point(6, 69)
        Me.cmdCardIssue.Name = "cmdCardIssue"
        Me.cmdCardIssue.Size = New System.Drawing.Size(75, 23)
        Me.cmdCardIssue.TabIndex = 2
        Me.cmdCardIssue.Text = "Card Issue"
        Me.cmdCardIssue.UseVisualStyleBackColor = True
        '
        'cmdFormat
        '
        Me.cmdFormat.Location = New System.Drawing.Point(6, 42)
        Me.cmdFormat.Name = "cmdFormat"
        Me.cmdFormat.Size = New System.Drawing.Size(75, 23)
        Me.cmdFormat.TabIndex = 1
        Me.cmdFormat.Text = "Format"
        Me.cmdFormat.UseVisualStyleBackColor = True
        '
        'cmdAutoScan
        '
        Me.cmdAutoScan.Location = New System.Drawing.Point(6, 13)
        Me.cmdAutoScan.Name = "cmdAutoScan"
        Me.cmdAutoScan.Size = New System.Drawing.Size(75, 23)
        Me.cmdAutoScan.TabIndex = 0
        Me.cmdAutoScan.Text = "Auto Scan"
        Me.cmdAutoScan.UseVisualStyleBackColor = True
        '
        'progBar
        '
        Me.progBar.Location = New System.Drawing.Point(0, 0)
        Me.progBar.Name = "progBar"
        Me.progBar.Size = New System.Drawing.Size(553, 16)
        Me.progBar.TabIndex = 2
        '
        'cboCommport
        '
        Me.cboCommport.FormattingEnabled = True
        Me.cboCommport.Location = New System.Drawing.Point(12, 399)
        Me.cboCommport.Name = "cboCommport"
        Me.cboCommport.Size = New System.Drawing.Size(91, 20)
        Me.cboCommport.TabIndex = 12
        '
        'cmdConnect
        '
        Me.cmdConnect.Location = New System.Drawing.Point(12, 419)
        Me.cmdConnect.Name = "cmdConnect"
        Me.cmdConnect.Size = New System.Drawing.Size(91, 23)
        Me.cmdConnect.TabIndex = 13
        Me.cmdConnect.Text = "Connect"
        Me.cmdConnect.UseVisualStyleBackColor = True
        '
        'cmdReadBlock
        '
        Me.cmdReadBlock.Location = New System.Drawing.Point(473, 49)
        Me.cmdReadBlock.Name = "cmdReadBlock"
        Me.cmdReadBlock.Size = New System.Drawing.Size(75, 23)
        Me.cmdReadBlock.TabIndex = 14
        Me.cmdReadBlock.Text = "Read Block"
        Me.cmdReadBlock.UseVisualStyleBackColor = True
        Me.cmdReadBlock.Visible = False
        '
        'cmdWriteBlock
        '
        Me.cmdWriteBlock.Location = New System.Drawing.Point(392, 49)
        Me.cmdWriteBlock.Name = "cmdWriteBlock"
        Me.cmdWriteBlock.Size = New System.Drawing.Size(75, 23)
        Me.cmdWriteBlock.TabIndex = 15
        Me.cmdWriteBlock.Text = "Write Block"
        Me.cmdWriteBlock.UseVisualStyleBackColor = True
        Me.cmdWriteBlock.Visible = False
        '
        'cmdChangeLED
        '
        Me.cmdChangeLED.Location = New System.Drawing.Point(311, 22)
        Me.cmdChangeLED.Name = "cmdChangeLED"
        Me.cmdChangeLED.Size = New System.Drawing.Size(75, 23)
        Me.cmdChangeLED.TabIndex = 16
        Me.cmdChangeLED.Text = "Change LED"
        Me.cmdChangeLED.UseVisualStyleBackColor = True
        Me.cmdChangeLED.Visible = False
        '
        'cmdIsFormated
        '
        Me.cmdIsFormated.Location = New System.Drawing.Point(311, 49)
        Me.cmdIsFormated.Name = "cmdIsFormated"
        Me.cmdIsFormated.Size = New System.Drawing.Size(75, 23)
        Me.cmdIsFormated.TabIndex = 17
        Me.cmdIsFormated.Text = "Check Format"
        Me.cmdIsFormated.UseVisualStyleBackColor = True
        Me.cmdIsFormated.Visible = False
        '
        'splitTestTools
        '
        Me.splitTestTools.Location = New System.Drawing.Point(5, 12)
        Me.splitTestTools.Name = "splitTestTools"
        Me.splitTestTools.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitTestTools.Panel1
        '
        Me.splitTestTools.Panel1.Controls.Add(Me.chkOnlyTestSet)
        Me.splitTestTools.Panel1.Controls.Add(Me.cmdMultiReaderTest)
        Me.splitTestTools.Panel1.Controls.Add(Me.grpMifare)
        Me.splitTestTools.Panel1.Controls.Add(Me.cmdReadFinger)
        Me.splitTestTools.Panel1.Controls.Add(Me.cmdAutoTest)
        Me.splitTestTools.Panel1.Controls.Add(Me.cmdInfo)
        Me.splitTestTools.Panel1.Controls.Add(Me.cmdEnrollFP)
        Me.splitTestTools.Panel1.Controls.Add(Me.cmdVerifyFP)
        Me.splitTestTools.Panel1.Controls.Add(Me.cmdStoreFP)
        Me.splitTestTools.Panel1.Controls.Add(Me.cmdIdentifyFP)
        Me.splitTestTools.Panel1.Controls.Add(Me.cmdUserData)
        Me.splitTestTools.Panel1.Controls.Add(Me.cmdDeleteFP)
        Me.splitTestTools.Panel1MinSize = 0
        '
        'splitTestTools.Panel2
        '
        Me.splitTestTools.Panel2.Controls.Add(Me.chkContinuePolling)
        Me.splitTestTools.Panel2.Controls.Add(Me.chkPollingLog)
        Me.splitTestTools.Panel2.Controls.Add(Me.Label3)
        Me.splitTestTools.Panel2.Controls.Add(Me.txtInterval)
        Me.splitTestTools.Panel2.Controls.Add(Me.Label2)
        Me.splitTestTools.Panel2.Controls.Add(Me.cmdGetData)
        Me.splitTestTools.Panel2.Controls.Add(Me.cmdPolling)
        Me.splitTestTools.Panel2.Controls.Add(Me.cmdAddReader)
        Me.splitTestTools.Panel2.Controls.Add(Me.txtXIDNo)
        Me.splitTestTools.Panel2.Controls.Add(Me.Label1)
        Me.splitTestTools.Panel2.Controls.Add(Me.lstReaders)
        Me.splitTestTools.Panel2.Controls.Add(Me.cmdNormalTest)
        Me.splitTestTools.Panel2MinSize = 0
        Me.splitTestTools.Size = New System.Drawing.Size(116, 381)
        Me.splitTestTools.SplitterDistance = 375
        Me.splitTestTools.TabIndex = 18
        '
        'cmdMultiReaderTest
        '
        Me.cmdMultiReaderTest.Location = New System.Drawing.Point(3, 353)
        Me.cmdMultiReaderTest.Name = "cmdMultiReaderTest"
        Me.cmdMultiReaderTest.Size = New System.Drawing.Size(91, 23)
        Me.cmdMultiReaderTest.TabIndex = 12
        Me.cmdMultiReaderTest.Text = "MultiReader >>"
        Me.cmdMultiReaderTest.UseVisualStyleBackColor = True
        '
        'cmdReadFinger
        '
        Me.cmdReadFinger.Enabled = False
        Me.cmdReadFinger.Location = New System.Drawing.Point(4, 207)
        Me.cmdReadFinger.Name = "cmdReadFinger"
        Me.cmdReadFinger.Size = New System.Drawing.Size(90, 23)
        Me.cmdReadFinger.TabIndex = 19
        Me.cmdReadFinger.Text = "GetFingerTemp"
        Me.cmdReadFinger.UseVisualStyleBackColor = True
        '
        'chkContinuePolling
        '
        Me.chkContinuePolling.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkContinuePolling.AutoSize = True
        Me.chkContinuePolling.Location = New System.Drawing.Point(4, 236)
        Me.chkContinuePolling.Name = "chkContinuePolling"
        Me.chkContinuePolling.Size = New System.Drawing.Size(91, 22)
        Me.chkContinuePolling.TabIndex = 30
        Me.chkContinuePolling.Text = "Polling/Get Data"
        Me.chkContinuePolling.UseVisualStyleBackColor = True
        '
        'chkPollingLog
        '
        Me.chkPollingLog.AutoSize = True
        Me.chkPollingLog.Location = New System.Drawing.Point(7, 264)
        Me.chkPollingLog.Name = "chkPollingLog"
        Me.chkPollingLog.Size = New System.Drawing.Size(72, 16)
        Me.chkPollingLog.TabIndex = 29
        Me.chkPollingLog.Text = "Show Log"
        Me.chkPollingLog.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(84, 214)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(11, 12)
        Me.Label3.TabIndex = 28
        Me.Label3.Text = "S"
        '
        'txtInterval
        '
        Me.txtInterval.Location = New System.Drawing.Point(4, 211)
        Me.txtInterval.MaxLength = 10
        Me.txtInterval.Name = "txtInterval"
        Me.txtInterval.Size = New System.Drawing.Size(74, 22)
        Me.txtInterval.TabIndex = 27
        Me.txtInterval.Text = "1"
        Me.txtInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(5, 196)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 12)
        Me.Label2.TabIndex = 26
        Me.Label2.Text = "Polling Interval:"
        '
        'cmdGetData
        '
        Me.cmdGetData.Location = New System.Drawing.Point(4, 330)
        Me.cmdGetData.Name = "cmdGetData"
        Me.cmdGetData.Size = New System.Drawing.Size(91, 23)
        Me.cmdGetData.TabIndex = 24
        Me.cmdGetData.Text = "Get Data"
        Me.cmdGetData.UseVisualStyleBackColor = True
        '
        'cmdPolling
        '
        Me.cmdPolling.Location = New System.Drawing.Point(4, 301)
        Me.cmdPolling.Name = "cmdPolling"
        Me.cmdPolling.Size = New System.Drawing.Size(91, 23)
        Me.cmdPolling.TabIndex = 23
        Me.cmdPolling.Text = "Polling Once"
        Me.cmdPolling.UseVisualStyleBackColor = True
        '
        'cmdAddReader
        '
        Me.cmdAddReader.Location = New System.Drawing.Point(80, 153)
        Me.cmdAddReader.Name = "cmdAddReader"
        Me.cmdAddReader.Size = New System.Drawing.Size(33, 23)
        Me.cmdAddReader.TabIndex = 22
        Me.cmdAddReader.Text = "Add"
        Me.cmdAddReader.UseVisualStyleBackColor = True
        '
        'txtXIDNo
        '
        Me.txtXIDNo.Location = New System.Drawing.Point(4, 153)
        Me.txtXIDNo.MaxLength = 10
        Me.txtXIDNo.Name = "txtXIDNo"
        Me.txtXIDNo.Size = New System.Drawing.Size(74, 22)
        Me.txtXIDNo.TabIndex = 21
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 44)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 12)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "XID NO:"
        '
        'lstReaders
        '
        Me.lstReaders.FormattingEnabled = True
        Me.lstReaders.ItemHeight = 12
        Me.lstReaders.Location = New System.Drawing.Point(4, 59)
        Me.lstReaders.Name = "lstReaders"
        Me.lstReaders.Size = New System.Drawing.Size(109, 88)
        Me.lstReaders.TabIndex = 19
        '
        'cmdNormalTest
        '
        Me.cmdNormalTest.Location = New System.Drawing.Point(4, 3)
        Me.cmdNormalTest.Name = "cmdNormalTest"
        Me.cmdNormalTest.Size = New System.Drawing.Size(91, 23)
        Me.cmdNormalTest.TabIndex = 13
        Me.cmdNormalTest.Text = "<< Normal Test"
        Me.cmdNormalTest.UseVisualStyleBackColor = True
        '
        'timerPolling
        '
        Me.timerPolling.Enabled = True
        '
        'txtFunc
        '
        Me.txtFunc.Location = New System.Drawing.Point(8, 90)
        Me.txtFunc.Name = "txtFunc"
        Me.txtFunc.Size = New System.Drawing.Size(68, 22)
        Me.txtFunc.TabIndex = 20
        '
        'txtParams
        '
        Me.txtParams.Location = New System.Drawing.Point(82, 90)
        Me.txtParams.Name = "txtParams"
        Me.txtParams.Size = New System.Drawing.Size(100, 22)
        Me.txtParams.TabIndex = 21
        '
        'cmdQuery
        '
        Me.cmdQuery.Location = New System.Drawing.Point(188, 90)
        Me.cmdQuery.Name = "cmdQuery"
        Me.cmdQuery.Size = New System.Drawing.Size(75, 23)
        Me.cmdQuery.TabIndex = 22
        Me.cmdQuery.Text = "Query"
        Me.cmdQuery.UseVisualStyleBackColor = True
        '
        'cmdDisconnect
        '
        Me.cmdDisconnect.Location = New System.Drawing.Point(14, 448)
        Me.cmdDisconnect.Name = "cmdDisconnect"
        Me.cmdDisconnect.Size = New System.Drawing.Size(89, 23)
        Me.cmdDisconnect.TabIndex = 13
        Me.cmdDisconnect.Text = "Disconnect"
        Me.cmdDisconnect.UseVisualStyleBackColor = True
        '
        'chkContinue
        '
        Me.chkContinue.AutoSize = True
        Me.chkContinue.Location = New System.Drawing.Point(188, 68)
        Me.chkContinue.Name = "chkContinue"
        Me.chkContinue.Size = New System.Drawing.Size(64, 16)
        Me.chkContinue.TabIndex = 23
        Me.chkContinue.Text = "continue"
        Me.chkContinue.UseVisualStyleBackColor = True
        '
        'txtCMDs
        '
        Me.txtCMDs.Location = New System.Drawing.Point(8, 22)
        Me.txtCMDs.Multiline = True
        Me.txtCMDs.Name = "txtCMDs"
        Me.txtCMDs.Size = New System.Drawing.Size(174, 63)
        Me.txtCMDs.TabIndex = 24
        '
        'cmdQuery2
        '
        Me.cmdQuery2.Location = New System.Drawing.Point(188, 22)
        Me.cmdQuery2.Name = "cmdQuery2"
        Me.cmdQuery2.Size = New System.Drawing.Size(75, 23)
        Me.cmdQuery2.TabIndex = 25
        Me.cmdQuery2.Text = "Query 2"
        Me.cmdQuery2.UseVisualStyleBackColor = True
        '
        'panelTest
        '
        Me.panelTest.Controls.Add(Me.Label4)
        Me.panelTest.Controls.Add(Me.txtCMDs)
        Me.panelTest.Controls.Add(Me.cmdIsFormated)
        Me.panelTest.Controls.Add(Me.cmdQuery2)
        Me.panelTest.Controls.Add(Me.progBar)
        Me.panelTest.Controls.Add(Me.cmdChangeLED)
        Me.panelTest.Controls.Add(Me.cmdWriteBlock)
        Me.panelTest.Controls.Add(Me.txtFunc)
        Me.panelTest.Controls.Add(Me.cmdReadBlock)
        Me.panelTest.Controls.Add(Me.txtParams)
        Me.panelTest.Controls.Add(Me.chkContinue)
        Me.panelTest.Controls.Add(Me.cmdQuery)
        Me.panelTest.Controls.Add(Me.cmdBuzzer)
        Me.panelTest.Controls.Add(Me.cmdFingerCount)
        Me.panelTest.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.panelTest.Location = New System.Drawing.Point(0, 476)
        Me.panelTest.Name = "panelTest"
        Me.panelTest.Size = New System.Drawing.Size(553, 120)
        Me.panelTest.TabIndex = 26
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(188, 48)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(117, 12)
        Me.Label4.TabIndex = 26
        Me.Label4.Text = "Type ""[Cmd],[Params]"""
        '
        'chkMonitor
        '
        Me.chkMonitor.AutoSize = True
        Me.chkMonitor.Location = New System.Drawing.Point(401, 12)
        Me.chkMonitor.Name = "chkMonitor"
        Me.chkMonitor.Size = New System.Drawing.Size(140, 16)
        Me.chkMonitor.TabIndex = 26
        Me.chkMonitor.Text = "Monitor Communication"
        Me.chkMonitor.UseVisualStyleBackColor = True
        '
        'cmdRefreshPorts
        '
        Me.cmdRefreshPorts.Location = New System.Drawing.Point(106, 396)
        Me.cmdRefreshPorts.Name = "cmdRefreshPorts"
        Me.cmdRefreshPorts.Size = New System.Drawing.Size(12, 23)
        Me.cmdRefreshPorts.TabIndex = 27
        Me.cmdRefreshPorts.Text = "..."
        Me.cmdRefreshPorts.UseVisualStyleBackColor = True
        '
        'chkOnlyTestSet
        '
        Me.chkOnlyTestSet.AutoSize = True
        Me.chkOnlyTestSet.Location = New System.Drawing.Point(0, 3)
        Me.chkOnlyTestSet.Name = "chkOnlyTestSet"
        Me.chkOnlyTestSet.Size = New System.Drawing.Size(123, 16)
        Me.chkOnlyTestSet.TabIndex = 20
        Me.chkOnlyTestSet.Text = "only connect selected"
        Me.chkOnlyTestSet.UseVisualStyleBackColor = True
        '
        'frmSmaFingerTester
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(553, 596)
        Me.Controls.Add(Me.cmdRefreshPorts)
        Me.Controls.Add(Me.chkMonitor)
        Me.Controls.Add(Me.panelTest)
        Me.Controls.Add(Me.splitTestTools)
        Me.Controls.Add(Me.cmdConnect)
        Me.Controls.Add(Me.cboCommport)
        Me.Controls.Add(Me.txtResult)
        Me.Controls.Add(Me.cmdDisconnect)
        Me.Name = "frmSmaFingerTester"
        Me.Text = "Test SmaFinger"
        Me.grpMifare.ResumeLayout(False)
        Me.splitTestTools.Panel1.ResumeLayout(False)
        Me.splitTestTools.Panel1.PerformLayout()
        Me.splitTestTools.Panel2.ResumeLayout(False)
        Me.splitTestTools.Panel2.PerformLayout()
        Me.splitTestTools.ResumeLayout(False)
        Me.panelTest.ResumeLayout(False)
        Me.panelTest.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdAutoTest As System.Windows.Forms.Button
    Friend WithEvents cmdInfo As System.Windows.Forms.Button
    Friend WithEvents cmdEnrollFP As System.Windows.Forms.Button
    Friend WithEvents cmdVerifyFP As System.Windows.Forms.Button
    Friend WithEvents cmdStoreFP As System.Windows.Forms.Button
    Friend WithEvents cmdDeleteFP As System.Windows.Forms.Button
    Friend WithEvents cmdUserData As System.Windows.Forms.Button
    Friend WithEvents cmdIdentifyFP As System.Windows.Forms.Button
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
    Friend WithEvents cmdBuzzer As System.Windows.Forms.Button
    Friend WithEvents cmdFingerCount As System.Windows.Forms.Button
    Friend WithEvents timerAuto As System.Windows.Forms.Timer
    Friend WithEvents grpMifare As System.Windows.Forms.GroupBox
    Friend WithEvents cmdAutoScan As System.Windows.Forms.Button
    Friend WithEvents cmdFormat As System.Windows.Forms.Button
    Friend WithEvents progBar As System.Windows.Forms.ProgressBar
    Friend WithEvents cmdCardIssue As System.Windows.Forms.Button
    Friend WithEvents cboCommport As System.Windows.Forms.ComboBox
    Friend WithEvents cmdConnect As System.Windows.Forms.Button
    Friend WithEvents cmdReadBlock As System.Windows.Forms.Button
    Friend WithEvents cmdWriteBlock As System.Windows.Forms.Button
    Friend WithEvents cmdChangeLED As System.Windows.Forms.Button
    Friend WithEvents cmdIsFormated As System.Windows.Forms.Button
    Friend WithEvents splitTestTools As System.Windows.Forms.SplitContainer
    Friend WithEvents cmdMultiReaderTest As System.Windows.Forms.Button
    Friend WithEvents cmdNormalTest As System.Windows.Forms.Button
    Friend WithEvents cmdAddReader As System.Windows.Forms.Button
    Friend WithEvents txtXIDNo As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lstReaders As System.Windows.Forms.ListBox
    Friend WithEvents cmdGetData As System.Windows.Forms.Button
    Friend WithEvents cmdPolling As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtInterval As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents timerPolling As System.Windows.Forms.Timer
    Friend WithEvents chkPollingLog As System.Windows.Forms.CheckBox
    Friend WithEvents chkContinuePolling As System.Windows.Forms.CheckBox
    Friend WithEvents cmdReadFinger As System.Windows.Forms.Button
    Friend WithEvents txtFunc As System.Windows.Forms.TextBox
    Friend WithEvents txtParams As System.Windows.Forms.TextBox
    Friend WithEvents cmdQuery As System.Windows.Forms.Button
    Friend WithEvents cmdDisconnect As System.Windows.Forms.Button
    Friend WithEvents chkContinue As System.Windows.Forms.CheckBox
    Friend WithEvents txtCMDs As System.Windows.Forms.TextBox
    Friend WithEvents cmdQuery2 As System.Windows.Forms.Button
    Friend WithEvents panelTest As System.Windows.Forms.Panel
    Friend WithEvents chkMonitor As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdRefreshPorts As System.Windows.Forms.Button
    Friend WithEvents chkOnlyTestSet As System.Windows.Forms.CheckBox

End Class
