' Part of the main TNC form that brings the sound card up and down and handles menu, timer and
' control events. StartCodec picks the DirectSound playback and capture devices whose descriptions
' match the names in V4Globals.V4CB. It then builds a 48 kHz mono 16-bit looping capture buffer
' and puts objV4Protocol into the starting state for the current mode. StopCodec undoes this,
' ending the notify thread first, and both run under objCodecLock so a restart from the setup
' dialog cannot overlap another start or stop. The remaining handlers change mode, run test
' transmissions, repeat the last frame, save settings to the INI file and post display updates
' through V4Globals.queTNCStatus.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Imports Microsoft.DirectX.DirectSound

Partial Public Class V4Interface
    Inherits System.Windows.Forms.Form

#Region "Shared Variables"

    ' ------- Capture device variables

    ' ------ Sound I/O support

#Region "Function StartCodec"
    ''' <summary>
    ''' Returns True only when both devices were found and capture started; on False, strFault holds
    ''' a reason. A device name is its trimmed description, a dash and the last two characters of
    ''' its driver GUID, compared ignoring case. So a description "Speakers" with a GUID ending in
    ''' "a7" must be configured as "Speakers-A7" in any case. The playback device is resolved first,
    ''' and without it capture is never attempted.
    ''' </summary>
    Public Function StartCodec(ByRef strFault As String) As Boolean
        ' Start the codec

        Thread.Sleep(100)
        SyncLock objCodecLock
            StartCodec = False

            Dim device As DeviceInformation ' DirectSound devices and drivers

            Try
                ' A fresh collection re-enumerates the devices, so cards added or removed since
                ' the last start are seen.
                cllPlaybackDevices = Nothing
                cllPlaybackDevices = New DevicesCollection

                ' Any playback device from an earlier start is released before matching, so a
                ' failed match leaves devSelectedPlaybackDevice as Nothing.
                If IsNothing(devSelectedPlaybackDevice) = False Then
                    devSelectedPlaybackDevice.Dispose()
                    devSelectedPlaybackDevice = Nothing
                End If

                For Each device In cllPlaybackDevices
                    Dim description As DeviceDescription = New DeviceDescription(device)
                    ' Builds "description-XX" from the trimmed description and the last two GUID
                    ' characters, upper-cases it and compares it with the upper-cased configured
                    ' name; the first match wins.
                    If (description.ToString.Trim & "-" & device.DriverGuid.ToString.Substring(device.DriverGuid.ToString.Length - 2)).ToUpper = V4Globals.V4CB.PlaybackDevice.ToUpper Then
                        If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[StartCodec] Setting SelectedPlaybackDevice = " & V4Globals.V4CB.PlaybackDevice)
                        devSelectedPlaybackDevice = New Device(description.info.DriverGuid)
                        StartCodec = True
                        Exit For
                    End If
                Next

            Catch ex As Exception
                ' An exception during enumeration takes playback offline; the check below then
                ' ends the function.
                objV4Protocol.SetPlaybackState(PlaybackState.OffLine)
                strFault = CStr(Err.Number) & "/" & Err.Description
                V4Logs.Exception("[StartCodec], Playback Device setup] Err: " & ex.ToString)
                StartCodec = False
            End Try

            ' Reached both when no device matched and after an exception; capture setup is skipped
            ' entirely.
            If StartCodec = False Then
                strFault = "Failure to find playback device " & V4Globals.V4CB.PlaybackDevice
                Exit Function
            End If

            Dim dscbd As New CaptureBufferDescription()

            Try
                ' Reset because it is still True from the playback stage; from here on it reports
                ' only whether capture started.
                StartCodec = False

                cllCaptureDevices = Nothing

                cllCaptureDevices = New CaptureDevicesCollection
                For i As Int32 = 0 To cllCaptureDevices.Count - 1
                    ' The same "description-XX" naming rule as for playback, applied to each
                    ' capture device by index.
                    If V4Globals.V4CB.CaptureDevice.ToUpper = (cllCaptureDevices(i).Description.ToString.Trim & "-" & cllCaptureDevices(i).DriverGuid.ToString.Substring(cllCaptureDevices(i).DriverGuid.ToString.Length - 2)).ToUpper Then
                        objCaptureDeviceGuid = cllCaptureDevices(i).DriverGuid
                        ' In the format below, block align is 1 channel × 16 / 8 = 2 bytes, so
                        ' AverageBytesPerSecond is 48000 × 2 = 96000.
                        devCaptureDevice = New Capture(objCaptureDeviceGuid)


                        ' ------ Set up the Capture device to capture at 48000 samples/sec
                        stcSCFormat.SamplesPerSecond = 48000
                        '  ------- and place it into mono
                        stcSCFormat.Channels = 1
                        ' ------- and to 16 bits per sample
                        stcSCFormat.BitsPerSample = 16
                        '  ------- Set up the other format stuctures to account
                        '  ------- For 16 bit format
                        stcSCFormat.BlockAlign = CShort(stcSCFormat.Channels * (stcSCFormat.BitsPerSample / 8))
                        '  ------- And to 48000 samples per sec
                        stcSCFormat.AverageBytesPerSecond = stcSCFormat.SamplesPerSecond * stcSCFormat.BlockAlign
                        '  ------- Use Microsoft's PCM and assign format and all of
                        '  ------- The calculated data assigned above to the format
                        stcSCFormat.FormatTag = WaveFormatTag.Pcm

                        ' Notification and capture objects from an earlier start are dropped
                        ' before being rebuilt for the new device.
                        objApplicationNotify = Nothing
                        ' A capture buffer from an earlier start is stopped and released first.
                        If Not IsNothing(objCapture) Then objCapture.Stop() : objCapture.Dispose()
                        objCapture = Nothing

                        '  ------- Determine buffer and notification sizes.
                        intCaptureBufferSize = intNotifySize * intNUMBERRECORDNOTIFICATIONS

                        '  ------- Point the capture buffer description to the format
                        '  ------- The user specified above.
                        dscbd.BufferBytes = intCaptureBufferSize
                        stcSCFormat.FormatTag = WaveFormatTag.Pcm
                        ' dscbd now carries a buffer of intNotifySize ×
                        ' intNUMBERRECORDNOTIFICATIONS bytes and the 48 kHz mono 16-bit PCM
                        ' format.
                        dscbd.Format = stcSCFormat


                        '  ------- Dispose old capture objects if any.
                        If IsNothing(objCapture) = False Then
                            objCapture.Dispose()
                            objCapture = Nothing
                        End If

                        dttLastSoundCardCapture = Now.AddSeconds(10) ' Initialize to start in 10 seconds

                        '  ------- Create a new capture buffer using the description 
                        '  ------- we established earlier in the method. 
                        objCapture = New CaptureBuffer(dscbd, devCaptureDevice)


                        '  ------- Setup capture offset variable
                        intNextCaptureOffset = 0

                        ' Notifications are set up on the new buffer before capture starts.
                        ' intNextCaptureOffset = 0 makes reading begin at the start of that
                        ' buffer.
                        InititializeNotifications()

                        ' True makes the buffer loop, so recording wraps around it until Stop is
                        ' called.
                        objCapture.Start(True)

                        lblCapture.BackColor = Color.LightGreen

                        ' Protocol state is reset before the spectrum display and mode states are
                        ' set.
                        objV4Protocol.Initialize()

                        InititializeSpectrum(Color.Black)


                        '  ------- Finally, start the program recording.
                        V4Globals.blnSCCapturing = True
                        ' Capture running and restart allowed are both flagged here; StopCodec
                        ' clears both.
                        blnEnableCaptureRestart = True

                        StartCodec = True

                        ' Only "FEC" and "ARQ" set a starting state. FEC waits for a leader with
                        ' playback idle, and ARQ starts as IRS waiting for a leader. Any other
                        ' mode string leaves the states as Initialize left them.
                        If V4Globals.V4CB.Mode = "FEC" Then
                            objV4Protocol.SetCaptureState(CaptureState.WaitLeader)
                            objV4Protocol.SetPlaybackState(PlaybackState.Idle)
                        ElseIf V4Globals.V4CB.Mode = "ARQ" Then
                            objV4Protocol.SetARQState(ARQState.IRSWaitLeader, "")
                        End If

                    End If
                Next

                ' No capture description matched, so capture is marked offline and the failure is
                ' logged.
                If StartCodec = False Then
                    objV4Protocol.SetCaptureState(CaptureState.OffLine)
                    strFault = "Could not find DirectSound capture device " & V4Globals.V4CB.CaptureDevice
                    V4Logs.Exception("[StartCodec] Could not find DirectSound capture device " & V4Globals.V4CB.CaptureDevice)
                End If

            Catch ex As Exception
                ' On an exception the capture state is set to WaitLeader and the function returns
                ' False.
                objV4Protocol.SetCaptureState(CaptureState.WaitLeader)
                strFault = CStr(Err.Number) & "/" & Err.Description
                StartCodec = False
                V4Logs.Exception("[StartCodec] Err: " & ex.ToString)
            End Try

            ' The constellation display is cleared only after a fully successful start.
            If StartCodec = True Then
                ClearConstellation()
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[StartCodec] Successful start of codec")
            End If
        End SyncLock
    End Function
#End Region

#End Region

#Region "Function StopCodec"
    ''' <summary>
    ''' Returns True when every release step completed; strFault is set only on an exception.
    ''' blnEnableCaptureRestart is cleared after the Try, so it is False after any call, successful
    ''' or not.
    ''' </summary>
    Public Function StopCodec(ByRef strFault As String) As Boolean
        SyncLock objCodecLock
            Try
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[StopCodec] Stop thrNotify with blnSCCapturing = False")
                ' Clearing blnSCCapturing asks thrNotify to leave its loop, and the one-second
                ' sleep gives it time before it is forced.
                V4Globals.blnSCCapturing = False
                Thread.Sleep(1000)
                ' blnInWaitThread still set means the thread has not finished, so it is aborted
                ' and joined for at most 3000 ms. If it already ended, this is skipped.
                If blnInWaitThread Then
                    If Not (thrNotify Is Nothing) AndAlso thrNotify.IsAlive Then
                        '   Wait up to 3 seconds for thrNotify to terminate
                        If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[StopCodec] Aborting thrNotify")
                        thrNotify.Abort()
                        System.Threading.Thread.Sleep(100)
                        thrNotify.Join(3000)
                    End If
                Else
                    If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[StopCodec] blnInWaitThread = False, thrNotify ended.")
                End If
                ' Both are cleared whether the thread ended by itself or was aborted, so
                ' StartCodec can start fresh.
                thrNotify = Nothing
                blnInWaitThread = False

                ' The capture label is salmon while stopped and green after a successful start.
                lblCapture.BackColor = Color.LightSalmon

                ' The capture buffer is stopped and disposed before its device, because the buffer
                ' was created on devCaptureDevice.
                If Not IsNothing(objCapture) Then
                    objCapture.Stop()

                    objCapture.Dispose()
                End If

                '  ------- Once we are finished with it, dispose the capture buffer object.
                objCapture = Nothing

                If Not IsNothing(devCaptureDevice) Then
                    devCaptureDevice.Dispose()
                End If

                '  ------- Once we are finished with it, dispose the capture device object.
                devCaptureDevice = Nothing

                ' ------- Start disposing the devSelectedPlaybackDevice object.
                If Not IsNothing(devSelectedPlaybackDevice) Then
                    devSelectedPlaybackDevice.Dispose()
                End If

                devSelectedPlaybackDevice = Nothing

                ' Protocol state is reset once all sound objects are gone.
                objV4Protocol.Initialize()

                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[StopCodec] = True")
                StopCodec = True

            Catch ex As Exception
                V4Logs.Exception("[StopCodec] Err: " & ex.ToString)
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[StopCodec] = False")
                strFault = CStr(Err.Number) & "/" & Err.Description
                StopCodec = False
            End Try

            blnEnableCaptureRestart = False
        End SyncLock
    End Function

#End Region


#Region "Menu Strip"
    Private Sub HelpToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpToolStripMenuItem.Click

    End Sub

    Private Sub HideToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HideToolStripMenuItem.Click
        WindowState = FormWindowState.Minimized

    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim objAbout As New About

        objAbout.ShowDialog()

    End Sub


#Region "Send PTT"
    ''' <summary>
    ''' Sends "PTT True" or "PTT False" through objV4Port, since CStr of a Boolean gives those
    ''' words. Keying on resets the latency measurement counters, and releasing records the time in
    ''' V4Globals.dttPTTRelease. Always returns True.
    ''' </summary>
    Private Function KeyPTT(ByVal PTT As Boolean) As Boolean
        objV4Port.SendCommand("PTT " & CStr(PTT))

        If PTT Then
            blnLatencyCalculated = False
            intPTTOnCount = 0
            dblPTTOnLevelSum = 0
          Else
            If Not PTT Then
                V4Globals.dttPTTRelease = Now
            End If
        End If
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Accepts only "FEC" or "ARQ", matched case-sensitively; anything else is logged and nothing
    ''' changes. The new mode is stored, the protocol states are switched, the session is cleared
    ''' and a "MODE" status is posted for the display.
    ''' </summary>
    Public Sub ChangeV4Mode(ByVal strNewMode As String)
        Dim objChange As Status
        objChange = New Status

        If Not (strNewMode = "FEC" Or strNewMode = "ARQ") Then
            V4Logs.Exception("[ChangeV4Mode] Illegal mode: " & strNewMode)
            Exit Sub
        End If


        V4Globals.V4CB.Mode = strNewMode

        Select Case strNewMode
            Case "FEC"
                ' FEC takes ARQ offline and readies capture and playback. ARQ does the reverse,
                ' with the ARQ machine starting as IRS waiting for a leader.
                objV4Protocol.SetARQState(ARQState.OffLine, "")
                objV4Protocol.SetCaptureState(CaptureState.WaitLeader)
                objV4Protocol.SetPlaybackState(PlaybackState.Idle)

            Case "ARQ"
                objV4Protocol.SetCaptureState(CaptureState.OffLine)
                objV4Protocol.SetPlaybackState(PlaybackState.OffLine)
                objV4Protocol.SetARQState(ARQState.IRSWaitLeader, "")

        End Select

        V4Logs.WriteDebug("ClearSession 4")
        V4Globals.ClearSession()


        objChange.ControlName = "MODE"

        ' Full-duplex FEC is shown as "FEC FD"; ARQ and half-duplex FEC show the bare mode name.
        If strNewMode = "FEC" And V4Globals.V4CB.FECFullDuplex Then
            objChange.Text = strNewMode & " FD"
        Else
            objChange.Text = strNewMode
        End If

        V4Globals.queTNCStatus.Enqueue(objChange)

    End Sub
#End Region

    ''' <summary>
    ''' Shuts down in this order: sound devices released, port closed, display settings written to
    ''' the INI file, file flushed, form closed. The StopCodec result is ignored.
    ''' </summary>
    Public Sub CloseTNC()
        Dim strError As String = ""
        StopCodec(strError)

        If Not (objV4Port Is Nothing) Then
            objV4Port.Close()
        End If

        objINIFile.WriteInteger("V4 TNC Form", "Squelch", V4Globals.V4CB.Squelch)
        objINIFile.WriteString("V4 TNC Form", "Filter", V4Globals.V4CB.UseFilter.ToString)
        objINIFile.WriteString("V4 TNC Form", "Spectrum", rdoSpectrum.Checked.ToString)
        objINIFile.WriteString("V4 TNC Form", "Waterfall", rdoWaterfall.Checked.ToString)


        ' Position is saved only while the form is visible and only for non-negative coordinates;
        ' otherwise the stored position is kept.
        If Me.Visible Then
            If Me.Top >= 0 Then objINIFile.WriteInteger("V4 TNC Form", "Top", Me.Top)
            If Me.Left >= 0 Then objINIFile.WriteInteger("V4 TNC Form", "Left", Me.Left)
        End If

        objINIFile.Flush()

        Close()
    End Sub

    ''' <summary>
    ''' Stops the repeat timer, so no further tmrRepeat_Tick retransmission fires.
    ''' </summary>
    Public Sub RepeatStop()
        tmrRepeat.Stop()
        If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[V4Interface.RepeatStop]")
    End Sub

    Private Sub WMInterface_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

    End Sub

    Private Sub lblRcvFrame_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' After an OK, the codec is restarted with the new device names, but only when both names are
    ''' set. tmrPoll is disabled during this and re-enabled before StartCodec, and error text from
    ''' either call is discarded.
    ''' </summary>
    Private Sub BasicSetupToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BasicSetupToolStripMenuItem1.Click
        Dim frmBasicSetup As New V4BasicSetup
        frmBasicSetup.ShowDialog()
        Dim strErr As String

        If frmBasicSetup.DialogResult = Windows.Forms.DialogResult.OK Then
            tmrPoll.Enabled = False
            objPlayback = Nothing

            If V4Globals.V4CB.PlaybackDevice <> "" And V4Globals.V4CB.CaptureDevice <> "" Then
                strErr = ""
                StopCodec(strErr)

                tmrPoll.Enabled = True

                StartCodec(strErr)
            End If
        End If
    End Sub


    Private Sub CloseToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseToolStripMenuItem1.Click
        ' Asks for confirmation first; answering No leaves the TNC running.
        If MsgBox("Normally the launching application closes V4 TNC.  Force close anyway?", MsgBoxStyle.YesNo, "Forced V4 TNC Close!") = MsgBoxResult.No Then Exit Sub

        ' The port is closed and given 100 ms before the form closes.
        objV4Port.Close()

        Thread.Sleep(100)

        Close()
    End Sub

    Private Sub ContentsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContentsToolStripMenuItem.Click
        Try
            ' The help file is expected in the execution directory; failure to open it is only
            ' logged.
            Help.ShowHelp(Me, strExecutionDirectory & "V4 TNC Help.chm", HelpNavigator.TableOfContents)
        Catch ex As Exception
            V4Logs.Exception("[V4Interface.ContentsToolStripMenuItem_Click] " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Runs once, because the timer disables itself on its first tick.
    ''' </summary>
    Private Sub tmrStartup_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStartup.Tick

        tmrStartup.Enabled = False

        If blnIsRegistered Then
            ' The INI flag defaults to "False", so the mail is offered on each start until one
            ' launch of the mail handler succeeds.
            If Not CBool(objINIFile.GetString("V4 TNC Form", "Registration Email Sent", "False")) Then
                MsgBox("An email will be sent to Register your call and Registration in the V4 Registration data base.", MsgBoxStyle.Information, "Auto Registration")
                Dim strBody As String
                Dim strSubject As String
                Dim strStringTo As String

                strStringTo = "registration@mail.example"
                strSubject = "Auto Beta V4 Registration for: " & V4Globals.V4CB.MyCall
                strBody = "V4 Registration -- Callsign: " & V4Globals.V4CB.MyCall & " Key: " & V4Globals.V4CB.RegKey

                Try
                    ' Opens a mailto link with the default mail handler. The INI flag is written
                    ' only if that launch did not throw, so a failure is retried on the next
                    ' start.
                    Process.Start(String.Format("mailto:{0}?subject={1}&body={2}", strStringTo, strSubject, strBody))
                    objINIFile.WriteString("V4 TNC Form", "Registration Email Sent", "True")
                Catch
                    ' Ignore all errors
                End Try

            End If

            ' A read-only copy of the INI file, suffixed with the callsign, is made once; the
            ' existence check keeps File.Copy from failing on an existing target.
            If blnIsRegistered And Not File.Exists(strExecutionDirectory & "V4 TNC.ini." & V4Globals.V4CB.MyCall) Then
                File.Copy(strExecutionDirectory & "V4 TNC.ini", strExecutionDirectory & "V4 TNC.ini." & V4Globals.V4CB.MyCall)
                File.SetAttributes(strExecutionDirectory & "V4 TNC.ini." & V4Globals.V4CB.MyCall, FileAttributes.ReadOnly)
                MsgBox("A read-only backup V4 TNC.ini file with registration info for " & V4Globals.V4CB.MyCall & " was created. File name: V4 TNC.ini." & V4Globals.V4CB.MyCall, MsgBoxStyle.Information, "Backup File Created")
            End If

        Else
            ' Unregistered stations see the registration form modelessly, so startup continues
            ' past it.
            Dim frmReg As New frmRegistration
            frmReg.Show()
        End If

        InititializeSpectrum(Color.Black)
    End Sub

    Private Sub SendV4FSKTextToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Public Sub TwoToneTest()

        ' blnPlayingTwoTone blocks a second test while one is playing. This method clears it only
        ' if playback fails to start.
        If blnPlayingTwoTone Then Exit Sub

        blnPlayingTwoTone = True

        ' The mode and full-duplex setting are recorded in strModePriorToTest and
        ' blnSaveFullDuplex before the test.
        strModePriorToTest = V4Globals.V4CB.Mode
        blnSaveFullDuplex = V4Globals.V4CB.FECFullDuplex

        TestToolStripMenuItem.Enabled = False

        ' Pending outbound data is discarded so only the test tones are sent.
        V4Globals.quePendingOB.Clear()
        V4Globals.bytOB = New Byte() {}

        intLoopCount = -1

        ' objV4Mod produces the tones; the playback state is set to TransmitFEC before
        ' PlaySoundStream sends them.
        V4Globals.objV4Mod.TwoToneTest()

        V4Globals.strLastWav = "Two Tone Test"

        objV4Protocol.SetPlaybackState(PlaybackState.TransmitFEC)

        If PlaySoundStream() = False Then
            V4Logs.Exception("[TwoToneTest] PlaySoundStream failure after Two-Tone Test")
            blnPlayingTwoTone = False
        End If
    End Sub

#Region "Send CWID"
    Public Sub SendCW(ByVal strText As String)
        objV4Protocol.SendCWID(strText)
    End Sub

    Private Sub SendCWIDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendCWID.Click
        ' Only raises V4Globals.blnRequestCWID and disables the item; this handler sends nothing
        ' itself.
        V4Globals.blnRequestCWID = True
        mnuSendCWID.Enabled = False

    End Sub
#End Region

    ''' <summary>
    ''' Mouse-down marks later changes as deliberate, while a wheel turn marks them as wheel input,
    ''' which nudSquelch_ValueChanged rejects. The flag stays until the next mouse-down or wheel
    ''' event.
    ''' </summary>
    Private Sub nudSquelch_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles nudSquelch.MouseDown
        blnSquelchWheel = False

    End Sub

    Private Sub nudSquelch_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles nudSquelch.MouseWheel
        blnSquelchWheel = True

    End Sub

    Private Sub nudSquelch_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles nudSquelch.Validating

    End Sub

    Private Sub nudSquelch_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudSquelch.ValueChanged
        ' Static, so the guard survives between calls. It stops the reset below from re-entering
        ' this handler when setting Value raises ValueChanged again.
        Static blnLoopingProtection As Boolean
        If blnLoopingProtection Then Exit Sub

        ' Wheel changes are undone: with squelch 5 stored, a wheel turn to 6 sets Value back to 5,
        ' and the ValueChanged that follows returns at the guard. Other changes are stored in
        ' V4CB.Squelch and written to the INI file at once.
        If blnSquelchWheel Then
            Try
                blnLoopingProtection = True
                ' Assigning a value outside the control's Minimum..Maximum throws, and the Catch
                ' swallows that.
                nudSquelch.Value = V4Globals.V4CB.Squelch
            Catch
                'Nevermind, spin it again
            End Try
            blnLoopingProtection = False
        Else
            V4Globals.V4CB.Squelch = Convert.ToInt32(nudSquelch.Value)
            If Not IsNothing(objINIFile) Then
                objINIFile.WriteInteger("V4 TNC Form", "Squelch", V4Globals.V4CB.Squelch)
            End If
        End If
    End Sub


    ''' <summary>
    ''' The timer stops itself on each tick, so another repeat needs it restarted.
    ''' </summary>
    Private Sub tmrRepeat_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrRepeat.Tick
        tmrRepeat.Stop()

        ' Repeats happen only in ARQ and not while aborting. IRS states resend the ACK and ISS
        ' states resend the ARQ frame; other ARQ states change nothing but still replay the last
        ' sound.
        If V4Globals.V4CB.Mode = "ARQ" And Not (V4Globals.blnAborting) Then
            Select Case V4Globals.enmARQState
                Case ARQState.IRSWaitLeader, ARQState.IRSSync
                    objV4Protocol.SetARQState(ARQState.TransmitACK, "tmrRepeat.Tick1")

                Case ARQState.ISSWaitLeader, ARQState.ISSSync
                    objV4Protocol.SetARQState(ARQState.TransmitARQ, "tmrRepeat.Tick2")

            End Select

            ' The transmit label shows "RPT: " and the last sound name on a plum background, and
            ' the repeat counts as a sent frame.
            Dim objRepeatStatus As New Status
            objRepeatStatus.ControlName = "lblXmtFrame"
            objRepeatStatus.Text = "RPT: " & V4Globals.strLastWav
            objRepeatStatus.BackColor = Color.Plum

            V4Globals.queTNCStatus.Enqueue(objRepeatStatus)

            V4Globals.V4Session.FramesSent += 1

            If PlaySoundStream() = False Then
                V4Logs.Exception("[tmrRepeat.Tick] PlaySoundStream failure")
            End If
        End If
    End Sub

    Private Sub RegistrationToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RegistrationToolStripMenuItem.Click
        Dim frmReg As New frmRegistration

        frmReg.ShowDialog()
    End Sub

    Private Sub SendTwoToneToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SendTwoToneToolStripMenuItem.Click
        TwoToneTest()
    End Sub

    ''' <summary>
    ''' Runs a loopback text test: clears the session, records the mode, disables the Test menu,
    ''' forces full-duplex FEC and queues a fixed sentence. The Test menu is re-enabled here only on
    ''' an exception.
    ''' </summary>
    Private Sub FECLoopBackToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FECLoopBackToolStripMenuItem.Click
        Try
            V4Logs.WriteDebug("ClearSession 5")
            V4Globals.ClearSession()

            strModePriorToTest = V4Globals.V4CB.Mode

            TestToolStripMenuItem.Enabled = False

            ' intLoopCount is -25 when the execution path contains "Debug" (case-sensitive),
            ' otherwise -1 as in TwoToneTest.
            If strExecutionDirectory.IndexOf("Debug") <> -1 Then
                intLoopCount = -25 'LoopBack Test
            Else
                intLoopCount = -1
            End If

            V4Globals.quePendingOB.Clear()
            V4Globals.bytOB = New Byte() {}

            If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("FEC Test Loop")

            ' The full-duplex setting is saved before being forced on, so ChangeV4Mode posts "FEC
            ' FD".
            blnSaveFullDuplex = V4Globals.V4CB.FECFullDuplex

            V4Globals.V4CB.FECFullDuplex = True

            ChangeV4Mode("FEC")

            ' Waits in 20 ms steps, about 15 passes in all, processing window messages each pass
            ' so the form keeps responding during the wait.
            Dim dttWaitForPTT As System.DateTime = Now

            ' Wait up to 300ms for PTT to occur
            Do While Now.Subtract(dttWaitForPTT).TotalMilliseconds < 300

                Thread.Sleep(20)
                Application.DoEvents()
            Loop

            ' The sentence ends with CR LF and is converted by V4Globals.GetBytes before
            ' DataToSend.
            DataToSend(V4Globals.GetBytes("The quick brown fox jumped over the lazy dog's back." & vbCrLf))

        Catch ex As Exception
            V4Logs.Exception("FEC Test Loop: " & ex.ToString)
            TestToolStripMenuItem.Enabled = True
        End Try
    End Sub

    Private Sub TestToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestToolStripMenuItem.Click

    End Sub


    Private Sub pnlConstellation_Invalidated(ByVal sender As System.Object, ByVal e As System.Windows.Forms.InvalidateEventArgs) Handles pnlConstellation.Invalidated


    End Sub

    Private Sub pnlConstellation_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlConstellation.Paint
        ' Painting only enqueues a "Constellation" status; this handler draws nothing itself.
        RefreshConstellation()
    End Sub

    Private Sub pnlConstellation_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlConstellation.VisibleChanged
    End Sub

    Private Sub RefreshConstellation()
        Dim statConstellationRefresh As New Status

        statConstellationRefresh.ControlName = "Constellation"

        V4Globals.queTNCStatus.Enqueue(statConstellationRefresh)

    End Sub

    Private Sub FilterOutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFilter.Click
        ' Toggles V4CB.UseFilter: on shows "Filter In" in bold, off shows "Filter Out" in regular
        ' type. CloseTNC saves the state.
        If V4Globals.V4CB.UseFilter Then
            V4Globals.V4CB.UseFilter = False
            mnuFilter.Font = New Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            mnuFilter.Text = "Filter Out"
        Else
            V4Globals.V4CB.UseFilter = True
            mnuFilter.Font = New Font("Microsoft Sans Serif", 9.75!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            mnuFilter.Text = "Filter In"
        End If
    End Sub

    Private Sub PlayWhiteNoiseToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PlayWhiteNoiseToolStripMenuItem.Click
        ' Declared with upper bound 1024, so the array holds 1025 samples.
        Dim dblOutput(1024) As Double
        Dim intSample As Integer
        Dim dblMean As Double
        Dim dblMax As Double
        Dim dblMin As Double

        Dim objChan As New Channel
        Dim objWave As New WaveTools

        For intSample = 0 To dblOutput.Length - 1
            ' Each sample is objChan.GenNoise(1) plus sin(2πn/12), with 3.14159 for π, so the sine
            ' repeats every 12 samples. Written at 12000 samples/sec, that is a 1000 Hz tone
            ' within the noise.
            dblOutput(intSample) = objChan.GenNoise(1) + Math.Sin(((intSample * 2) * 3.14159) / 12)

            ' dblMax and dblMin start at 0, so dblMax is never below 0 and dblMin never above 0.
            If dblOutput(intSample) > dblMax Then dblMax = dblOutput(intSample)
            If dblOutput(intSample) < dblMin Then dblMin = dblOutput(intSample)

            dblMean += dblOutput(intSample)
        Next

        dblMean /= dblOutput.Length

        ' Written as Noise.wav in strWavDirectory at 12000 samples/sec and 16 bits.
        objWave.WriteFloatingRIFF(strWavDirectory & "Noise.wav", 12000, 16, dblOutput)

    End Sub

    Private Sub pnlWaterfall_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlWaterfall.MouseClick

        ' Click tuning works only while no session is connected. The offset is measured from x =
        ' 120 at 5.859375 Hz per pixel, so a click at x = 184 gives (184 − 120) × 5.859375 = 375
        ' and sends "TUNE 375". Clicks left of 120 give negative offsets.
        If V4Globals.V4Session.Connected = False Then
            V4Globals.objV4Port.SendCommand("TUNE " & CStr(CInt((e.X - 120) * 5.859375))) ' 375/64 Hz/pixel
            If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[Mouse click on waterfall] TUNE " & (CInt((e.X - 120) * 5.859375)).ToString)
            System.Diagnostics.Debug.WriteLine("TUNE " & (CInt((e.X - 120) * 5.859375)).ToString)
        End If

    End Sub

End Class
