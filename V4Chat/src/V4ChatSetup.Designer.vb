<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class V4ChatSetup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtCall = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtTNCAddress = New System.Windows.Forms.TextBox()
        Me.btnRadio = New System.Windows.Forms.Button()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.nudDriveLevel = New System.Windows.Forms.NumericUpDown()
        Me.chkMorseCodeId = New System.Windows.Forms.CheckBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.txtDataPort = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.nudCommandPort = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbPlayback = New System.Windows.Forms.ComboBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.cmbCapture = New System.Windows.Forms.ComboBox()
        Me.nudTuning = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbChararacterSet = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtGridSquare = New System.Windows.Forms.TextBox()
        Me.chkDebugLog = New System.Windows.Forms.CheckBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.nudDriveLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudTuning, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(22, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(51, 13)
        Me.Label2.TabIndex = 331
        Me.Label2.Text = "Call Sign:"
        '
        'txtCall
        '
        Me.txtCall.Location = New System.Drawing.Point(79, 17)
        Me.txtCall.Name = "txtCall"
        Me.txtCall.Size = New System.Drawing.Size(107, 20)
        Me.txtCall.TabIndex = 330
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(2, 103)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(158, 13)
        Me.Label1.TabIndex = 329
        Me.Label1.Text = "Virtual TNC host address/name:"
        '
        'txtTNCAddress
        '
        Me.txtTNCAddress.Location = New System.Drawing.Point(162, 100)
        Me.txtTNCAddress.Name = "txtTNCAddress"
        Me.txtTNCAddress.Size = New System.Drawing.Size(227, 20)
        Me.txtTNCAddress.TabIndex = 328
        '
        'btnRadio
        '
        Me.btnRadio.Location = New System.Drawing.Point(405, 100)
        Me.btnRadio.Name = "btnRadio"
        Me.btnRadio.Size = New System.Drawing.Size(98, 29)
        Me.btnRadio.TabIndex = 327
        Me.btnRadio.Text = "Radio Setup"
        Me.btnRadio.UseVisualStyleBackColor = True
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(521, 100)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(98, 29)
        Me.btnHelp.TabIndex = 326
        Me.btnHelp.Text = "Setup Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(274, 161)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(64, 13)
        Me.Label12.TabIndex = 324
        Me.Label12.Text = "Drive Level:"
        '
        'nudDriveLevel
        '
        Me.nudDriveLevel.Location = New System.Drawing.Point(341, 158)
        Me.nudDriveLevel.Name = "nudDriveLevel"
        Me.nudDriveLevel.Size = New System.Drawing.Size(48, 20)
        Me.nudDriveLevel.TabIndex = 323
        Me.nudDriveLevel.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.nudDriveLevel, "Set drive level for no ALC on two tone test.")
        Me.nudDriveLevel.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'chkMorseCodeId
        '
        Me.chkMorseCodeId.AutoSize = True
        Me.chkMorseCodeId.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkMorseCodeId.Location = New System.Drawing.Point(405, 15)
        Me.chkMorseCodeId.Name = "chkMorseCodeId"
        Me.chkMorseCodeId.Size = New System.Drawing.Size(142, 17)
        Me.chkMorseCodeId.TabIndex = 318
        Me.chkMorseCodeId.Text = "Identify with Morse Code"
        Me.ToolTip1.SetToolTip(Me.chkMorseCodeId, "Check for CW ID ")
        Me.chkMorseCodeId.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(521, 154)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(98, 29)
        Me.btnCancel.TabIndex = 320
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(405, 154)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(98, 29)
        Me.btnUpdate.TabIndex = 319
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'txtDataPort
        '
        Me.txtDataPort.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtDataPort.Enabled = False
        Me.txtDataPort.Location = New System.Drawing.Point(317, 126)
        Me.txtDataPort.MaxLength = 2
        Me.txtDataPort.Name = "txtDataPort"
        Me.txtDataPort.Size = New System.Drawing.Size(72, 20)
        Me.txtDataPort.TabIndex = 316
        Me.txtDataPort.Text = "8511"
        Me.txtDataPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(252, 129)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(55, 13)
        Me.Label16.TabIndex = 317
        Me.Label16.Text = "Data Port:"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(20, 129)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(136, 13)
        Me.Label15.TabIndex = 315
        Me.Label15.Text = "Virtual TNC Command Port:"
        '
        'nudCommandPort
        '
        Me.nudCommandPort.Location = New System.Drawing.Point(160, 126)
        Me.nudCommandPort.Maximum = New Decimal(New Integer() {32000, 0, 0, 0})
        Me.nudCommandPort.Minimum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudCommandPort.Name = "nudCommandPort"
        Me.nudCommandPort.Size = New System.Drawing.Size(73, 20)
        Me.nudCommandPort.TabIndex = 314
        Me.nudCommandPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.nudCommandPort, "TCP/IP Port to use. Default: 8510")
        Me.nudCommandPort.Value = New Decimal(New Integer() {8510, 0, 0, 0})
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(12, 75)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(107, 13)
        Me.Label6.TabIndex = 313
        Me.Label6.Text = "V4 Playback Device:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmbPlayback
        '
        Me.cmbPlayback.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPlayback.FormattingEnabled = True
        Me.cmbPlayback.Location = New System.Drawing.Point(125, 72)
        Me.cmbPlayback.MaxDropDownItems = 24
        Me.cmbPlayback.Name = "cmbPlayback"
        Me.cmbPlayback.Size = New System.Drawing.Size(264, 21)
        Me.cmbPlayback.TabIndex = 311
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(19, 46)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(100, 13)
        Me.Label14.TabIndex = 312
        Me.Label14.Text = "V4 Capture Device:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmbCapture
        '
        Me.cmbCapture.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCapture.FormattingEnabled = True
        Me.cmbCapture.Location = New System.Drawing.Point(125, 43)
        Me.cmbCapture.MaxDropDownItems = 24
        Me.cmbCapture.Name = "cmbCapture"
        Me.cmbCapture.Size = New System.Drawing.Size(264, 21)
        Me.cmbCapture.TabIndex = 310
        '
        'nudTuning
        '
        Me.nudTuning.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudTuning.Location = New System.Drawing.Point(538, 67)
        Me.nudTuning.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.nudTuning.Minimum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudTuning.Name = "nudTuning"
        Me.nudTuning.Size = New System.Drawing.Size(47, 20)
        Me.nudTuning.TabIndex = 332
        Me.ToolTip1.SetToolTip(Me.nudTuning, "Set automatic tuning range. Default: +/- 100 Hz default")
        Me.nudTuning.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(406, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(125, 13)
        Me.Label3.TabIndex = 333
        Me.Label3.Text = "Auto Tuning Range (Hz):"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmbChararacterSet
        '
        Me.cmbChararacterSet.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbChararacterSet.FormattingEnabled = True
        Me.cmbChararacterSet.Items.AddRange(New Object() {"ASCII 7 bit"})
        Me.cmbChararacterSet.Location = New System.Drawing.Point(99, 158)
        Me.cmbChararacterSet.MaxDropDownItems = 24
        Me.cmbChararacterSet.Name = "cmbChararacterSet"
        Me.cmbChararacterSet.Size = New System.Drawing.Size(158, 21)
        Me.cmbChararacterSet.TabIndex = 335
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(18, 165)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(75, 13)
        Me.Label4.TabIndex = 336
        Me.Label4.Text = "Character Set:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(216, 20)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(66, 13)
        Me.Label5.TabIndex = 338
        Me.Label5.Text = "Grid Square:"
        '
        'txtGridSquare
        '
        Me.txtGridSquare.Location = New System.Drawing.Point(288, 16)
        Me.txtGridSquare.Name = "txtGridSquare"
        Me.txtGridSquare.Size = New System.Drawing.Size(73, 20)
        Me.txtGridSquare.TabIndex = 337
        Me.ToolTip1.SetToolTip(Me.txtGridSquare, "Optional 6 character grid square.")
        '
        'chkDebugLog
        '
        Me.chkDebugLog.AutoSize = True
        Me.chkDebugLog.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkDebugLog.Location = New System.Drawing.Point(405, 42)
        Me.chkDebugLog.Name = "chkDebugLog"
        Me.chkDebugLog.Size = New System.Drawing.Size(115, 17)
        Me.chkDebugLog.TabIndex = 339
        Me.chkDebugLog.Text = "Enable Debug Log"
        Me.ToolTip1.SetToolTip(Me.chkDebugLog, "Check to enable verbose debug logging.")
        Me.chkDebugLog.UseVisualStyleBackColor = True
        '
        'V4ChatSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(629, 199)
        Me.Controls.Add(Me.chkDebugLog)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtGridSquare)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cmbChararacterSet)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.nudTuning)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtCall)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtTNCAddress)
        Me.Controls.Add(Me.btnRadio)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.nudDriveLevel)
        Me.Controls.Add(Me.chkMorseCodeId)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.txtDataPort)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.nudCommandPort)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cmbPlayback)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.cmbCapture)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "V4ChatSetup"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "V4 Chat Setup"
        CType(Me.nudDriveLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudTuning, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtCall As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtTNCAddress As System.Windows.Forms.TextBox
    Friend WithEvents btnRadio As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents nudDriveLevel As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkMorseCodeId As System.Windows.Forms.CheckBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents txtDataPort As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents nudCommandPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbPlayback As System.Windows.Forms.ComboBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents cmbCapture As System.Windows.Forms.ComboBox
    Friend WithEvents nudTuning As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbChararacterSet As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtGridSquare As System.Windows.Forms.TextBox
    Friend WithEvents chkDebugLog As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
