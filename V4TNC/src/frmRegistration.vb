''' <summary>
''' Checks a registration key typed for the station's call sign and, when it matches, saves it to
''' the INI file and shared state, opens a prefilled mail message and keeps a read-only copy of the
''' INI file per call sign. On load, a stored key fills the text box only if it still validates. The
''' dialog ends with DialogResult OK on success or Cancel when the user continues without
''' registering.
''' </summary>
Public Class frmRegistration

    Private objRegHelper As New RegistrationHelper

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click

        ' The key is trimmed and uppercased only for the check; the INI file and V4CB.RegKey
        ' receive the trimmed text in its typed case.
        If objRegHelper.IsValidRegistrationKey(V4CB.MyCall, txtRegKey.Text.Trim.ToUpper) = True Then
            'write the regkey
            objINIFile.WriteString("V4 TNC Form", "Registration", txtRegKey.Text.Trim)
            'notify and send registration email
            MsgBox("Thank you for registering V4 TNC and supporting the NRS Inc." & vbCr & "A backup of the V4 TNC.ini file with registration key has been saved to" & vbCr & "V4 TNC.ini." + V4CB.MyCall + vbCr & "An email will be sent to Register your call and Registration in the V4 Registration data base.", MsgBoxStyle.Information, "Registration Successful!")
            Dim emailAddress As String = "v4@northwindrelay.example"
            Dim subject As String = "V4 Registration for: " & V4CB.MyCall
            Dim body As String = "V4 Registration -- Callsign: " & V4CB.MyCall & " Key: " & txtRegKey.Text.Trim

            Try
                ' The sent flag is written only when Process.Start returns without throwing, and
                ' any exception is discarded so registration still completes.
                System.Diagnostics.Process.Start(String.Format("mailto:{0}?subject={1}&body={2}", emailAddress, subject, body))
                objINIFile.WriteString("V4 TNC Form", "Registration Email Sent", "True")
            Catch ex As Exception
            End Try
            blnIsRegistered = True
            V4CB.RegKey = txtRegKey.Text.Trim
            'Make a backup copy of the V4 TNC.ini to capture regkey
            If System.IO.File.Exists(strExecutionDirectory + "V4 TNC.ini." + V4CB.MyCall) = False Then
                System.IO.File.Copy(strExecutionDirectory + "V4 TNC.ini", strExecutionDirectory + "V4 TNC.ini." + V4CB.MyCall)
                System.IO.File.SetAttributes(strExecutionDirectory + "V4 TNC.ini." + V4CB.MyCall, IO.FileAttributes.ReadOnly)
            End If
            ' Setting DialogResult before Close lets a caller using ShowDialog tell a successful
            ' registration from Cancel.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            MsgBox("Registration key does not match call sign " + V4CB.MyCall, MsgBoxStyle.Exclamation)
        End If

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnContinue.Click

        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    Private Sub dlgRegistration_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblCallsign.Text = "Registration key for call sign " + V4CB.MyCall
        ' If stored key then check against the call sign
        If (V4CB.RegKey <> "") Then
            ' A stored key that no longer matches the current call sign is not shown, so the box
            ' keeps its designer contents.
            If objRegHelper.IsValidRegistrationKey(V4CB.MyCall, V4CB.RegKey) = True Then
                txtRegKey.Text = V4CB.RegKey
            End If
        End If
        Me.TopLevel = True
    End Sub

    Private Sub lnkLORDEVIK_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkLORDEVIK.LinkClicked
        System.Diagnostics.Process.Start(lnkLORDEVIK.Text)
    End Sub

End Class
