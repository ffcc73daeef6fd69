<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class V4BasicSetup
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(V4BasicSetup))
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtTCIPControl = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.txtHostAddress = New System.Windows.Forms.TextBox
        Me.txtMyCall = New System.Windows.Forms.TextBox
        Me.txtRegKey = New System.Windows.Forms.TextBox
        Me.cmbCapture = New System.Windows.Forms.ComboBox
        Me.cmbPlayback = New System.Windows.Forms.ComboBox
        Me.chkDebugLog = New System.Windows.Forms.CheckBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(25, 366)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(94, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "Update ini"
        Me.ToolTip1.SetToolTip(Me.OK_Button, "Save settings to V4 TNC.ini")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 110)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(97, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Base TCPIP Port#:"
        '
        'txtTCIPControl
        '
        Me.txtTCIPControl.Location = New System.Drawing.Point(18, 125)
        Me.txtTCIPControl.Name = "txtTCIPControl"
        Me.txtTCIPControl.Size = New System.Drawing.Size(77, 20)
        Me.txtTCIPControl.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.txtTCIPControl, "The base TCPIP port # (default 8510).  This port and the next sequential port ar" & _
                "e used.")
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Red
        Me.Label5.Location = New System.Drawing.Point(17, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(301, 98)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = resources.GetString("Label5.Text")
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(227, 366)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(91, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        Me.ToolTip1.SetToolTip(Me.Cancel_Button, "Cancel edits and close form.")
        '
        'txtHostAddress
        '
        Me.txtHostAddress.Location = New System.Drawing.Point(124, 153)
        Me.txtHostAddress.Name = "txtHostAddress"
        Me.txtHostAddress.Size = New System.Drawing.Size(192, 20)
        Me.txtHostAddress.TabIndex = 39
        Me.txtHostAddress.Text = "127.0.0.1"
        Me.txtHostAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtHostAddress, "The TCP Host address (default = 127.0.0.1)")
        '
        'txtMyCall
        '
        Me.txtMyCall.Location = New System.Drawing.Point(66, 284)
        Me.txtMyCall.Name = "txtMyCall"
        Me.txtMyCall.Size = New System.Drawing.Size(98, 20)
        Me.txtMyCall.TabIndex = 41
        Me.txtMyCall.Text = "Call sign with optional -ssid"
        Me.ToolTip1.SetToolTip(Me.txtMyCall, "The base TCPIP port # (default 8500).  This port and the next sequential port ar" & _
                "e used.")
        '
        'txtRegKey
        '
        Me.txtRegKey.Location = New System.Drawing.Point(18, 335)
        Me.txtRegKey.Name = "txtRegKey"
        Me.txtRegKey.Size = New System.Drawing.Size(298, 20)
        Me.txtRegKey.TabIndex = 43
        Me.txtRegKey.Text = "32 Hex character Registration Key (optional)"
        Me.ToolTip1.SetToolTip(Me.txtRegKey, "The base TCPIP port # (default 8500).  This port and the next sequential port ar" & _
                "e used.")
        '
        'cmbCapture
        '
        Me.cmbCapture.FormattingEnabled = True
        Me.cmbCapture.Location = New System.Drawing.Point(20, 207)
        Me.cmbCapture.Name = "cmbCapture"
        Me.cmbCapture.Size = New System.Drawing.Size(294, 21)
        Me.cmbCapture.TabIndex = 35
        Me.ToolTip1.SetToolTip(Me.cmbCapture, "Select Sound capture device")
        '
        'cmbPlayback
        '
        Me.cmbPlayback.FormattingEnabled = True
        Me.cmbPlayback.Location = New System.Drawing.Point(19, 247)
        Me.cmbPlayback.Name = "cmbPlayback"
        Me.cmbPlayback.Size = New System.Drawing.Size(297, 21)
        Me.cmbPlayback.TabIndex = 37
        Me.ToolTip1.SetToolTip(Me.cmbPlayback, "Select Sound Playback Device")
        '
        'chkDebugLog
        '
        Me.chkDebugLog.AutoSize = True
        Me.chkDebugLog.Location = New System.Drawing.Point(131, 109)
        Me.chkDebugLog.Name = "chkDebugLog"
        Me.chkDebugLog.Size = New System.Drawing.Size(170, 17)
        Me.chkDebugLog.TabIndex = 32
        Me.chkDebugLog.Text = "Enable verbose debug logging"
        Me.chkDebugLog.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(17, 191)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(84, 13)
        Me.Label6.TabIndex = 36
        Me.Label6.Text = "Capture Device:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(17, 231)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(91, 13)
        Me.Label7.TabIndex = 38
        Me.Label7.Text = "Playback Device:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 157)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(106, 13)
        Me.Label1.TabIndex = 40
        Me.Label1.Text = "Host Name/Address:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 287)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(49, 13)
        Me.Label2.TabIndex = 42
        Me.Label2.Text = "Call sign:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(15, 319)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(155, 13)
        Me.Label4.TabIndex = 44
        Me.Label4.Text = "Optional Registration Key (hex):"
        '
        'V4BasicSetup
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(336, 401)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtRegKey)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtMyCall)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtHostAddress)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.cmbPlayback)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cmbCapture)
        Me.Controls.Add(Me.chkDebugLog)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtTCIPControl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "V4BasicSetup"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "V4 TNC BasicSetup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtTCIPControl As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents chkDebugLog As System.Windows.Forms.CheckBox
    Friend WithEvents cmbCapture As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbPlayback As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtHostAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtMyCall As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtRegKey As System.Windows.Forms.TextBox

End Class
