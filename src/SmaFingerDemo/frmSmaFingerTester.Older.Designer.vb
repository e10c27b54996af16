<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSmaFingerTester
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    '為 Windows Form 設計工具的必要項

    '注意:  以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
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
        Me.cmdReadFinger = New System.Windows.Forms.Button()
        Me.grpMifare.SuspendLayout()
        Me.splitTestTools.Panel1.SuspendLayout()
        Me.splitTestTools.Panel2.SuspendLayout()
        Me.splitTestTools.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdAutoTest
        '
        Me.cmdAutoTest.Location = New System.Drawing.Point(3, 4)
        Me.cmdAutoTest.Name = "cmdAutoTest"
        Me.cmdAutoTest.Size = New System.Drawing.Size(91, 23)
        Me.cmdAutoTest.TabIndex = 0
        Me.cmdAutoTest.Text = "Auto Test"
        Me.cmdAutoTest.UseVisualStyleBackColor = True
        '
        'cmdInfo
        '
        Me.cmdInfo.Location = New System.Drawing.Point(3, 33)
        Me.cmdInfo.Name = "cmdInfo"
        Me.cmdInfo.Size = New System.Drawing.Size(91, 23)
        Me.cmdInfo.TabIndex = 1
        Me.cmdInfo.Text = "Infomation"
        Me.cmdInfo.UseVisualStyleBackColor = True
        '
        'cmdEnrollFP
        '
        Me.cmdEnrollFP.Enabled = False
        Me.cmdEnrollFP.Location = New System.Drawing.Point(3, 62)
        Me.cmdEnrollFP.Name = "cmdEnrollFP"
        Me.cmdEnrollFP.Size = New System.Drawing.Size(91, 23)
        Me.cmdEnrollFP.TabIndex = 2
        Me.cmdEnrollFP.Text = "Enroll Finger"
        Me.cmdEnrollFP.UseVisualStyleBackColor = True
        '
        'cmdVerifyFP
        '
        Me.cmdVerifyFP.Enabled = False
        Me.cmdVerifyFP.Location = New System.Drawing.Point(3, 91)
        Me.cmdVerifyFP.Name = "cmdVerifyFP"
        Me.cmdVerifyFP.Size = New System.Drawing.Size(91, 23)
        Me.cmdVerifyFP.TabIndex = 3
        Me.cmdVerifyFP.Text = "Verify Finger"
        Me.cmdVerifyFP.UseVisualStyleBackColor = True
        '
        'cmdStoreFP
        '
        Me.cmdStoreFP.Enabled = False
        Me.cmdStoreFP.Location = New System.Drawing.Point(3, 120)
        Me.cmdStoreFP.Name = "cmdStoreFP"
        Me.cmdStoreFP.Size = New System.Drawing.Size(91, 23)
        Me.cmdStoreFP.TabIndex = 4
        Me.cmdStoreFP.Text = "Store Finger"
        Me.cmdStoreFP.UseVisualStyleBackColor = True
        '
        'cmdDeleteFP
        '
        Me.cmdDeleteFP.Enabled = False
        Me.cmdDeleteFP.Location = New System.Drawing.Point(3, 207)
        Me.cmdDeleteFP.Name = "cmdDeleteFP"
        Me.cmdDeleteFP.Size = New System.Drawing.Size(91, 23)
        Me.cmdDeleteFP.TabIndex = 7
        Me.cmdDeleteFP.Text = "Delete Finger"
        Me.cmdDeleteFP.UseVisualStyleBackColor = True
        '
        'cmdUserData
        '
        Me.cmdUserData.Enabled = False
        Me.cmdUserData.Location = New System.Drawing.Point(3, 178)
        Me.cmdUserData.Name = "cmdUserData"
        Me.cmdUserData.Size = New System.Drawing.Size(91, 23)
        Me.cmdUserData.TabIndex = 6
        Me.cmdUserData.Text = "Check User Data"
        Me.cmdUserData.UseVisualStyleBackColor = True
        '
        'cmdIdentifyFP
        '
        Me.cmdIdentifyFP.Enabled = False
        Me.cmdIdentifyFP.Location = New System.Drawing.Point(3, 149)
        Me.cmdIdentifyFP.Name = "cmdIdentifyFP"
        Me.cmdIdentifyFP.Size = New System.Drawing.Size(91, 23)
        Me.cmdIdentifyFP.TabIndex = 5
        Me.cmdIdentifyFP.Text = "Indetify Finger"
        Me.cmdIdentifyFP.UseVisualStyleBackColor = True
        '
        'txtResult
        '
        Me.txtResult.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtResult.Location = New System.Drawing.Point(127, 12)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResult.Size = New System.Drawing.Size(414, 451)
        Me.txtResult.TabIndex = 8
        '
        'cmdBuzzer
        '
        Me.cmdBuzzer.Location = New System.Drawing.Point(422, 362)
        Me.cmdBuzzer.Name = "cmdBuzzer"
        Me.cmdBuzzer.Size = New System.Drawing.Size(75, 23)
        Me.cmdBuzzer.TabIndex = 9
        Me.cmdBuzzer.Text = "Buzzer"
        Me.cmdBuzzer.UseVisualStyleBackColor = True
        Me.cmdBuzzer.Visible = False
        '
        'cmdFingerCount
        '
        Me.cmdFingerCount.Location = New System.Drawing.Point(341, 362)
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
        Me.grpMifare.Location = New System.Drawing.Point(3, 236)
        Me.grpMifare.Name = "grpMifare"
        Me.grpMifare.Size = New System.Drawing.Size(91, 109)
        Me.grpMifare.TabIndex = 11
        Me.grpMifare.TabStop = False
        Me.grpMifare.Text = "Mifare Card"
        '
        'cmdCardIssue
        '
        Me.cmdCardIssue.Location = New System.Drawing.Point(6, 77)
        Me.cmdCardIssue.Name = "cmdCardIssue"
        Me.cmdCardIssue.Size = New System.Drawing.Size(75, 23)
        Me.cmdCardIssue.TabIndex = 2
        Me.cmdCardIssue.Text = "Card Issue"
        Me.cmdCardIssue.UseVisualStyleBackColor = True
        '
        'cmdFormat
        '
        Me.cmdFormat.Location = New System.Drawing.Point(6, 50)
        Me.cmdFormat.Name = "cmdFormat"
        Me.cmdFormat.Size = New System.Drawing.Size(75, 23)
        Me.cmdFormat.TabIndex = 1
        Me.cmdFormat.Text = "Format"
        Me.cmdFormat.UseVisualStyleBackColor = True
        '
        'cmdAutoScan
        '
        Me.cmdAutoScan.Location = New System.Drawing.Point(6, 21)
        Me.cmdAutoScan.Name = "cmdAutoScan"
        Me.cmdAutoScan.Size = New System.Drawing.Size(75, 23)
        Me.cmdAutoScan.TabIndex = 0
        Me.cmdAutoScan.Text = "Auto Scan"
        Me.cmdAutoScan.UseVisualStyleBackColor = True
        '
        'progBar
        '
        Me.progBar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.progBar.Location = New System.Drawing.Point(12, 447)
        Me.progBar.Name = "progBar"
        Me.progBar.Size = New System.Drawing.Size(91, 15)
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
        Me.cmdReadBlock.Location = New System.Drawing.Point(422, 414)
        Me.cmdReadBlock.Name = "cmdReadBlock"
        Me.cmdReadBlock.Size = New System.Drawing.Size(75, 23)
        Me.cmdReadBlock.TabIndex = 14
        Me.cmdReadBlock.Text = "Read Block"
        Me.cmdReadBlock.UseVisualStyleBackColor = True
        Me.cmdReadBlock.Visible = False
        '
        'cmdWriteBlock
        '
        Me.cmdWriteBlock.Location = New System.Drawing.Point(341, 414)
        Me.cmdWriteBlock.Name = "cmdWriteBlock"
        Me.cmdWriteBlock.Size = New System.Drawing.Size(75, 23)
        Me.cmdWriteBlock.TabIndex = 15
        Me.cmdWriteBlock.Text = "Write Block"
        Me.cmdWriteBlock.UseVisualStyleBackColor = True
        Me.cmdWriteBlock.Visible = False
        '
        'cmdChangeLED
        '
        Me.cmdChangeLED.Location = New System.Drawing.Point(260, 414)
        Me.cmdChangeLED.Name = "cmdChangeLED"
        Me.cmdChangeLED.Size = New System.Drawing.Size(75, 23)
        Me.cmdChangeLED.TabIndex = 16
        Me.cmdChangeLED.Text = "Change LED"
        Me.cmdChangeLED.UseVisualStyleBackColor = True
        Me.cmdChangeLED.Visible = False
        '
        'cmdIsFormated
        '
        Me.cmdIsFormated.Location = New System.Drawing.Point(157, 414)
        Me.cmdIsFormated.Name = "cmdIsFormated"
        Me.cmdIsFormated.Size = New System.Drawing.Size(97, 23)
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
        Me.splitTestTools.Panel1.Controls.Add(Me.cmdMultiReaderTest)
        Me.splitTestTools.Panel1.Controls.Add(Me.grpMifare)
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
        Me.cmdMultiReaderTest.Location = New System.Drawing.Point(3, 349)
        Me.cmdMultiReaderTest.Name = "cmdMultiReaderTest"
        Me.cmdMultiReaderTest.Size = New System.Drawing.Size(91, 23)
        Me.cmdMultiReaderTest.TabIndex = 12
        Me.cmdMultiReaderTest.Text = "MultiReader >>"
        Me.cmdMultiReaderTest.UseVisualStyleBackColor = True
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
        'cmdReadFinger
        '
        Me.cmdReadFinger.Location = New System.Drawing.Point(260, 361)
        Me.cmdReadFinger.Name = "cmdReadFinger"
        Me.cmdReadFinger.Size = New System.Drawing.Size(75, 23)
        Me.cmdReadFinger.TabIndex = 19
        Me.cmdReadFinger.Text = "GetFingerTemp"
        Me.cmdReadFinger.UseVisualStyleBackColor = True
        Me.cmdReadFinger.Visible = False
        '
        'frmSmaFingerTester
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(553, 475)
        Me.Controls.Add(Me.cmdReadFinger)
        Me.Controls.Add(Me.splitTestTools)
        Me.Controls.Add(Me.cmdIsFormated)
        Me.Controls.Add(Me.cmdChangeLED)
        Me.Controls.Add(Me.cmdWriteBlock)
        Me.Controls.Add(Me.cmdReadBlock)
        Me.Controls.Add(Me.cmdConnect)
        Me.Controls.Add(Me.cboCommport)
        Me.Controls.Add(Me.progBar)
        Me.Controls.Add(Me.cmdFingerCount)
        Me.Controls.Add(Me.cmdBuzzer)
        Me.Controls.Add(Me.txtResult)
        Me.Name = "frmSmaFingerTester"
        Me.Text = "Test SmaFinger"
        Me.grpMifare.ResumeLayout(False)
        Me.splitTestTools.Panel1.ResumeLayout(False)
        Me.splitTestTools.Panel2.ResumeLayout(False)
        Me.splitTestTools.Panel2.PerformLayout()
        Me.splitTestTools.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
