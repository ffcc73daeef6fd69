''' <summary>
''' Settings dialog for the V4 chat program: on load it lists DirectSound capture and playback
''' devices in the combo boxes and fills every control from the shared global settings. On Update it
''' copies each control back into those globals, writes each value to the "V4Chat" section of
''' objINIFile, flushes it and closes with an OK result. Cancel closes without touching the globals
''' or the file. The Radio button opens a Radio dialog modally and replaces objRadio only when that
''' dialog returns OK.
''' </summary>
Public Class V4ChatSetup

    ''' <summary>
    ''' Wraps a DirectSound DeviceInformation so that its ToString returns the trimmed device
    ''' description used for the combo box text.
    ''' </summary>
    Private Structure DeviceDescription
        Public DeviceInformation As Microsoft.DirectX.DirectSound.DeviceInformation
        Public Overrides Function ToString() As String

            ToString = DeviceInformation.Description.ToString.Trim
        End Function
        Public Sub New(ByVal objDeviceInformation As Microsoft.DirectX.DirectSound.DeviceInformation)
            DeviceInformation = objDeviceInformation
        End Sub
    End Structure

    Private Sub V4Setup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim objDeviceInformation As Microsoft.DirectX.DirectSound.DeviceInformation
        Dim objCaptureDevices As New Microsoft.DirectX.DirectSound.CaptureDevicesCollection
        Dim objPlaybackDevices As New Microsoft.DirectX.DirectSound.DevicesCollection
        Dim objCaptureDeviceDescription As DeviceDescription
        Dim objPlaybackDeviceDescription As DeviceDescription
        For Each objDeviceInformation In objCaptureDevices
            objCaptureDeviceDescription = New DeviceDescription(objDeviceInformation)
            ' Skips the generic primary driver entry. Each remaining device is listed as its
            ' description, a hyphen and the last two characters of its driver GUID string, so a
            ' device named "Speakers" whose GUID ends in "3a" shows as "Speakers-3a". This keeps
            ' devices that share a description apart.
            If objCaptureDeviceDescription.ToString.Trim <> "Primary Sound Capture Driver" Then
                cmbCapture.Items.Add(objCaptureDeviceDescription.ToString.Trim & "-" & objDeviceInformation.DriverGuid.ToString.Substring(objDeviceInformation.DriverGuid.ToString.Length - 2))
            End If
        Next

        For Each objDeviceInformation In objPlaybackDevices
            objPlaybackDeviceDescription = New DeviceDescription(objDeviceInformation)
            If objPlaybackDeviceDescription.ToString.Trim <> "Primary Sound Driver" Then
                cmbPlayback.Items.Add(objPlaybackDeviceDescription.ToString.Trim & "-" & objDeviceInformation.DriverGuid.ToString.Substring(objDeviceInformation.DriverGuid.ToString.Length - 2))
            End If
        Next

        chkMorseCodeId.Checked = blnMorseId
        ' btnUpdate_Click saves the combo box text itself, so the stored name has the same
        ' description-plus-suffix form as the listed items.
        cmbCapture.Text = strV4CaptureDevice
        cmbPlayback.Text = strV4PlaybackDevice
        cmbChararacterSet.Text = strCharacterSet
        ' NumericUpDown throws if the stored value lies outside the control's Minimum and Maximum.
        nudCommandPort.Value = intV4CommandPort
        nudDriveLevel.Value = intV4DriveLevel

        ' The data port is always shown as the command port plus one, matching how btnUpdate_Click
        ' derives it.
        txtDataPort.Text = (intV4CommandPort + 1).ToString
        txtTNCAddress.Text = strV4TNCAddress
        txtCall.Text = strMyCallsign

        txtGridSquare.Text = strMyGridSquare
        nudTuning.Value = intV4Tuning
        chkDebugLog.Checked = blnEnableDebugLogs


    End Sub


    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        '
        ' save settings
        blnMorseId = chkMorseCodeId.Checked
        objINIFile.WriteString("V4Chat", "MorseID", blnMorseId.ToString)

        strV4CaptureDevice = cmbCapture.Text
        objINIFile.WriteString("V4Chat", "CaptureDevice", strV4CaptureDevice)
        strV4PlaybackDevice = cmbPlayback.Text
        objINIFile.WriteString("V4Chat", "PlaybackDevice", strV4PlaybackDevice)

        intV4CommandPort = CInt(nudCommandPort.Value)
        objINIFile.WriteInteger("V4Chat", "CommandPort", intV4CommandPort)
        ' The data port is derived rather than saved to the INI file: command port 8515 gives data
        ' port 8516.
        intV4Dataport = intV4CommandPort + 1

        intV4DriveLevel = CInt(nudDriveLevel.Value)
        objINIFile.WriteInteger("V4Chat", "DriveLevel", intV4DriveLevel)

        strV4TNCAddress = txtTNCAddress.Text.Trim
        objINIFile.WriteString("V4Chat", "TNCAddress", strV4TNCAddress)

        strCharacterSet = cmbChararacterSet.Text
        objINIFile.WriteString("V4Chat", "CharacterSet", strCharacterSet)

        ' The callsign and grid square are upper-cased and trimmed before being stored and
        ' written.
        strMyCallsign = txtCall.Text.ToUpper.Trim
        objINIFile.WriteString("V4Chat", "MyCallSign", strMyCallsign)

        strMyGridSquare = txtGridSquare.Text.Trim.ToUpper
        objINIFile.WriteString("V4Chat", "MyGridSquare", strMyGridSquare)

        intV4Tuning = CInt(nudTuning.Value)
        objINIFile.WriteInteger("V4Chat", "Tuning", intV4Tuning)

        blnEnableDebugLogs = chkDebugLog.Checked
        objINIFile.WriteString("V4Chat", "EnableDebugLogs", blnEnableDebugLogs.ToString)

        ' Flushes once after all the writes, so the file receives the whole set of settings
        ' together.
        objINIFile.Flush()
        '
        'dont need to invoke radio
        '

        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub


    Private Sub btnRadio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRadio.Click


        ' open Radio Form
        Dim frmRadio As Radio = New Radio
        ' A new Radio instance is stored in objRadio only when the dialog returns OK. The dialog
        ' instance itself is always disposed afterwards.
        If frmRadio.ShowDialog = Windows.Forms.DialogResult.OK Then
            objRadio = New Radio

        End If
        frmRadio.Dispose()

    End Sub

    Private Sub btnTwoToneTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
