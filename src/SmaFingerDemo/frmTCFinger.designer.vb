<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmTCFinger
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents TimerIdentify As System.Windows.Forms.Timer
	Public WithEvents TimerVerify As System.Windows.Forms.Timer
	Public WithEvents TimerCancel As System.Windows.Forms.Timer
	Public WithEvents TimerClear As System.Windows.Forms.Timer
	Public WithEvents TimerEnroll As System.Windows.Forms.Timer
    Public WithEvents _picMessage_0 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_1 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_2 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_3 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_4 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_5 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_6 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_7 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_8 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_9 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_10 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_11 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_12 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_13 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_14 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_15 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_16 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_17 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_18 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_19 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_20 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_21 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_22 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_23 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_24 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_25 As System.Windows.Forms.PictureBox
    Public WithEvents _picMessage_26 As System.Windows.Forms.PictureBox
    Public WithEvents picLogo As System.Windows.Forms.PictureBox
    Public WithEvents picState As System.Windows.Forms.PictureBox
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents labMessage0 As System.Windows.Forms.Label
    Public WithEvents labMessage As System.Windows.Forms.Label
    Public WithEvents ImageTimeout As System.Windows.Forms.PictureBox
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents Shape1 As System.Windows.Forms.Label
    Public WithEvents _ImageLight_6 As System.Windows.Forms.PictureBox
    Public WithEvents _ImageLight_7 As System.Windows.Forms.PictureBox
    Public WithEvents _ImageLight_8 As System.Windows.Forms.PictureBox
    Public WithEvents _ImageLight_9 As System.Windows.Forms.PictureBox
    Public WithEvents _ImageLight_10 As System.Windows.Forms.PictureBox
    Public WithEvents _ImageLight_11 As System.Windows.Forms.PictureBox
    Public WithEvents _ImageLight_3 As System.Windows.Forms.PictureBox
    Public WithEvents _ImageLight_4 As System.Windows.Forms.PictureBox
    Public WithEvents _ImageLight_5 As System.Windows.Forms.PictureBox
    Public WithEvents _ImageLight_0 As System.Windows.Forms.PictureBox
    Public WithEvents _ImageLight_1 As System.Windows.Forms.PictureBox
    Public WithEvents _ImageLight_2 As System.Windows.Forms.PictureBox
    Public WithEvents Shape2 As System.Windows.Forms.Label
    Public WithEvents ImageLight As Microsoft.VisualBasic.Compatibility.VB6.PictureBoxArray
    Public WithEvents picMessage As Microsoft.VisualBasic.Compatibility.VB6.PictureBoxArray
#End Region
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTCFinger))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TimerIdentify = New System.Windows.Forms.Timer(Me.components)
        Me.TimerVerify = New System.Windows.Forms.Timer(Me.components)
        Me.TimerCancel = New System.Windows.Forms.Timer(Me.components)
        Me.TimerClear = New System.Windows.Forms.Timer(Me.components)
        Me.TimerEnroll = New System.Windows.Forms.Timer(Me.components)
        Me._picMessage_0 = New System.Windows.Forms.PictureBox()
        Me._picMessage_1 = New System.Windows.Forms.PictureBox()
        Me._picMessage_2 = New System.Windows.Forms.PictureBox()
        Me._picMessage_3 = New System.Windows.Forms.PictureBox()
        Me._picMessage_4 = New System.Windows.Forms.PictureBox()
        Me._picMessage_5 = New System.Windows.Forms.PictureBox()
        Me._picMessage_6 = New System.Windows.Forms.PictureBox()
        Me._picMessage_7 = New System.Windows.Forms.PictureBox()
        Me._picMessage_8 = New System.Windows.Forms.PictureBox()
        Me._picMessage_9 = New System.Windows.Forms.PictureBox()
        Me._picMessage_10 = New System.Windows.Forms.PictureBox()
        Me._picMessage_11 = New System.Windows.Forms.PictureBox()
        Me._picMessage_12 = New System.Windows.Forms.PictureBox()
        Me._picMessage_13 = New System.Windows.Forms.PictureBox()
        Me._picMessage_14 = New System.Windows.Forms.PictureBox()
        Me._picMessage_15 = New System.Windows.Forms.PictureBox()
        Me._picMessage_16 = New System.Windows.Forms.PictureBox()
        Me._picMessage_17 = New System.Windows.Forms.PictureBox()
        Me._picMessage_18 = New System.Windows.Forms.PictureBox()
        Me._picMessage_19 = New System.Windows.Forms.PictureBox()
        Me._picMessage_20 = New System.Windows.Forms.PictureBox()
        Me._picMessage_21 = New System.Windows.Forms.PictureBox()
        Me._picMessage_22 = New System.Windows.Forms.PictureBox()
        Me._picMessage_23 = New System.Windows.Forms.PictureBox()
        Me._picMessage_24 = New System.Windows.Forms.PictureBox()
        Me._picMessage_25 = New System.Windows.Forms.PictureBox()
        Me._picMessage_26 = New System.Windows.Forms.PictureBox()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.picState = New System.Windows.Forms.PictureBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.labMessage0 = New System.Windows.Forms.Label()
        Me.labMessage = New System.Windows.Forms.Label()
        Me.ImageTimeout = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Shape1 = New System.Windows.Forms.Label()
        Me._ImageLight_6 = New System.Windows.Forms.PictureBox()
        Me._ImageLight_7 = New System.Windows.Forms.PictureBox()
        Me._ImageLight_8 = New System.Windows.Forms.PictureBox()
        Me._ImageLight_9 = New System.Windows.Forms.PictureBox()
        Me._ImageLight_10 = New System.Windows.Forms.PictureBox()
        Me._ImageLight_11 = New System.Windows.Forms.PictureBox()
        Me._ImageLight_3 = New System.Windows.Forms.PictureBox()
        Me._ImageLight_4 = New System.Windows.Forms.PictureBox()
        Me._ImageLight_5 = New System.Windows.Forms.PictureBox()
        Me._ImageLight_0 = New System.Windows.Forms.PictureBox()
        Me._ImageLight_1 = New System.Windows.Forms.PictureBox()
        Me._ImageLight_2 = New System.Windows.Forms.PictureBox()
        Me.Shape2 = New System.Windows.Forms.Label()
        Me.ImageLight = New Microsoft.VisualBasic.Compatibility.VB6.PictureBoxArray(Me.components)
        Me.picMessage = New Microsoft.VisualBasic.Compatibility.VB6.PictureBoxArray(Me.components)
        CType(Me._picMessage_0, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_7, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_8, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_9, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_10, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_11, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_12, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_13, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_14, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_15, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_16, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_17, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_18, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_19, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_20, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_21, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_22, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_23, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_24, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_25, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._picMessage_26, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picState, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImageTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_7, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_8, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_9, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_10, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_11, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_0, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._ImageLight_2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImageLight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMessage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TimerIdentify
        '
        Me.TimerIdentify.Interval = 50
        '
        'TimerVerify
        '
        Me.TimerVerify.Interval = 50
        '
        'TimerCancel
        '
        '
        'TimerClear
        '
        Me.TimerClear.Interval = 3000
        '
        'TimerEnroll
        '
        Me.TimerEnroll.Interval = 50
        '
        '_picMessage_0
        '
        Me._picMessage_0.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_0.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_0.Image = CType(resources.GetObject("_picMessage_0.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_0, CType(0, Short))
        Me._picMessage_0.Location = New System.Drawing.Point(8, 133)
        Me._picMessage_0.Name = "_picMessage_0"
        Me._picMessage_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_0.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_0.TabIndex = 30
        Me._picMessage_0.TabStop = False
        '
        '_picMessage_1
        '
        Me._picMessage_1.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_1.Image = CType(resources.GetObject("_picMessage_1.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_1, CType(1, Short))
        Me._picMessage_1.Location = New System.Drawing.Point(72, 133)
        Me._picMessage_1.Name = "_picMessage_1"
        Me._picMessage_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_1.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_1.TabIndex = 29
        Me._picMessage_1.TabStop = False
        '
        '_picMessage_2
        '
        Me._picMessage_2.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_2.Image = CType(resources.GetObject("_picMessage_2.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_2, CType(2, Short))
        Me._picMessage_2.Location = New System.Drawing.Point(136, 133)
        Me._picMessage_2.Name = "_picMessage_2"
        Me._picMessage_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_2.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_2.TabIndex = 28
        Me._picMessage_2.TabStop = False
        '
        '_picMessage_3
        '
        Me._picMessage_3.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_3.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_3.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_3.Image = CType(resources.GetObject("_picMessage_3.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_3, CType(3, Short))
        Me._picMessage_3.Location = New System.Drawing.Point(200, 133)
        Me._picMessage_3.Name = "_picMessage_3"
        Me._picMessage_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_3.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_3.TabIndex = 27
        Me._picMessage_3.TabStop = False
        '
        '_picMessage_4
        '
        Me._picMessage_4.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_4.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_4.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_4.Image = CType(resources.GetObject("_picMessage_4.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_4, CType(4, Short))
        Me._picMessage_4.Location = New System.Drawing.Point(264, 133)
        Me._picMessage_4.Name = "_picMessage_4"
        Me._picMessage_4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_4.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_4.TabIndex = 26
        Me._picMessage_4.TabStop = False
        '
        '_picMessage_5
        '
        Me._picMessage_5.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_5.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_5.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_5.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_5.Image = CType(resources.GetObject("_picMessage_5.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_5, CType(5, Short))
        Me._picMessage_5.Location = New System.Drawing.Point(328, 133)
        Me._picMessage_5.Name = "_picMessage_5"
        Me._picMessage_5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_5.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_5.TabIndex = 25
        Me._picMessage_5.TabStop = False
        '
        '_picMessage_6
        '
        Me._picMessage_6.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_6.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_6.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_6.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_6.Image = CType(resources.GetObject("_picMessage_6.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_6, CType(6, Short))
        Me._picMessage_6.Location = New System.Drawing.Point(392, 133)
        Me._picMessage_6.Name = "_picMessage_6"
        Me._picMessage_6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_6.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_6.TabIndex = 24
        Me._picMessage_6.TabStop = False
        '
        '_picMessage_7
        '
        Me._picMessage_7.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_7.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_7.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_7.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_7.Image = CType(resources.GetObject("_picMessage_7.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_7, CType(7, Short))
        Me._picMessage_7.Location = New System.Drawing.Point(456, 133)
        Me._picMessage_7.Name = "_picMessage_7"
        Me._picMessage_7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_7.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_7.TabIndex = 23
        Me._picMessage_7.TabStop = False
        '
        '_picMessage_8
        '
        Me._picMessage_8.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_8.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_8.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_8.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_8.Image = CType(resources.GetObject("_picMessage_8.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_8, CType(8, Short))
        Me._picMessage_8.Location = New System.Drawing.Point(520, 133)
        Me._picMessage_8.Name = "_picMessage_8"
        Me._picMessage_8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_8.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_8.TabIndex = 22
        Me._picMessage_8.TabStop = False
        '
        '_picMessage_9
        '
        Me._picMessage_9.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_9.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_9.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_9.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_9.Image = CType(resources.GetObject("_picMessage_9.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_9, CType(9, Short))
        Me._picMessage_9.Location = New System.Drawing.Point(584, 133)
        Me._picMessage_9.Name = "_picMessage_9"
        Me._picMessage_9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_9.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_9.TabIndex = 21
        Me._picMessage_9.TabStop = False
        '
        '_picMessage_10
        '
        Me._picMessage_10.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_10.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_10.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_10.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_10.Image = CType(resources.GetObject("_picMessage_10.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_10, CType(10, Short))
        Me._picMessage_10.Location = New System.Drawing.Point(8, 229)
        Me._picMessage_10.Name = "_picMessage_10"
        Me._picMessage_10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_10.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_10.TabIndex = 20
        Me._picMessage_10.TabStop = False
        '
        '_picMessage_11
        '
        Me._picMessage_11.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_11.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_11.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_11.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_11.Image = CType(resources.GetObject("_picMessage_11.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_11, CType(11, Short))
        Me._picMessage_11.Location = New System.Drawing.Point(72, 229)
        Me._picMessage_11.Name = "_picMessage_11"
        Me._picMessage_11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_11.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_11.TabIndex = 19
        Me._picMessage_11.TabStop = False
        '
        '_picMessage_12
        '
        Me._picMessage_12.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_12.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_12.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_12.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_12.Image = CType(resources.GetObject("_picMessage_12.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_12, CType(12, Short))
        Me._picMessage_12.Location = New System.Drawing.Point(136, 229)
        Me._picMessage_12.Name = "_picMessage_12"
        Me._picMessage_12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_12.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_12.TabIndex = 18
        Me._picMessage_12.TabStop = False
        '
        '_picMessage_13
        '
        Me._picMessage_13.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_13.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_13.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_13.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_13.Image = CType(resources.GetObject("_picMessage_13.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_13, CType(13, Short))
        Me._picMessage_13.Location = New System.Drawing.Point(200, 229)
        Me._picMessage_13.Name = "_picMessage_13"
        Me._picMessage_13.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_13.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_13.TabIndex = 17
        Me._picMessage_13.TabStop = False
        '
        '_picMessage_14
        '
        Me._picMessage_14.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_14.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_14.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_14.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_14.Image = CType(resources.GetObject("_picMessage_14.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_14, CType(14, Short))
        Me._picMessage_14.Location = New System.Drawing.Point(264, 229)
        Me._picMessage_14.Name = "_picMessage_14"
        Me._picMessage_14.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_14.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_14.TabIndex = 16
        Me._picMessage_14.TabStop = False
        '
        '_picMessage_15
        '
        Me._picMessage_15.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_15.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_15.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_15.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_15.Image = CType(resources.GetObject("_picMessage_15.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_15, CType(15, Short))
        Me._picMessage_15.Location = New System.Drawing.Point(328, 229)
        Me._picMessage_15.Name = "_picMessage_15"
        Me._picMessage_15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_15.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_15.TabIndex = 15
        Me._picMessage_15.TabStop = False
        '
        '_picMessage_16
        '
        Me._picMessage_16.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_16.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_16.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_16.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_16.Image = CType(resources.GetObject("_picMessage_16.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_16, CType(16, Short))
        Me._picMessage_16.Location = New System.Drawing.Point(392, 229)
        Me._picMessage_16.Name = "_picMessage_16"
        Me._picMessage_16.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_16.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_16.TabIndex = 14
        Me._picMessage_16.TabStop = False
        '
        '_picMessage_17
        '
        Me._picMessage_17.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_17.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_17.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_17.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_17.Image = CType(resources.GetObject("_picMessage_17.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_17, CType(17, Short))
        Me._picMessage_17.Location = New System.Drawing.Point(456, 229)
        Me._picMessage_17.Name = "_picMessage_17"
        Me._picMessage_17.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_17.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_17.TabIndex = 13
        Me._picMessage_17.TabStop = False
        '
        '_picMessage_18
        '
        Me._picMessage_18.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_18.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_18.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_18.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_18.Image = CType(resources.GetObject("_picMessage_18.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_18, CType(18, Short))
        Me._picMessage_18.Location = New System.Drawing.Point(520, 229)
        Me._picMessage_18.Name = "_picMessage_18"
        Me._picMessage_18.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_18.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_18.TabIndex = 12
        Me._picMessage_18.TabStop = False
        '
        '_picMessage_19
        '
        Me._picMessage_19.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_19.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_19.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_19.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_19.Image = CType(resources.GetObject("_picMessage_19.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_19, CType(19, Short))
        Me._picMessage_19.Location = New System.Drawing.Point(584, 229)
        Me._picMessage_19.Name = "_picMessage_19"
        Me._picMessage_19.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_19.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_19.TabIndex = 11
        Me._picMessage_19.TabStop = False
        '
        '_picMessage_20
        '
        Me._picMessage_20.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_20.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_20.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_20.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_20.Image = CType(resources.GetObject("_picMessage_20.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_20, CType(20, Short))
        Me._picMessage_20.Location = New System.Drawing.Point(8, 325)
        Me._picMessage_20.Name = "_picMessage_20"
        Me._picMessage_20.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_20.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_20.TabIndex = 10
        Me._picMessage_20.TabStop = False
        '
        '_picMessage_21
        '
        Me._picMessage_21.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_21.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_21.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_21.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_21.Image = CType(resources.GetObject("_picMessage_21.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_21, CType(21, Short))
        Me._picMessage_21.Location = New System.Drawing.Point(72, 325)
        Me._picMessage_21.Name = "_picMessage_21"
        Me._picMessage_21.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_21.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_21.TabIndex = 9
        Me._picMessage_21.TabStop = False
        '
        '_picMessage_22
        '
        Me._picMessage_22.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_22.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_22.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_22.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_22.Image = CType(resources.GetObject("_picMessage_22.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_22, CType(22, Short))
        Me._picMessage_22.Location = New System.Drawing.Point(136, 325)
        Me._picMessage_22.Name = "_picMessage_22"
        Me._picMessage_22.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_22.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_22.TabIndex = 8
        Me._picMessage_22.TabStop = False
        '
        '_picMessage_23
        '
        Me._picMessage_23.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_23.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_23.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_23.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_23.Image = CType(resources.GetObject("_picMessage_23.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_23, CType(23, Short))
        Me._picMessage_23.Location = New System.Drawing.Point(200, 325)
        Me._picMessage_23.Name = "_picMessage_23"
        Me._picMessage_23.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_23.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_23.TabIndex = 7
        Me._picMessage_23.TabStop = False
        '
        '_picMessage_24
        '
        Me._picMessage_24.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_24.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_24.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_24.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_24.Image = CType(resources.GetObject("_picMessage_24.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_24, CType(24, Short))
        Me._picMessage_24.Location = New System.Drawing.Point(264, 325)
        Me._picMessage_24.Name = "_picMessage_24"
        Me._picMessage_24.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_24.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_24.TabIndex = 6
        Me._picMessage_24.TabStop = False
        '
        '_picMessage_25
        '
        Me._picMessage_25.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_25.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_25.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_25.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_25.Image = CType(resources.GetObject("_picMessage_25.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_25, CType(25, Short))
        Me._picMessage_25.Location = New System.Drawing.Point(328, 325)
        Me._picMessage_25.Name = "_picMessage_25"
        Me._picMessage_25.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_25.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_25.TabIndex = 5
        Me._picMessage_25.TabStop = False
        '
        '_picMessage_26
        '
        Me._picMessage_26.BackColor = System.Drawing.SystemColors.Control
        Me._picMessage_26.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._picMessage_26.Cursor = System.Windows.Forms.Cursors.Default
        Me._picMessage_26.ForeColor = System.Drawing.SystemColors.ControlText
        Me._picMessage_26.Image = CType(resources.GetObject("_picMessage_26.Image"), System.Drawing.Image)
        Me.picMessage.SetIndex(Me._picMessage_26, CType(26, Short))
        Me._picMessage_26.Location = New System.Drawing.Point(392, 325)
        Me._picMessage_26.Name = "_picMessage_26"
        Me._picMessage_26.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picMessage_26.Size = New System.Drawing.Size(68, 94)
        Me._picMessage_26.TabIndex = 4
        Me._picMessage_26.TabStop = False
        '
        'picLogo
        '
        Me.picLogo.BackColor = System.Drawing.SystemColors.Control
        Me.picLogo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picLogo.Cursor = System.Windows.Forms.Cursors.Default
        Me.picLogo.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picLogo.Image = CType(resources.GetObject("picLogo.Image"), System.Drawing.Image)
        Me.picLogo.Location = New System.Drawing.Point(408, 0)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picLogo.Size = New System.Drawing.Size(274, 74)
        Me.picLogo.TabIndex = 2
        Me.picLogo.TabStop = False
        '
        'picState
        '
        Me.picState.BackColor = System.Drawing.SystemColors.Control
        Me.picState.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picState.Cursor = System.Windows.Forms.Cursors.Default
        Me.picState.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picState.Location = New System.Drawing.Point(3, 22)
        Me.picState.Name = "picState"
        Me.picState.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picState.Size = New System.Drawing.Size(68, 94)
        Me.picState.TabIndex = 1
        Me.picState.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(106, 86)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(101, 28)
        Me.cmdCancel.TabIndex = 0
        Me.cmdCancel.Tag = "lng:{cap=F000002}"
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'labMessage0
        '
        Me.labMessage0.BackColor = System.Drawing.Color.Transparent
        Me.labMessage0.Cursor = System.Windows.Forms.Cursors.Default
        Me.labMessage0.Font = New System.Drawing.Font("Times New Roman", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labMessage0.ForeColor = System.Drawing.Color.Blue
        Me.labMessage0.Location = New System.Drawing.Point(85, 48)
        Me.labMessage0.Name = "labMessage0"
        Me.labMessage0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labMessage0.Size = New System.Drawing.Size(143, 14)
        Me.labMessage0.TabIndex = 32
        Me.labMessage0.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labMessage
        '
        Me.labMessage.BackColor = System.Drawing.Color.Transparent
        Me.labMessage.Cursor = System.Windows.Forms.Cursors.Default
        Me.labMessage.Font = New System.Drawing.Font("Times New Roman", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labMessage.ForeColor = System.Drawing.Color.Blue
        Me.labMessage.Location = New System.Drawing.Point(85, 64)
        Me.labMessage.Name = "labMessage"
        Me.labMessage.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labMessage.Size = New System.Drawing.Size(143, 14)
        Me.labMessage.TabIndex = 31
        Me.labMessage.Tag = "lng:{cap=F150002}"
        Me.labMessage.Text = "Processing, please wait ..."
        Me.labMessage.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ImageTimeout
        '
        Me.ImageTimeout.Cursor = System.Windows.Forms.Cursors.Default
        Me.ImageTimeout.Image = CType(resources.GetObject("ImageTimeout.Image"), System.Drawing.Image)
        Me.ImageTimeout.Location = New System.Drawing.Point(482, 339)
        Me.ImageTimeout.Name = "ImageTimeout"
        Me.ImageTimeout.Size = New System.Drawing.Size(62, 90)
        Me.ImageTimeout.TabIndex = 33
        Me.ImageTimeout.TabStop = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.Color.Blue
        Me.Label1.Location = New System.Drawing.Point(3, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(67, 15)
        Me.Label1.TabIndex = 3
        Me.Label1.Tag = "lng:{cap=F150003}"
        Me.Label1.Text = "Feedback"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Shape1
        '
        Me.Shape1.BackColor = System.Drawing.Color.Transparent
        Me.Shape1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Shape1.Location = New System.Drawing.Point(0, 0)
        Me.Shape1.Name = "Shape1"
        Me.Shape1.Size = New System.Drawing.Size(241, 120)
        Me.Shape1.TabIndex = 34
        '
        '_ImageLight_6
        '
        Me._ImageLight_6.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_6.Image = CType(resources.GetObject("_ImageLight_6.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_6, CType(6, Short))
        Me._ImageLight_6.Location = New System.Drawing.Point(105, 14)
        Me._ImageLight_6.Name = "_ImageLight_6"
        Me._ImageLight_6.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_6.TabIndex = 35
        Me._ImageLight_6.TabStop = False
        Me._ImageLight_6.Visible = False
        '
        '_ImageLight_7
        '
        Me._ImageLight_7.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_7.Image = CType(resources.GetObject("_ImageLight_7.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_7, CType(7, Short))
        Me._ImageLight_7.Location = New System.Drawing.Point(143, 14)
        Me._ImageLight_7.Name = "_ImageLight_7"
        Me._ImageLight_7.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_7.TabIndex = 36
        Me._ImageLight_7.TabStop = False
        Me._ImageLight_7.Visible = False
        '
        '_ImageLight_8
        '
        Me._ImageLight_8.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_8.Image = CType(resources.GetObject("_ImageLight_8.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_8, CType(8, Short))
        Me._ImageLight_8.Location = New System.Drawing.Point(178, 14)
        Me._ImageLight_8.Name = "_ImageLight_8"
        Me._ImageLight_8.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_8.TabIndex = 37
        Me._ImageLight_8.TabStop = False
        Me._ImageLight_8.Visible = False
        '
        '_ImageLight_9
        '
        Me._ImageLight_9.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_9.Image = CType(resources.GetObject("_ImageLight_9.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_9, CType(9, Short))
        Me._ImageLight_9.Location = New System.Drawing.Point(105, 14)
        Me._ImageLight_9.Name = "_ImageLight_9"
        Me._ImageLight_9.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_9.TabIndex = 38
        Me._ImageLight_9.TabStop = False
        Me._ImageLight_9.Visible = False
        '
        '_ImageLight_10
        '
        Me._ImageLight_10.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_10.Image = CType(resources.GetObject("_ImageLight_10.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_10, CType(10, Short))
        Me._ImageLight_10.Location = New System.Drawing.Point(143, 14)
        Me._ImageLight_10.Name = "_ImageLight_10"
        Me._ImageLight_10.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_10.TabIndex = 39
        Me._ImageLight_10.TabStop = False
        Me._ImageLight_10.Visible = False
        '
        '_ImageLight_11
        '
        Me._ImageLight_11.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_11.Image = CType(resources.GetObject("_ImageLight_11.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_11, CType(11, Short))
        Me._ImageLight_11.Location = New System.Drawing.Point(178, 14)
        Me._ImageLight_11.Name = "_ImageLight_11"
        Me._ImageLight_11.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_11.TabIndex = 40
        Me._ImageLight_11.TabStop = False
        Me._ImageLight_11.Visible = False
        '
        '_ImageLight_3
        '
        Me._ImageLight_3.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_3.Image = CType(resources.GetObject("_ImageLight_3.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_3, CType(3, Short))
        Me._ImageLight_3.Location = New System.Drawing.Point(105, 14)
        Me._ImageLight_3.Name = "_ImageLight_3"
        Me._ImageLight_3.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_3.TabIndex = 41
        Me._ImageLight_3.TabStop = False
        Me._ImageLight_3.Visible = False
        '
        '_ImageLight_4
        '
        Me._ImageLight_4.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_4.Image = CType(resources.GetObject("_ImageLight_4.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_4, CType(4, Short))
        Me._ImageLight_4.Location = New System.Drawing.Point(143, 14)
        Me._ImageLight_4.Name = "_ImageLight_4"
        Me._ImageLight_4.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_4.TabIndex = 42
        Me._ImageLight_4.TabStop = False
        Me._ImageLight_4.Visible = False
        '
        '_ImageLight_5
        '
        Me._ImageLight_5.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_5.Image = CType(resources.GetObject("_ImageLight_5.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_5, CType(5, Short))
        Me._ImageLight_5.Location = New System.Drawing.Point(178, 14)
        Me._ImageLight_5.Name = "_ImageLight_5"
        Me._ImageLight_5.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_5.TabIndex = 43
        Me._ImageLight_5.TabStop = False
        Me._ImageLight_5.Visible = False
        '
        '_ImageLight_0
        '
        Me._ImageLight_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_0.Image = CType(resources.GetObject("_ImageLight_0.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_0, CType(0, Short))
        Me._ImageLight_0.InitialImage = CType(resources.GetObject("_ImageLight_0.InitialImage"), System.Drawing.Image)
        Me._ImageLight_0.Location = New System.Drawing.Point(105, 14)
        Me._ImageLight_0.Name = "_ImageLight_0"
        Me._ImageLight_0.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_0.TabIndex = 44
        Me._ImageLight_0.TabStop = False
        '
        '_ImageLight_1
        '
        Me._ImageLight_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_1.Image = CType(resources.GetObject("_ImageLight_1.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_1, CType(1, Short))
        Me._ImageLight_1.InitialImage = CType(resources.GetObject("_ImageLight_1.InitialImage"), System.Drawing.Image)
        Me._ImageLight_1.Location = New System.Drawing.Point(143, 14)
        Me._ImageLight_1.Name = "_ImageLight_1"
        Me._ImageLight_1.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_1.TabIndex = 45
        Me._ImageLight_1.TabStop = False
        '
        '_ImageLight_2
        '
        Me._ImageLight_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._ImageLight_2.Image = CType(resources.GetObject("_ImageLight_2.Image"), System.Drawing.Image)
        Me.ImageLight.SetIndex(Me._ImageLight_2, CType(2, Short))
        Me._ImageLight_2.InitialImage = CType(resources.GetObject("_ImageLight_2.InitialImage"), System.Drawing.Image)
        Me._ImageLight_2.Location = New System.Drawing.Point(178, 14)
        Me._ImageLight_2.Name = "_ImageLight_2"
        Me._ImageLight_2.Size = New System.Drawing.Size(32, 32)
        Me._ImageLight_2.TabIndex = 46
        Me._ImageLight_2.TabStop = False
        '
        'Shape2
        '
        Me.Shape2.BackColor = System.Drawing.Color.White
        Me.Shape2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Shape2.Location = New System.Drawing.Point(80, 8)
        Me.Shape2.Name = "Shape2"
        Me.Shape2.Size = New System.Drawing.Size(153, 73)
        Me.Shape2.TabIndex = 47
        '
        'frmTCFinger
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = cmdCancel
        Me.ClientSize = New System.Drawing.Size(663, 434)
        Me.Controls.Add(Me._ImageLight_0)
        Me.Controls.Add(Me._ImageLight_1)
        Me.Controls.Add(Me._ImageLight_2)
        Me.Controls.Add(Me._picMessage_0)
        Me.Controls.Add(Me._picMessage_1)
        Me.Controls.Add(Me._picMessage_2)
        Me.Controls.Add(Me._picMessage_3)
        Me.Controls.Add(Me._picMessage_4)
        Me.Controls.Add(Me._picMessage_5)
        Me.Controls.Add(Me._picMessage_6)
        Me.Controls.Add(Me._picMessage_7)
        Me.Controls.Add(Me._picMessage_8)
        Me.Controls.Add(Me._picMessage_9)
        Me.Controls.Add(Me._picMessage_10)
        Me.Controls.Add(Me._picMessage_11)
        Me.Controls.Add(Me._picMessage_12)
        Me.Controls.Add(Me._picMessage_13)
        Me.Controls.Add(Me._picMessage_14)
        Me.Controls.Add(Me._picMessage_15)
        Me.Controls.Add(Me._picMessage_16)
        Me.Controls.Add(Me._picMessage_17)
        Me.Controls.Add(Me._picMessage_18)
        Me.Controls.Add(Me._picMessage_19)
        Me.Controls.Add(Me._picMessage_20)
        Me.Controls.Add(Me._picMessage_21)
        Me.Controls.Add(Me._picMessage_22)
        Me.Controls.Add(Me._picMessage_23)
        Me.Controls.Add(Me._picMessage_24)
        Me.Controls.Add(Me._picMessage_25)
        Me.Controls.Add(Me._picMessage_26)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.picState)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.labMessage0)
        Me.Controls.Add(Me.labMessage)
        Me.Controls.Add(Me.ImageTimeout)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Shape1)
        Me.Controls.Add(Me._ImageLight_6)
        Me.Controls.Add(Me._ImageLight_7)
        Me.Controls.Add(Me._ImageLight_8)
        Me.Controls.Add(Me._ImageLight_9)
        Me.Controls.Add(Me._ImageLight_10)
        Me.Controls.Add(Me._ImageLight_11)
        Me.Controls.Add(Me._ImageLight_3)
        Me.Controls.Add(Me._ImageLight_4)
        Me.Controls.Add(Me._ImageLight_5)
        Me.Controls.Add(Me.Shape2)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTCFinger"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Tag = "lng:{cap=F150001}"
        Me.Text = " Fingerprint"
        CType(Me._picMessage_0, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_7, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_8, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_9, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_10, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_11, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_12, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_13, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_14, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_15, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_16, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_17, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_18, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_19, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_20, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_21, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_22, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_23, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_24, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_25, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._picMessage_26, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picState, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImageTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_7, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_8, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_9, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_10, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_11, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_0, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._ImageLight_2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImageLight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMessage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
