Partial Class V4Interface
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(V4Interface))
        Me.Label3 = New System.Windows.Forms.Label()
        Me.prgReceiveLevel = New System.Windows.Forms.ProgressBar()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.lblOffset = New System.Windows.Forms.Label()
        Me.grpReceive = New System.Windows.Forms.GroupBox()
        Me.rdoOff = New System.Windows.Forms.RadioButton()
        Me.rdoSpectrum = New System.Windows.Forms.RadioButton()
        Me.rdoWaterfall = New System.Windows.Forms.RadioButton()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudSquelch = New System.Windows.Forms.NumericUpDown()
        Me.pnlConstellation = New System.Windows.Forms.Panel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblScore = New System.Windows.Forms.Label()
        Me.lblBusy = New System.Windows.Forms.Label()
        Me.lblDisplay = New System.Windows.Forms.Label()
        Me.lblHighFreq = New System.Windows.Forms.Label()
        Me.lblLowFreq = New System.Windows.Forms.Label()
        Me.pnlWaterfall = New System.Windows.Forms.Panel()
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.objPTTCtrlPort = New System.IO.Ports.SerialPort(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblCapture = New System.Windows.Forms.Label()
        Me.lblCaptureState = New System.Windows.Forms.Label()
        Me.lblTCP = New System.Windows.Forms.Label()
        Me.lblXmtFrame = New System.Windows.Forms.Label()
        Me.lblPlaybackState = New System.Windows.Forms.Label()
        Me.lblRcvFrame = New System.Windows.Forms.Label()
        Me.lblMode = New System.Windows.Forms.Label()
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BasicSetupToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.RegistrationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CloseToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.HideToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendTwoToneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FECLoopBackToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PlayWhiteNoiseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSendCWID = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtPTTLatency = New System.Windows.Forms.ToolStripTextBox()
        Me.txtOBQueue = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuFilter = New System.Windows.Forms.ToolStripMenuItem()
        Me.grpStatus = New System.Windows.Forms.GroupBox()
        Me.lblState = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.lblPlayback = New System.Windows.Forms.Label()
        Me.lblXmt = New System.Windows.Forms.Label()
        Me.tmrRepeat = New System.Windows.Forms.Timer(Me.components)
        Me.Ipdaemon1 = New nsoftware.IPWorks.Ipdaemon(Me.components)
        Me.grpReceive.SuspendLayout()
        CType(Me.nudSquelch, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuMain.SuspendLayout()
        Me.grpStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(21, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(59, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Rcv Level:"
        '
        'prgReceiveLevel
        '
        Me.prgReceiveLevel.Location = New System.Drawing.Point(85, 12)
        Me.prgReceiveLevel.Maximum = 181
        Me.prgReceiveLevel.Name = "prgReceiveLevel"
        Me.prgReceiveLevel.Size = New System.Drawing.Size(178, 10)
        Me.prgReceiveLevel.Step = 1
        Me.prgReceiveLevel.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.prgReceiveLevel.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.prgReceiveLevel, "Received signal level...Keep in green!")
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.LightGreen
        Me.Panel2.Location = New System.Drawing.Point(130, 22)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(111, 7)
        Me.Panel2.TabIndex = 15
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.DodgerBlue
        Me.Panel1.Location = New System.Drawing.Point(85, 22)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(46, 7)
        Me.Panel1.TabIndex = 12
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.LightSalmon
        Me.Panel3.Location = New System.Drawing.Point(241, 22)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(22, 7)
        Me.Panel3.TabIndex = 16
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(82, 36)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(114, 13)
        Me.Label17.TabIndex = 45
        Me.Label17.Text = "Remote Station Offset:"
        '
        'lblOffset
        '
        Me.lblOffset.AutoSize = True
        Me.lblOffset.Location = New System.Drawing.Point(212, 36)
        Me.lblOffset.Name = "lblOffset"
        Me.lblOffset.Size = New System.Drawing.Size(29, 13)
        Me.lblOffset.TabIndex = 49
        Me.lblOffset.Text = "0 Hz"
        '
        'grpReceive
        '
        Me.grpReceive.Controls.Add(Me.rdoOff)
        Me.grpReceive.Controls.Add(Me.rdoSpectrum)
        Me.grpReceive.Controls.Add(Me.rdoWaterfall)
        Me.grpReceive.Controls.Add(Me.Label5)
        Me.grpReceive.Controls.Add(Me.nudSquelch)
        Me.grpReceive.Controls.Add(Me.pnlConstellation)
        Me.grpReceive.Controls.Add(Me.Label8)
        Me.grpReceive.Controls.Add(Me.lblScore)
        Me.grpReceive.Controls.Add(Me.lblBusy)
        Me.grpReceive.Controls.Add(Me.lblDisplay)
        Me.grpReceive.Controls.Add(Me.lblHighFreq)
        Me.grpReceive.Controls.Add(Me.lblLowFreq)
        Me.grpReceive.Controls.Add(Me.Panel2)
        Me.grpReceive.Controls.Add(Me.pnlWaterfall)
        Me.grpReceive.Controls.Add(Me.lblOffset)
        Me.grpReceive.Controls.Add(Me.Label17)
        Me.grpReceive.Controls.Add(Me.Panel3)
        Me.grpReceive.Controls.Add(Me.Panel1)
        Me.grpReceive.Controls.Add(Me.prgReceiveLevel)
        Me.grpReceive.Controls.Add(Me.Label3)
        Me.grpReceive.Location = New System.Drawing.Point(226, 27)
        Me.grpReceive.Name = "grpReceive"
        Me.grpReceive.Size = New System.Drawing.Size(441, 179)
        Me.grpReceive.TabIndex = 19
        Me.grpReceive.TabStop = False
        Me.grpReceive.Text = "Receive "
        '
        'rdoOff
        '
        Me.rdoOff.AutoSize = True
        Me.rdoOff.Location = New System.Drawing.Point(6, 141)
        Me.rdoOff.Name = "rdoOff"
        Me.rdoOff.Size = New System.Drawing.Size(39, 17)
        Me.rdoOff.TabIndex = 73
        Me.rdoOff.Text = "Off"
        Me.ToolTip1.SetToolTip(Me.rdoOff, "Disable waterfall and spectrum")
        Me.rdoOff.UseVisualStyleBackColor = True
        '
        'rdoSpectrum
        '
        Me.rdoSpectrum.AutoSize = True
        Me.rdoSpectrum.Location = New System.Drawing.Point(6, 119)
        Me.rdoSpectrum.Name = "rdoSpectrum"
        Me.rdoSpectrum.Size = New System.Drawing.Size(53, 17)
        Me.rdoSpectrum.TabIndex = 72
        Me.rdoSpectrum.Text = "Spect"
        Me.ToolTip1.SetToolTip(Me.rdoSpectrum, "Spectrum display")
        Me.rdoSpectrum.UseVisualStyleBackColor = True
        '
        'rdoWaterfall
        '
        Me.rdoWaterfall.AutoSize = True
        Me.rdoWaterfall.Location = New System.Drawing.Point(6, 96)
        Me.rdoWaterfall.Name = "rdoWaterfall"
        Me.rdoWaterfall.Size = New System.Drawing.Size(47, 17)
        Me.rdoWaterfall.TabIndex = 71
        Me.rdoWaterfall.Text = "Wtrfl"
        Me.ToolTip1.SetToolTip(Me.rdoWaterfall, "Waterfall display")
        Me.rdoWaterfall.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(37, 66)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(49, 13)
        Me.Label5.TabIndex = 70
        Me.Label5.Text = "Squelch:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'nudSquelch
        '
        Me.nudSquelch.Location = New System.Drawing.Point(92, 64)
        Me.nudSquelch.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudSquelch.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudSquelch.Name = "nudSquelch"
        Me.nudSquelch.Size = New System.Drawing.Size(39, 20)
        Me.nudSquelch.TabIndex = 69
        Me.ToolTip1.SetToolTip(Me.nudSquelch, "Squelch (1=Most sensitive; default=5)")
        Me.nudSquelch.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'pnlConstellation
        '
        Me.pnlConstellation.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlConstellation.Location = New System.Drawing.Point(306, 22)
        Me.pnlConstellation.Name = "pnlConstellation"
        Me.pnlConstellation.Size = New System.Drawing.Size(128, 128)
        Me.pnlConstellation.TabIndex = 68
        Me.ToolTip1.SetToolTip(Me.pnlConstellation, "Received signal constellation  and Score")
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(158, 69)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(33, 13)
        Me.Label8.TabIndex = 67
        Me.Label8.Text = "Busy:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblScore
        '
        Me.lblScore.AutoSize = True
        Me.lblScore.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblScore.Location = New System.Drawing.Point(314, 159)
        Me.lblScore.Name = "lblScore"
        Me.lblScore.Size = New System.Drawing.Size(78, 15)
        Me.lblScore.TabIndex = 66
        Me.lblScore.Text = "Constellation"
        Me.lblScore.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.lblScore, "Received signal score (0 - 100) ")
        '
        'lblBusy
        '
        Me.lblBusy.BackColor = System.Drawing.SystemColors.Control
        Me.lblBusy.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblBusy.Location = New System.Drawing.Point(197, 67)
        Me.lblBusy.Name = "lblBusy"
        Me.lblBusy.Size = New System.Drawing.Size(81, 17)
        Me.lblBusy.TabIndex = 64
        Me.lblBusy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.lblBusy, "Channel busy detector")
        '
        'lblDisplay
        '
        Me.lblDisplay.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblDisplay.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDisplay.Location = New System.Drawing.Point(120, 160)
        Me.lblDisplay.Name = "lblDisplay"
        Me.lblDisplay.Size = New System.Drawing.Size(127, 17)
        Me.lblDisplay.TabIndex = 61
        Me.lblDisplay.Text = "1500Hz"
        Me.lblDisplay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblHighFreq
        '
        Me.lblHighFreq.AutoSize = True
        Me.lblHighFreq.Location = New System.Drawing.Point(267, 161)
        Me.lblHighFreq.Name = "lblHighFreq"
        Me.lblHighFreq.Size = New System.Drawing.Size(44, 13)
        Me.lblHighFreq.TabIndex = 60
        Me.lblHighFreq.Text = "+700Hz"
        Me.lblHighFreq.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLowFreq
        '
        Me.lblLowFreq.AutoSize = True
        Me.lblLowFreq.Location = New System.Drawing.Point(50, 161)
        Me.lblLowFreq.Name = "lblLowFreq"
        Me.lblLowFreq.Size = New System.Drawing.Size(41, 13)
        Me.lblLowFreq.TabIndex = 59
        Me.lblLowFreq.Text = "-700Hz"
        Me.lblLowFreq.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlWaterfall
        '
        Me.pnlWaterfall.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlWaterfall.Location = New System.Drawing.Point(60, 96)
        Me.pnlWaterfall.Name = "pnlWaterfall"
        Me.pnlWaterfall.Size = New System.Drawing.Size(240, 62)
        Me.pnlWaterfall.TabIndex = 55
        Me.ToolTip1.SetToolTip(Me.pnlWaterfall, "Waterfal display, green lines show nominal capture range.")
        '
        'tmrPoll
        '
        Me.tmrPoll.Interval = 32
        '
        'lblCapture
        '
        Me.lblCapture.BackColor = System.Drawing.Color.LightSalmon
        Me.lblCapture.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCapture.Location = New System.Drawing.Point(124, 17)
        Me.lblCapture.Name = "lblCapture"
        Me.lblCapture.Size = New System.Drawing.Size(73, 19)
        Me.lblCapture.TabIndex = 48
        Me.lblCapture.Text = "Sound Card"
        Me.lblCapture.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.lblCapture, "Sound card activity indicator (Green = capturing")
        '
        'lblCaptureState
        '
        Me.lblCaptureState.BackColor = System.Drawing.Color.LightGray
        Me.lblCaptureState.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCaptureState.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaptureState.Location = New System.Drawing.Point(69, 50)
        Me.lblCaptureState.Name = "lblCaptureState"
        Me.lblCaptureState.Size = New System.Drawing.Size(140, 19)
        Me.lblCaptureState.TabIndex = 4
        Me.lblCaptureState.Text = "OFF LINE"
        Me.lblCaptureState.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.lblCaptureState, "Capture or ARQ state")
        '
        'lblTCP
        '
        Me.lblTCP.BackColor = System.Drawing.Color.LightSalmon
        Me.lblTCP.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTCP.Location = New System.Drawing.Point(23, 19)
        Me.lblTCP.Name = "lblTCP"
        Me.lblTCP.Size = New System.Drawing.Size(73, 17)
        Me.lblTCP.TabIndex = 63
        Me.lblTCP.Text = "TCP"
        Me.lblTCP.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.lblTCP, "TCP connection status (green = connected)")
        '
        'lblXmtFrame
        '
        Me.lblXmtFrame.BackColor = System.Drawing.SystemColors.Control
        Me.lblXmtFrame.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblXmtFrame.Location = New System.Drawing.Point(69, 152)
        Me.lblXmtFrame.Name = "lblXmtFrame"
        Me.lblXmtFrame.Size = New System.Drawing.Size(140, 19)
        Me.lblXmtFrame.TabIndex = 65
        Me.lblXmtFrame.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.lblXmtFrame, "Frame being sent")
        '
        'lblPlaybackState
        '
        Me.lblPlaybackState.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblPlaybackState.Location = New System.Drawing.Point(69, 126)
        Me.lblPlaybackState.Name = "lblPlaybackState"
        Me.lblPlaybackState.Size = New System.Drawing.Size(140, 19)
        Me.lblPlaybackState.TabIndex = 64
        Me.lblPlaybackState.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.lblPlaybackState, "Playback status for FEC,   IRS or ISS status for ARQ")
        '
        'lblRcvFrame
        '
        Me.lblRcvFrame.BackColor = System.Drawing.SystemColors.Control
        Me.lblRcvFrame.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblRcvFrame.Location = New System.Drawing.Point(69, 76)
        Me.lblRcvFrame.Name = "lblRcvFrame"
        Me.lblRcvFrame.Size = New System.Drawing.Size(140, 19)
        Me.lblRcvFrame.TabIndex = 68
        Me.lblRcvFrame.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.lblRcvFrame, "Frame being received")
        '
        'lblMode
        '
        Me.lblMode.AutoSize = True
        Me.lblMode.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMode.Location = New System.Drawing.Point(4, 103)
        Me.lblMode.Name = "lblMode"
        Me.lblMode.Size = New System.Drawing.Size(99, 15)
        Me.lblMode.TabIndex = 71
        Me.lblMode.Text = "V4 Mode: ARQ"
        Me.ToolTip1.SetToolTip(Me.lblMode, "V4 Mode (MON, FEC, ARQ)")
        '
        'tmrStartup
        '
        Me.tmrStartup.Interval = 1000
        '
        'mnuMain
        '
        Me.mnuMain.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HelpToolStripMenuItem, Me.HideToolStripMenuItem, Me.TestToolStripMenuItem, Me.mnuSendCWID, Me.txtPTTLatency, Me.txtOBQueue, Me.mnuFilter})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(679, 27)
        Me.mnuMain.TabIndex = 32
        Me.mnuMain.Text = "Filter Out"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContentsToolStripMenuItem, Me.AboutToolStripMenuItem, Me.BasicSetupToolStripMenuItem1, Me.RegistrationToolStripMenuItem, Me.CloseToolStripMenuItem1})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(47, 23)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'ContentsToolStripMenuItem
        '
        Me.ContentsToolStripMenuItem.Name = "ContentsToolStripMenuItem"
        Me.ContentsToolStripMenuItem.Size = New System.Drawing.Size(167, 22)
        Me.ContentsToolStripMenuItem.Text = "Help Contents..."
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(167, 22)
        Me.AboutToolStripMenuItem.Text = "About..."
        '
        'BasicSetupToolStripMenuItem1
        '
        Me.BasicSetupToolStripMenuItem1.Name = "BasicSetupToolStripMenuItem1"
        Me.BasicSetupToolStripMenuItem1.Size = New System.Drawing.Size(167, 22)
        Me.BasicSetupToolStripMenuItem1.Text = "Basic Setup..."
        '
        'RegistrationToolStripMenuItem
        '
        Me.RegistrationToolStripMenuItem.Name = "RegistrationToolStripMenuItem"
        Me.RegistrationToolStripMenuItem.Size = New System.Drawing.Size(167, 22)
        Me.RegistrationToolStripMenuItem.Text = "Registration"
        '
        'CloseToolStripMenuItem1
        '
        Me.CloseToolStripMenuItem1.Name = "CloseToolStripMenuItem1"
        Me.CloseToolStripMenuItem1.Size = New System.Drawing.Size(167, 22)
        Me.CloseToolStripMenuItem1.Text = "Force Close"
        '
        'HideToolStripMenuItem
        '
        Me.HideToolStripMenuItem.Name = "HideToolStripMenuItem"
        Me.HideToolStripMenuItem.Size = New System.Drawing.Size(47, 23)
        Me.HideToolStripMenuItem.Text = "Hide"
        '
        'TestToolStripMenuItem
        '
        Me.TestToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SendTwoToneToolStripMenuItem, Me.FECLoopBackToolStripMenuItem, Me.PlayWhiteNoiseToolStripMenuItem})
        Me.TestToolStripMenuItem.Name = "TestToolStripMenuItem"
        Me.TestToolStripMenuItem.Size = New System.Drawing.Size(44, 23)
        Me.TestToolStripMenuItem.Text = "Test"
        Me.TestToolStripMenuItem.ToolTipText = "Send a 4 second Two tone burst (set drive for NO ALC)"
        '
        'SendTwoToneToolStripMenuItem
        '
        Me.SendTwoToneToolStripMenuItem.Name = "SendTwoToneToolStripMenuItem"
        Me.SendTwoToneToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.SendTwoToneToolStripMenuItem.Text = "Send Two Tone"
        '
        'FECLoopBackToolStripMenuItem
        '
        Me.FECLoopBackToolStripMenuItem.Name = "FECLoopBackToolStripMenuItem"
        Me.FECLoopBackToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.FECLoopBackToolStripMenuItem.Text = "FEC Full Duplex Loopback"
        '
        'PlayWhiteNoiseToolStripMenuItem
        '
        Me.PlayWhiteNoiseToolStripMenuItem.Name = "PlayWhiteNoiseToolStripMenuItem"
        Me.PlayWhiteNoiseToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.PlayWhiteNoiseToolStripMenuItem.Text = "Play White Noise"
        Me.PlayWhiteNoiseToolStripMenuItem.Visible = False
        '
        'mnuSendCWID
        '
        Me.mnuSendCWID.Name = "mnuSendCWID"
        Me.mnuSendCWID.Size = New System.Drawing.Size(85, 23)
        Me.mnuSendCWID.Text = "Send CWID"
        Me.mnuSendCWID.ToolTipText = "Send a CW ID"
        '
        'txtPTTLatency
        '
        Me.txtPTTLatency.Font = New System.Drawing.Font("Segoe UI", 9.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPTTLatency.ForeColor = System.Drawing.Color.Black
        Me.txtPTTLatency.Name = "txtPTTLatency"
        Me.txtPTTLatency.Size = New System.Drawing.Size(200, 23)
        Me.txtPTTLatency.ToolTipText = "Measure of T>R Latency when calling station or CQ. (should be  < 250 ms)"
        Me.txtPTTLatency.Visible = False
        '
        'txtOBQueue
        '
        Me.txtOBQueue.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.txtOBQueue.AutoSize = False
        Me.txtOBQueue.BackColor = System.Drawing.SystemColors.Control
        Me.txtOBQueue.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtOBQueue.Name = "txtOBQueue"
        Me.txtOBQueue.Size = New System.Drawing.Size(120, 23)
        Me.txtOBQueue.ToolTipText = "Outbound Queue. Will update and countdown when ISS."
        '
        'mnuFilter
        '
        Me.mnuFilter.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.mnuFilter.Name = "mnuFilter"
        Me.mnuFilter.Size = New System.Drawing.Size(73, 23)
        Me.mnuFilter.Text = "Filter Out"
        Me.mnuFilter.ToolTipText = "Switch In/Out 400 Hz BP Filter"
        '
        'grpStatus
        '
        Me.grpStatus.Controls.Add(Me.lblMode)
        Me.grpStatus.Controls.Add(Me.lblState)
        Me.grpStatus.Controls.Add(Me.Label14)
        Me.grpStatus.Controls.Add(Me.lblRcvFrame)
        Me.grpStatus.Controls.Add(Me.lblPlayback)
        Me.grpStatus.Controls.Add(Me.lblXmt)
        Me.grpStatus.Controls.Add(Me.lblXmtFrame)
        Me.grpStatus.Controls.Add(Me.lblPlaybackState)
        Me.grpStatus.Controls.Add(Me.lblTCP)
        Me.grpStatus.Controls.Add(Me.lblCaptureState)
        Me.grpStatus.Controls.Add(Me.lblCapture)
        Me.grpStatus.Location = New System.Drawing.Point(5, 27)
        Me.grpStatus.Name = "grpStatus"
        Me.grpStatus.Size = New System.Drawing.Size(218, 179)
        Me.grpStatus.TabIndex = 21
        Me.grpStatus.TabStop = False
        Me.grpStatus.Text = "Status"
        '
        'lblState
        '
        Me.lblState.AutoSize = True
        Me.lblState.Location = New System.Drawing.Point(5, 53)
        Me.lblState.Name = "lblState"
        Me.lblState.Size = New System.Drawing.Size(47, 13)
        Me.lblState.TabIndex = 70
        Me.lblState.Text = "Capture:"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(1, 79)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(68, 13)
        Me.Label14.TabIndex = 69
        Me.Label14.Text = "Rcvd Frame:"
        '
        'lblPlayback
        '
        Me.lblPlayback.AutoSize = True
        Me.lblPlayback.Location = New System.Drawing.Point(4, 129)
        Me.lblPlayback.Name = "lblPlayback"
        Me.lblPlayback.Size = New System.Drawing.Size(54, 13)
        Me.lblPlayback.TabIndex = 67
        Me.lblPlayback.Text = "Playback:"
        Me.lblPlayback.Visible = False
        '
        'lblXmt
        '
        Me.lblXmt.AutoSize = True
        Me.lblXmt.Location = New System.Drawing.Point(5, 152)
        Me.lblXmt.Name = "lblXmt"
        Me.lblXmt.Size = New System.Drawing.Size(60, 13)
        Me.lblXmt.TabIndex = 66
        Me.lblXmt.Text = "Xmt Frame:"
        '
        'tmrRepeat
        '
        Me.tmrRepeat.Interval = 2000
        '
        'Ipdaemon1
        '
        Me.Ipdaemon1.About = "IP*Works! V8 [Build 3120]"
        '
        'V4Interface
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(679, 208)
        Me.ControlBox = False
        Me.Controls.Add(Me.grpStatus)
        Me.Controls.Add(Me.grpReceive)
        Me.Controls.Add(Me.mnuMain)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "V4Interface"
        Me.Text = "V4 Sound Card TNC "
        Me.ToolTip1.SetToolTip(Me, "Enter target Ham or MARS call sign ")
        Me.grpReceive.ResumeLayout(False)
        Me.grpReceive.PerformLayout()
        CType(Me.nudSquelch, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.grpStatus.ResumeLayout(False)
        Me.grpStatus.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
