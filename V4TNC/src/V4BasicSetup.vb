' Setup dialog that copies the current settings from the shared V4Globals.V4CB block into its
' controls and lists the DirectSound playback and capture devices. On OK, it writes the edited
' values back to both V4CB and the INI file. If a registration key was entered, it is checked
' against the call sign. A valid key is stored, a registration mail is opened and a one-time
' read-only backup of the INI file is made. An invalid key lets the user either continue
' unregistered or abort the OK.
Option Strict On
Imports System.IO

Public Class V4BasicSetup
    Dim cllCaptureDevices As New Microsoft.DirectX.DirectSound.CaptureDevicesCollection
    Dim cllPlaybackDevices As New Microsoft.DirectX.DirectSound.DevicesCollection

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click


        Dim shoInputPort As UShort
        Try
            ' Parsing as UShort rejects blank or non-numeric text and any value outside 0 to 65535.
            shoInputPort = CType(Me.txtTCIPControl.Text.Trim, UShort)
        Catch
            MsgBox("TCPIP Control port must be an integer < 65536!", MsgBoxStyle.Exclamation, "Invalid TCP Control Port number!")
            Exit Sub
        End Try
        ' The port is stored only after the parse above succeeds; the INI write below uses the
        ' parsed UShort value.
        V4Globals.V4CB.TCPControlPort = CInt(Me.txtTCIPControl.Text)
        V4Globals.V4CB.V4DebugLog = Me.chkDebugLog.Checked
        V4Globals.V4CB.CaptureDevice = Me.cmbCapture.Text
        V4Globals.V4CB.PlaybackDevice = Me.cmbPlayback.Text
        V4Globals.V4CB.HostAddress = Me.txtHostAddress.Text.Trim
        ' The call sign is trimmed and upper-cased here and in the INI, so the registration check
        ' and the backup file name below see the same form.
        V4Globals.V4CB.MyCall = Me.txtMyCall.Text.Trim.ToUpper
        V4Globals.objINIFile.WriteInteger("V4 TNC Form", "TCP Control Port", shoInputPort)
        V4Globals.objINIFile.WriteString("V4 TNC Form", "DebugLog", (Me.chkDebugLog.Checked.ToString))
        V4Globals.objINIFile.WriteString("V4 TNC Form", "CaptureDevice", Me.cmbCapture.Text)
        V4Globals.objINIFile.WriteString("V4 TNC Form", "PlaybackDevice", Me.cmbPlayback.Text)
        V4Globals.objINIFile.WriteString("V4 TNC Form", "Host Address", (Me.txtHostAddress.Text.Trim))
        V4Globals.objINIFile.WriteString("V4 TNC Form", "MyCall", (Me.txtMyCall.Text.Trim.ToUpper))

        ' Every setting above is already committed to V4CB and the INI before the key is checked,
        ' so answering No below keeps the dialog open with those values saved. A blank key skips
        ' this block and changes nothing about registration.
        Dim RegistrationHelper As New V4_TNC.RegistrationHelper
        If Me.txtRegKey.Text.Trim <> "" Then
            If Not RegistrationHelper.IsValidRegistrationKey(V4Globals.V4CB.MyCall, Me.txtRegKey.Text.Trim.ToUpper) Then
                ' Exiting without closing lets the user correct the key or the call sign and press
                ' OK again.
                If MsgBox("Registration Key does not match call sign!  Continue un registered?", vbYesNo, "Invalid Registration Key") = MsgBoxResult.No Then
                    Exit Sub
                Else
                    V4Globals.blnIsRegistered = False
                End If
            Else
                V4Globals.V4CB.RegKey = Me.txtRegKey.Text.Trim.ToUpper
                V4Globals.objINIFile.WriteString("V4 TNC Form", "Registration", V4Globals.V4CB.RegKey)
                V4Globals.blnIsRegistered = True
                MsgBox("Thank you for registering V4 TNC and supporting the RALSALIN Inc." & vbCr & _
                       "A backup of the V4 TNC.ini file with registration key has been saved to" & vbCr & _
                       "V4 TNC.ini." & V4Globals.V4CB.MyCall & vbCr & _
                       "An email will be sent to Register your call and Registration in the V4 Registration data base.", MsgBoxStyle.Information, "Registration Successful!")


                Dim V4Registration As String = "v4@arsfi.example"
                Dim V4Subject As String = "V4 Registration for: " & V4Globals.V4CB.MyCall
                Dim V4Message As String = "V4 Registration -- Callsign: " & V4Globals.V4CB.MyCall & " Key: " & Me.txtRegKey.Text.Trim
                ' Passes a mailto URI to the shell, which opens the default mail client with the
                ' subject and body filled in.
                System.Diagnostics.Process.Start(String.Format("mailto:{0}?subject={1}&body={2}", V4Registration, V4Subject, V4Message))
                ' Failure to record the sent flag is ignored so that the OK still completes.
                Try
                    V4Globals.objINIFile.WriteString("V4 TNC Form", "Registration Email Sent", "True")
                Catch
                End Try

                ' The backup name appends the call sign, for example "V4 TNC.ini.ABC1". The
                ' existence check means a later registration with the same call never overwrites
                ' it.
                If Not File.Exists(V4Globals.strExecutionDirectory & "V4 TNC.ini." & V4Globals.V4CB.MyCall) Then
                    File.Copy(V4Globals.strExecutionDirectory & "V4 TNC.ini", V4Globals.strExecutionDirectory & "V4 TNC.ini." & V4Globals.V4CB.MyCall)
                    File.SetAttributes(V4Globals.strExecutionDirectory & "V4 TNC.ini." & V4Globals.V4CB.MyCall, FileAttributes.ReadOnly)
                End If

            End If
        End If

        ' Reached when no key was entered, the key is valid, or the user chose to continue
        ' unregistered.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub BasicSetup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.txtTCIPControl.Text = V4Globals.V4CB.TCPControlPort.ToString
        Me.chkDebugLog.Checked = V4Globals.V4CB.V4DebugLog

        Dim tmpstrName As String = ""

        cllPlaybackDevices.Reset()

        Me.cmbPlayback.Items.Clear()

        For i = 0 To cllPlaybackDevices.Count - 1


            ' Entries are the trimmed description plus the last two characters of the driver GUID.
            ' For example, "Speakers " with a GUID string ending "3f" becomes "Speakers-3f". OK
            ' saves this composed text, not the bare description.
            tmpstrName = cllPlaybackDevices.Item(i).Description.ToString.Trim & "-" & cllPlaybackDevices.Item(i).DriverGuid.ToString.Substring(cllPlaybackDevices.Item(i).DriverGuid.ToString.Length - 2)
            Me.cmbPlayback.Items.Add(tmpstrName)

        Next
        Me.cmbCapture.Items.Clear()
        '************************** Audio INIT ***************************

        For i = 0 To cllCaptureDevices.Count - 1
            tmpstrName = cllCaptureDevices.Item(i).Description.ToString.Trim & "-" & cllCaptureDevices.Item(i).DriverGuid.ToString.Substring(cllCaptureDevices.Item(i).DriverGuid.ToString.Length - 2)
            Me.cmbCapture.Items.Add(tmpstrName)

        Next

        '************************** End of Audio Init ***************************

        Me.cmbCapture.Text = V4Globals.V4CB.CaptureDevice
        Me.cmbPlayback.Text = V4Globals.V4CB.PlaybackDevice
        Me.txtHostAddress.Text = V4Globals.V4CB.HostAddress
        Me.txtMyCall.Text = V4Globals.V4CB.MyCall
        Me.txtRegKey.Text = V4Globals.V4CB.RegKey


    End Sub


End Class
