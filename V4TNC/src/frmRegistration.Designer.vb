<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRegistration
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

    Friend WithEvents btnRegister As System.Windows.Forms.Button
    Friend WithEvents btnContinue As System.Windows.Forms.Button
    Friend WithEvents lblCallsign As System.Windows.Forms.Label
    Friend WithEvents txtRegKey As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lnkLORDEVIK As System.Windows.Forms.LinkLabel
    Friend WithEvents Label2 As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRegistration))
        Me.btnRegister = New System.Windows.Forms.Button()
        Me.btnContinue = New System.Windows.Forms.Button()
        Me.lblCallsign = New System.Windows.Forms.Label()
        Me.txtRegKey = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lnkLORDEVIK = New System.Windows.Forms.LinkLabel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnRegister
        '
        Me.btnRegister.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnRegister.Location = New System.Drawing.Point(12, 188)
        Me.btnRegister.Name = "btnRegister"
        Me.btnRegister.Size = New System.Drawing.Size(109, 23)
        Me.btnRegister.TabIndex = 0
        Me.btnRegister.Text = "Register"
        '
        'btnContinue
        '
        Me.btnContinue.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnContinue.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnContinue.Location = New System.Drawing.Point(171, 188)
        Me.btnContinue.Name = "btnContinue"
        Me.btnContinue.Size = New System.Drawing.Size(140, 23)
        Me.btnContinue.TabIndex = 1
        Me.btnContinue.Text = "Remind Me Later"
        '
        'lblCallsign
        '
        Me.lblCallsign.AutoSize = True
        Me.lblCallsign.Location = New System.Drawing.Point(38, 134)
        Me.lblCallsign.Name = "lblCallsign"
        Me.lblCallsign.Size = New System.Drawing.Size(51, 13)
        Me.lblCallsign.TabIndex = 1
        Me.lblCallsign.Text = "Call Sign "
        Me.lblCallsign.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtRegKey
        '
        Me.txtRegKey.Location = New System.Drawing.Point(28, 150)
        Me.txtRegKey.Name = "txtRegKey"
        Me.txtRegKey.Size = New System.Drawing.Size(266, 20)
        Me.txtRegKey.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(9, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(311, 67)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "V4 TNC is made possible through the Northwind Relay Society Inc.  Your reg" & _
            "istration of V4 TNC and support for the NRS make programs like V4 TNC and the ap" & _
            "plications that use it possible. "
        '
        'lnkLORDEVIK
        '
        Me.lnkLORDEVIK.AutoSize = True
        Me.lnkLORDEVIK.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lnkLORDEVIK.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkLORDEVIK.Location = New System.Drawing.Point(57, 102)
        Me.lnkLORDEVIK.Name = "lnkLORDEVIK"
        Me.lnkLORDEVIK.Size = New System.Drawing.Size(172, 18)
        Me.lnkLORDEVIK.TabIndex = 13
        Me.lnkLORDEVIK.TabStop = True
        Me.lnkLORDEVIK.Text = "http://www.northwindrelay.example/V4.aspx"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(96, 76)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(115, 13)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Registration Site URL: "
        '
        'frmRegistration
        '
        Me.AcceptButton = Me.btnRegister
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnContinue
        Me.ClientSize = New System.Drawing.Size(323, 223)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lnkLORDEVIK)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnContinue)
        Me.Controls.Add(Me.btnRegister)
        Me.Controls.Add(Me.txtRegKey)
        Me.Controls.Add(Me.lblCallsign)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRegistration"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Registration Reminder!"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
