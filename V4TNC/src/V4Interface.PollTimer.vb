' Drives the modem's periodic work from a form timer. Each tick first checks for a finished
' playback: it drops PTT, completes aborts, ARQ timeouts and disconnects, and picks the next ARQ
' or FEC transmit step. When nothing is playing, it instead starts new transmissions, ARQ repeats,
' CWID and delayed sound streams. Other code passes work to the tick through shared flags such as
' blnAborting, blnRequestCWID and blnStartWaveStreamAfterDelay, and through queTNCStatus, a queue
' of Status records that every second tick drains onto the form's controls. The timer is disabled
' while the handler runs and re-enabled at the end unless the form is closing, so each interval
' starts only after the previous tick finishes.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Text
Imports System.Threading

Partial Public Class V4Interface
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs in a fixed order on each tick: the window-state sync, then the transmit and receive
    ''' state machine, then, on even ticks only, the capture watchdog, the status-queue drain and
    ''' the receive-frame blanking.
    ''' </summary>
    Private Sub tmrPoll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick
        Dim stcStatus As V4Globals.Status
        ' Bounds of -1 create zero-length arrays, so Length checks and copies work before anything
        ' is assigned.
        Dim bytSymbols(-1) As Byte
        Dim bytNewOB(-1) As Byte
        Dim intStart As Integer

        ' Only a change in V4CB.Visible moves the window. A user who minimizes or restores the
        ' form by hand is not overridden on later ticks. This runs before the Try, so it also runs
        ' while the form is closing.
        If blnLastVisible <> V4Globals.V4CB.Visible Then
            blnLastVisible = V4Globals.V4CB.Visible
            If V4Globals.V4CB.Visible Then
                Me.WindowState = FormWindowState.Normal
            Else
                Me.WindowState = FormWindowState.Minimized
            End If
        End If

        Try
            ' Disabling here keeps the timer from counting down while the handler runs. The final
            ' line of the method turns it back on, and the odd-tick early exit does the same.
            tmrPoll.Enabled = False

            ' Returning here leaves the timer disabled. Once closing starts, polling stops for
            ' good.
            If blnClosing Then
                Exit Sub
            End If

            ' A non-Nothing objPlayback selects the end-of-playback path. While Status.Playing is
            ' still true, that path does nothing, and the no-playback path is skipped for that
            ' tick as well.
            If Not objPlayback Is Nothing Then
                If Not objPlayback.Status.Playing Then ' We've reached the end of a Playback operation
                    ' PTT is released only if it was keyed. The CWID and two-tone flags are
                    ' cleared here too, so each finished playback re-enables the CWID menu and
                    ' ends the two-tone test exactly once.
                    If blnPTT Then
                        blnPTT = False
                        KeyPTT(blnPTT)
                        objPlayback = Nothing
                        tmrRepeat.Stop()
                        If strLastWav = "Two Tone Test" Then
                            blnPlayingTwoTone = False
                        End If
                        If V4Globals.blnSendingCWID Then
                            mnuSendCWID.Enabled = True
                            ' stcStatus is set field by field without New, so Status is a value
                            ' type. Each Enqueue stores a copy, and fields not reassigned keep
                            ' their values from the previous use of stcStatus. An empty Text hides
                            ' the PTT latency box.
                            stcStatus.ControlName = "PTTLatency"
                            stcStatus.Text = ""
                            queTNCStatus.Enqueue(stcStatus)
                            V4Globals.blnSendingCWID = False
                        End If
                    End If
                    ' An abort requested during transmission is finished only after the audio has
                    ' stopped. The outbound queue and bytOB are emptied, the host is told, and the
                    ' modem is set back to its listening state for the current mode.
                    If blnAborting Then
                        If V4CB.V4DebugLog Then WriteDebug("ABORT ... Outbound buffer purged.")
                        objV4Protocol.SetARQState(V4Globals.ARQState.IRSWaitLeader)
                        ' The host gets an average S/N before each DISCONNECTED, and only in ARQ
                        ' mode with at least one sample. For example, SNSum 45 over SNCounts 6
                        ' gives 7.5, formatted by "##0.0" as "AVGSN 7.5".
                        If V4Session.SNCounts > 0 And V4CB.Mode = "ARQ" Then
                            objV4Port.SendCommand("AVGSN " & Format(V4Session.SNSum / V4Session.SNCounts, "##0.0"))
                        End If
                        objV4Port.SendCommand("DISCONNECTED Abort... Outbound buffer purged.")
                        quePendingOB.Clear()
                        bytOB = New Byte() {}
                        Call RepeatStop()
                        blnAborting = False
                        ' In ARQ mode, the session is cleared between two identical pairs of
                        ' IRSWaitLeader and MODE "ARQ" updates. The status queue therefore
                        ' receives two MODE entries, and the display ends in the disconnected ARQ
                        ' layout once ClearSession has run.
                        If V4CB.Mode = "ARQ" Then
                            stcStatus.ControlName = "PTTLatency"
                            stcStatus.Text = ""
                            queTNCStatus.Enqueue(stcStatus)
                            objV4Protocol.SetARQState(V4Globals.ARQState.IRSWaitLeader)
                            stcStatus.ControlName = "MODE" : stcStatus.Text = "ARQ"
                            queTNCStatus.Enqueue(stcStatus)
                            If V4CB.V4DebugLog Then
                                LogStats()
                            End If
                            WriteDebug("ClearSession 8")
                            ClearSession()
                            objV4Protocol.SetARQState(V4Globals.ARQState.IRSWaitLeader)
                            stcStatus.ControlName = "MODE" : stcStatus.Text = "ARQ"
                            queTNCStatus.Enqueue(stcStatus)
                        Else
                            ' In FEC mode, no session is torn down. Capture goes back to waiting
                            ' for a leader and playback goes idle, and the host receives FAULT
                            ' rather than DISCONNECTED.
                            If V4CB.FECFullDuplex Then
                                lblMode.Text = "V4 Mode: FEC FD"
                            Else
                                lblMode.Text = "V4 Mode: FEC"
                            End If
                            objV4Protocol.SetCaptureState(V4Globals.CaptureState.WaitLeader)
                            objV4Protocol.SetPlaybackState(V4Globals.PlaybackState.Idle)
                            stcStatus.ControlName = "MODE" : stcStatus.Text = "FEC"
                            queTNCStatus.Enqueue(stcStatus)
                            objV4Port.SendCommand("FAULT Abort...  Outbound buffer purged.")
                        End If
                    End If
                    ' This fires once the last good decode is older than V4CB.ARQTimeout seconds.
                    ' With a 60 s timeout, a session whose last decode was 61 s ago is dropped
                    ' here, losing all pending outbound data.
                    If (V4Session.Connected Or V4Session.Calling) And Now.Subtract(V4Session.LastGoodDecode).TotalSeconds > V4CB.ARQTimeout Then ' We timeout out while waiting for and ACK/NAK
                        quePendingOB.Clear()
                        bytOB = New Byte() {}
                        objV4Protocol.SetARQState(V4Globals.ARQState.IRSWaitLeader)
                        If V4Session.SNCounts > 0 And V4CB.Mode = "ARQ" Then
                            objV4Port.SendCommand("AVGSN " & Format(V4Session.SNSum / V4Session.SNCounts, "##0.0"))
                        End If
                        objV4Port.SendCommand("DISCONNECTED ARQ Timeout ... Outbound buffer purged.")
                        objPlayback = Nothing
                        Call RepeatStop()

                        If V4CB.V4DebugLog Then
                            LogStats()
                        End If
                        WriteDebug("ClearSession 7")
                        ClearSession()
                        objV4Protocol.SetARQState(V4Globals.ARQState.IRSWaitLeader)
                        stcStatus.ControlName = "MODE" : stcStatus.Text = "ARQ"
                        queTNCStatus.Enqueue(stcStatus)
                    End If
                    ' After a disconnect request has been received, the session is torn down as
                    ' soon as the playback that answered it has finished.
                    If blnDisConReqRcvd Then ' We timeout after our DISSCONNECTED message
                        bytOB = New Byte() {}
                        objV4Protocol.SetARQState(V4Globals.ARQState.IRSWaitLeader)
                        If V4Session.SNCounts > 0 And V4CB.Mode = "ARQ" Then
                            objV4Port.SendCommand("AVGSN " & Format(V4Session.SNSum / V4Session.SNCounts, "##0.0"))
                        End If
                        objV4Port.SendCommand("DISCONNECTED ... Outbound buffer purged.")
                        objPlayback = Nothing
                        Call RepeatStop()
                        If V4CB.V4DebugLog Then
                            LogStats()
                        End If
                        WriteDebug("ClearSession 10")
                        quePendingOB.Clear()
                        bytOB = New Byte() {}
                        ClearSession()
                        objV4Protocol.SetARQState(V4Globals.ARQState.IRSWaitLeader)
                        stcStatus.ControlName = "MODE" : stcStatus.Text = "ARQ"
                        queTNCStatus.Enqueue(stcStatus)
                    End If
                    ' The end of a sent ARQ data frame is followed by waiting for the other
                    ' station's reply. tmrRepeat is armed to resend if needed, using intARQSpacing
                    ' normally or the IDL-cycle gap when the last wave name contains "IDL".
                    If enmARQState = V4Globals.ARQState.TransmitARQ Then 'Give other station time to complete the end of transmit envelope - only for ARQ then.  FEC full duplex service
                        If V4CB.V4DebugLog Then WriteDebug("[tmrPoll.Tick Set ARQ state to ISSWaitLeader")
                        objV4Protocol.SetARQState(V4Globals.ARQState.ISSWaitLeader)
                        If strLastWav.IndexOf("IDL") = -1 Then
                            tmrRepeat.Interval = intARQSpacing
                        Else
                            ' Worked case: with intLeaderLength 10, 21.333 * 18 = 383.994 and CInt
                            ' gives 384, so an intIDLCycle of 1000 would set a 616 ms interval. A
                            ' long leader or a short cycle could make this zero or negative, which
                            ' is not guarded here.
                            tmrRepeat.Interval = intIDLCycle - CInt(21.333 * (intLeaderLength + 8))
                        End If
                        If V4CB.V4DebugLog Then WriteDebug("Start Repeat Timer 1  Interval:" & tmrRepeat.Interval.ToString())
                        tmrRepeat.Start()
                    End If
                    ' After an ACK has been sent, the station goes back to waiting for the next
                    ' frame. Only during an IRS-to-ISS changeover is the repeat timer started,
                    ' with the same IDL-cycle gap as above.
                    If enmARQState = V4Globals.ARQState.TransmitACK Then
                        objV4Protocol.SetARQState(V4Globals.ARQState.IRSWaitLeader)
                        If blnIRStoISS Then
                            tmrRepeat.Interval = intIDLCycle - CInt(21.333 * (intLeaderLength + 8))
                            tmrRepeat.Start() ' Leave IRS early to switch over to ISS after some idl time
                        End If
                    End If
                    ' In FEC, successive frames are chained one playback at a time. Each finished
                    ' frame pulls the next chunk from the pending queue, encodes it to V4Test.wav
                    ' and schedules its start intFECSpacing ms from now. The start itself happens
                    ' in the delayed-start branch of the no-playback path, which runs only once
                    ' objPlayback is Nothing.
                    If enmXmtState = V4Globals.PlaybackState.TransmitFEC Then
                        DequeueOutboundPending()
                        ' blnStartWaveStreamAfterDelay keeps a frame that is already scheduled
                        ' from being encoded twice.
                        If bytOB.Length > 0 And Not blnStartWaveStreamAfterDelay Then
                            bytSymbols = objEncoder.EncodeOBqueueToSymbols()
                            objV4Port.SendData(bytOBFrameInProcess)
                            objV4Mod.Mod1Car4FSK47B(strWavDirectory & "\V4Test.wav", bytSymbols)
                            dttStartPlaySoundStream = Now.AddMilliseconds(intFECSpacing)
                            blnStartWaveStreamAfterDelay = True
                        ElseIf bytOB.Length = 0 Then
                            ' Send a buffer test when no more input is ready.
                            objPlayback = Nothing
                            objV4Protocol.SetPlaybackState(V4Globals.PlaybackState.Idle)
                            ' This blocks the UI thread for half a second each time the FEC queue
                            ' runs dry.
                            System.Threading.Thread.Sleep(500)
                            ' A negative intLoopCount counts down remaining loopback test frames.
                            ' Starting from -3, the next two dry ticks each queue the test
                            ' sentence (at -2 and -1), and the third (at 0) reports statistics. A
                            ' positive count matches neither branch.
                            intLoopCount += 1
                            If intLoopCount < 0 Then
                                Call DataToSend(V4Globals.GetBytes("The quick brown fox jumped over the lazy dog's back." & vbCrLf))
                                DequeueOutboundPending()
                            ElseIf intLoopCount = 0 Then
                                Debug.WriteLine("Stats: Frames Sent = " & V4Session.FramesSent.ToString)
                                Debug.WriteLine("Stats: Leaders Det = " & V4Session.LeadersDetected.ToString)
                                Debug.WriteLine("Stats: Accumlated Frame Adjust = " & V4Session.AccumlatedFrameAdjust.ToString)
                                Debug.WriteLine("Stats: FEC  = " & V4Session.FECSyncs.ToString)
                                Debug.WriteLine("Stats: ACKs = " & V4Session.ACKs.ToString)
                                Debug.WriteLine("Stats: NAKs = " & V4Session.NAKs.ToString)
                                Debug.WriteLine("Stats: IDLs = " & V4Session.IDLs.ToString)
                                Debug.WriteLine("Stats: Sync Fails = " & V4Session.SyncFails.ToString)
                                Debug.WriteLine("Stats: Good CRCs = " & V4Session.GoodCRCs.ToString)
                                Debug.WriteLine("Stats: Failed CRCs = " & V4Session.FailedCRCs.ToString)
                                Debug.WriteLine("Stats: Avg Score = " & Format(V4Session.ScoreSum / V4Session.SNCounts, "##0.0"))
                                Debug.WriteLine("Stats: Avg S/N = " & Format(V4Session.SNSum / V4Session.SNCounts, "##0.0"))
                                If V4CB.V4DebugLog Then
                                    WriteDebug("********* Loop back Test Stats *******************")
                                    WriteDebug("   Frames Sent = " & V4Session.FramesSent.ToString)
                                    WriteDebug("   Leaders Det = " & V4Session.LeadersDetected.ToString)
                                    WriteDebug("   Accumlated Frame Adjust = " & V4Session.AccumlatedFrameAdjust.ToString)
                                    WriteDebug("   FEC  = " & V4Session.FECSyncs.ToString)
                                    WriteDebug("   ACKs = " & V4Session.ACKs.ToString)
                                    WriteDebug("   NAKs = " & V4Session.NAKs.ToString)
                                    WriteDebug("   IDLs = " & V4Session.IDLs.ToString)
                                    WriteDebug("   Sync Fails = " & V4Session.SyncFails.ToString)
                                    WriteDebug("   Good CRCs = " & V4Session.GoodCRCs.ToString)
                                    WriteDebug("   Failed CRCs = " & V4Session.FailedCRCs.ToString)
                                End If
                                ' The test is closed out by resetting the counter, re-enabling the
                                ' Test menu and restoring the full-duplex flag and the mode saved
                                ' before the test began.
                                intLoopCount = 0
                                TestToolStripMenuItem.Enabled = True
                                V4CB.FECFullDuplex = blnSaveFullDuplex
                                ChangeV4Mode(strModePriorToTest)
                            End If
                        End If
                    End If
                End If
            Else
                ' This abort runs when nothing is playing, so buffers and the session are cleared
                ' immediately instead of waiting for audio to end. ClearOBQueue also runs here, so
                ' queued data is discarded on both paths.
                If blnAborting Then
                    quePendingOB.Clear()
                    bytOB = New Byte() {}
                    If V4CB.V4DebugLog Then WriteDebug("ABORT ... Outbound buffer purged.")
                    objV4Protocol.SetARQState(V4Globals.ARQState.IRSWaitLeader)
                    WriteDebug("ClearSession 1")
                    If V4Session.SNCounts > 0 And V4CB.Mode = "ARQ" Then
                        objV4Port.SendCommand("AVGSN " & Format(V4Session.SNSum / V4Session.SNCounts, "##0.0"))
                    End If
                    ClearSession()
                    ClearOBQueue()
                    blnAborting = False
                    ' In ARQ mode, ClearSession runs a second time after the repeat timer is
                    ' stopped. The resulting MODE and empty PTTLatency entries restore the
                    ' disconnected display and hide the latency box.
                    If V4CB.Mode = "ARQ" Then
                        objV4Port.SendCommand("DISCONNECTED Abort... Outbound buffer purged.")
                        RepeatStop()
                        objV4Protocol.SetARQState(V4Globals.ARQState.IRSWaitLeader)
                        If V4CB.V4DebugLog Then
                            LogStats()
                        End If
                        WriteDebug("ClearSession 9")
                        ClearSession()
                        stcStatus.ControlName = "MODE" : stcStatus.Text = "ARQ"
                        queTNCStatus.Enqueue(stcStatus)
                        stcStatus.ControlName = "PTTLatency"
                        stcStatus.Text = ""
                        queTNCStatus.Enqueue(stcStatus)
                    Else
                        objV4Port.SendCommand("FAULT Abort... Outbound buffer purged.")
                        If V4CB.FECFullDuplex = True Then
                            lblMode.Text = "V4 Mode: FEC FD"
                        Else
                            lblMode.Text = "V4 Mode: FEC"
                        End If
                        objV4Protocol.SetCaptureState(V4Globals.CaptureState.WaitLeader)
                        objV4Protocol.SetPlaybackState(V4Globals.PlaybackState.Idle)
                        stcStatus.ControlName = "MODE" : stcStatus.Text = "FEC"
                        queTNCStatus.Enqueue(stcStatus)
                    End If
                Else
                    ' This is the idle-time form of the ARQ timeout. It catches a call or link
                    ' that stalls when no audio is in progress. The else-if chain below lets only
                    ' the first matching condition act on a given tick.
                    If (V4Session.Connected Or V4Session.Calling) And Now.Subtract(V4Session.LastGoodDecode).TotalSeconds > V4CB.ARQTimeout Then ' We timeout out calling so reset the program
                        Call RepeatStop()
                        ClearOBQueue()
                        objV4Protocol.SetARQState(V4Globals.ARQState.IRSWaitLeader)
                        If V4Session.SNCounts > 0 And V4CB.Mode = "ARQ" Then
                            objV4Port.SendCommand("AVGSN " & Format(V4Session.SNSum / V4Session.SNCounts, "##0.0"))
                        End If
                        objV4Port.SendCommand("DISCONNECTED ARQ Timeout... Outbound buffer purged.")
                        objPlayback = Nothing
                        If V4CB.V4DebugLog Then
                            LogStats()
                        End If
                        WriteDebug("ClearSession 3")
                        ClearSession()
                        stcStatus.ControlName = "MODE" : stcStatus.Text = "ARQ"
                        queTNCStatus.Enqueue(stcStatus)
                    ElseIf blnRequestCWID Then ' This is done separately because the transmitter may be busy computing data
                        mnuSendCWID.Enabled = False
                        objV4Protocol.SendCWID("de " & V4CB.MyCall)
                        blnRequestCWID = False
                    ElseIf V4CB.Mode = "ARQ" And enmARQState = V4Globals.ARQState.TransmitARQ And V4Session.LastFrameACKed Then 'Keep the party moving by playing repeats without daley
                        DequeueOutboundPending()
                        If bytOB.Length > 0 Then
                            bytSymbols = objEncoder.EncodeOBqueueToSymbols()
                            ' Once the disconnect frame has been encoded, it is marked as sent and
                            ' shown in lblXmtFrame.
                            If blnDisConFrameQueued Then
                                blnDisConFrameSent = True ' This is now on the air.
                                If V4CB.V4DebugLog Then WriteDebug("[tmrPoll.Tick] Queue Disconnect request frame.")
                                stcStatus.ControlName = "lblXmtFrame" : stcStatus.Text = "ARQ DISCON REQ" : stcStatus.BackColor = Color.Khaki
                                queTNCStatus.Enqueue(stcStatus)
                            End If
                            objV4Mod.Mod1Car4FSK47B(strWavDirectory & "\V4Test.wav", bytSymbols)
                        Else
                            objV4Mod.Mod1Car4FSKAckNakIDL(strWavDirectory & "\V4IDL.wav", False, True, V4Session.SessionID)
                        End If
                        ' Clearing the ACK flag makes this branch build one frame per received
                        ' ACK. Playback is deferred by intMinRtoTDelay ms through the
                        ' delayed-start branch.
                        V4Session.LastFrameACKed = False
                        dttStartPlaySoundStream = Now.AddMilliseconds(intMinRtoTDelay) ' Wait a little so sound frames don't slam into each other
                        blnStartWaveStreamAfterDelay = True
                    ElseIf blnStartWaveStreamAfterDelay And Now.Subtract(dttStartPlaySoundStream).TotalMilliseconds > 0 Then
                        If Not PlaySoundStream() Then
                            Exception("[tmrPoll.Tick] PlaySoundStream failure after delay")
                        End If
                    ElseIf blnDisConFrameACKed And Now.Subtract(dttDisconnecACKRcvd).TotalSeconds > 7 Then ' Time to send the command to the controlling appplication
                        If V4CB.V4DebugLog Then WriteDebug("[tmrPoll.Tick] Send delayed DISCONNECTED command.")
                        If V4Session.SNCounts > 0 And V4CB.Mode = "ARQ" Then
                            objV4Port.SendCommand("AVGSN " & Format(V4Session.SNSum / V4Session.SNCounts, "##0.0"))
                        End If
                        objV4Port.SendCommand("DISCONNECTED ... Outbound buffer purged.")
                        blnDisConFrameACKed = False
                    ElseIf (V4CB.Mode = "FEC" Or V4Session.Calling) Then ' Handle input from application in FEC mode
                        DequeueOutboundPending()
                        If bytOB.Length > 0 Then
                            ' New transmissions start only when the channel is idle on our side.
                            ' In ARQ, that means calling, unconnected and waiting for a leader. In
                            ' FEC, both capture and playback must be idle. Otherwise, the dequeued
                            ' data waits in bytOB for a later tick.
                            If (V4CB.Mode = "ARQ" And enmARQState = V4Globals.ARQState.IRSWaitLeader And Not V4Session.Connected) _
                               Or (V4CB.Mode = "FEC" And enmRcvState = V4Globals.CaptureState.WaitLeader And enmXmtState = V4Globals.PlaybackState.Idle) Then

                                ' Auto ID places "MyCall: " in front of the outbound bytes, for
                                ' FEC only, not for an ARQ call. With MyCall "ABC", the 5-byte
                                ' prefix plus a 10-byte bytOB produces a 15-byte array with the
                                ' data copied from index 5. The swap is made while holding
                                ' objbytOBLock, so code locking the same object never sees bytOB
                                ' half-replaced.
                                If V4CB.AutoID And Not V4Session.Calling Then
                                    SyncLock objbytOBLock
                                        If V4CB.V4DebugLog Then WriteDebug("Auto ID: " & V4CB.MyCall)
                                        bytNewOB = V4Globals.GetBytes(V4CB.MyCall & ": ")
                                        intStart = bytNewOB.Length
                                        ReDim Preserve bytNewOB(bytNewOB.Length + bytOB.Length - 1)
                                        Array.Copy(bytOB, 0, bytNewOB, intStart, bytOB.Length)
                                        bytOB = bytNewOB
                                    End SyncLock
                                End If
                                bytSymbols = objEncoder.EncodeOBqueueToSymbols()
                                objV4Mod.Mod1Car4FSK47B(strWavDirectory & "\V4Test.wav", bytSymbols)
                                ' FEC marks playback as TransmitFEC, which the end-of-playback
                                ' path uses to chain the next frame. It also echoes the frame to
                                ' the host. ARQ instead enters TransmitARQ, so the end of playback
                                ' arms the repeat timer.
                                If V4CB.Mode = "FEC" Then
                                    objV4Protocol.SetPlaybackState(V4Globals.PlaybackState.TransmitFEC)
                                    objV4Port.SendData(bytOBFrameInProcess)
                                Else
                                    objV4Protocol.SetARQState(V4Globals.ARQState.TransmitARQ, "tmrPoll.Tick1")
                                End If
                                If Not PlaySoundStream() _
                                Then Exception("[tmrPoll.Tick] PlaySoundStream failure: FEC or unconnected ARQ")
                            End If
                        End If
                    End If
                End If
            End If

            ' The status work below runs on every second tick only. A count of 1 exits here, and a
            ' count of 2 continues and resets to 0, so the status work runs at half the poll rate.
            intPollTickCount += 1
            'Update status only on even ticks
            If intPollTickCount Mod 2 <> 0 Then
                tmrPoll.Enabled = Not blnClosing
                Exit Sub
            End If
            intPollTickCount = 0

            ' This is the capture watchdog. Success and failure both push dttLastSoundCardCapture
            ' 20 s into the future, so the next check can fire only after about 23 s. Setting it
            ' at T gives a first fire once Now passes T+23 s.
            If Now.Subtract(dttLastSoundCardCapture).TotalMilliseconds > 3000 And blnEnableCaptureRestart Then ' We have not received any sound card input in the last 3 seconds
                Exception("[V4Interface, tmrPoll Tick] Sound card data capture failure.")
                If V4CB.V4DebugLog Then WriteDebug("[WMInterface] Sound card data capture failure.")
                If RestartCaptureDevice() Then '  Device is dead, restart it using last saved value or the default system device
                    dttLastSoundCardCapture = Now.AddSeconds(20)
                    lblCapture.BackColor = Color.LightGreen
                    Exception("[V4Interface, tmrPoll Tick] Capture device Restart Successful.")
                    If V4CB.V4DebugLog Then WriteDebug("[WMInterface, tmrPoll Tick] Capture device Restart Successful.")

                Else
                    dttLastSoundCardCapture = Now.AddSeconds(20)
                    ' Once restarting the capture device fails, capture is marked as stopped, so
                    ' the status block below shows the capture label in salmon and the receive
                    ' level at zero until data arrives again.
                    blnSCCapturing = False
                    Exception("[V4Interface, tmrPoll Tick] Failure to restart sound card...Retry restart in 20 seconds.")
                    If V4CB.V4DebugLog Then WriteDebug("[WMInterface, tmrPoll Tick] Failure to restart sound card...Send FAULT to Application.")
                    objV4Port.SendCommand("FAULT Failure to Restart Sound card")
                End If
            End If

            'Update status
            If blnSCCapturing Then
                If lblCapture.BackColor <> Color.LightGreen Then
                    lblCapture.BackColor = Color.LightGreen
                End If
            Else
                prgReceiveLevel.Value = 0
                lblCapture.BackColor = Color.LightSalmon
            End If

            ' Every queued Status is applied here on the UI thread, in the order it was queued. If
            ' one entry throws, the error is logged and draining stops, leaving the remaining
            ' entries for the next even tick.
            While queTNCStatus.Count > 0
                Try
                    stcStatus = queTNCStatus.Dequeue
                    Select Case stcStatus.ControlName
                        Case "V4_TNC.CLOSE"
                            ' The window position is saved only while the form is visible, and
                            ' each coordinate only if it is non-negative.
                            If Me.Visible Then
                                If Me.Top >= 0 Then objINIFile.WriteInteger("V4 TNC Form", "Top", Me.Top)
                                If Me.Left >= 0 Then objINIFile.WriteInteger("V4 TNC Form", "Left", Me.Left)
                            End If
                            If blnIsRegistered = False Then
                                objINIFile.WriteInteger("V4 TNC Form", "SC Cal offset", 314972 - intARQConnectionsMade)
                            Else
                                objINIFile.WriteInteger("V4 TNC Form", "SC Cal offset", 425814) ' value will change as software development is completed
                            End If
                            objINIFile.WriteInteger("V4 TNC Form", "Squelch", V4CB.Squelch)
                            objINIFile.WriteString("V4 TNC Form", "Filter", V4CB.UseFilter.ToString)
                            Me.Close()

                        Case "prgReceiveLevel"
                            prgReceiveLevel.Value = stcStatus.Value

                        ' In ARQ mode, each capture-state update also refreshes the playback label
                        ' to show the station's role. The IRS>ISS changeover label overrides IRS
                        ' or ISS.
                        Case "lblCaptureState"
                            lblCaptureState.BackColor = stcStatus.BackColor
                            lblCaptureState.Text = stcStatus.Text
                            If V4CB.Mode = "ARQ" Then
                                Select Case enmARQState
                                    Case V4Globals.ARQState.IRSWaitLeader, V4Globals.ARQState.IRSSync
                                        lblPlaybackState.Text = "IRS"
                                        lblPlaybackState.BackColor = Color.LightGreen
                                    Case V4Globals.ARQState.ISSWaitLeader, V4Globals.ARQState.ISSSync
                                        lblPlaybackState.Text = "ISS"
                                        lblPlaybackState.BackColor = Color.LightSalmon
                                End Select
                                If blnIRStoISS Then
                                    lblPlaybackState.Text = "IRS>ISS"
                                    lblPlaybackState.BackColor = Color.Khaki
                                End If
                            End If

                        Case "lblPlaybackState"
                            lblPlaybackState.BackColor = stcStatus.BackColor
                            lblPlaybackState.Text = stcStatus.Text

                        Case "lblRcvFrame"
                            lblRcvFrame.BackColor = stcStatus.BackColor
                            lblRcvFrame.Text = stcStatus.Text
                            dttLastRCVFrameDisplay = Now
                            blnRcvFrameBlanked = False

                        Case "lblXmtFrame"
                            lblXmtFrame.BackColor = stcStatus.BackColor
                            lblXmtFrame.Text = stcStatus.Text

                        Case "lblOffset"
                            lblOffset.Text = stcStatus.Text

                        ' Only numeric text updates the throughput value. Option Strict Off lets
                        ' the string convert to Integer implicitly, and non-numeric text leaves
                        ' the previous value in place.
                        Case "lblTCP"
                            lblTCP.BackColor = stcStatus.BackColor

                            If IsNumeric(stcStatus.Text) Then
                                intOneMinuteThroughput = stcStatus.Text
                            End If

                        Case "lblBusy"
                            lblBusy.Text = stcStatus.Text
                            lblBusy.BackColor = stcStatus.BackColor

                        ' An empty Text hides the latency box. BackColor is applied only when the
                        ' box is shown.
                        Case "PTTLatency"
                            txtPTTLatency.Text = stcStatus.Text
                            txtPTTLatency.Visible = (stcStatus.Text <> "")
                            If txtPTTLatency.Visible Then txtPTTLatency.BackColor = stcStatus.BackColor

                        Case "Constellation"
                            DisplayConstellation()

                        Case "Squelch"
                            ' Both the spinner and V4CB.Squelch are set from the same Value. A
                            ' value outside nudSquelch's range throws, and the inner Catch then
                            ' handles it.
                            nudSquelch.Value = stcStatus.Value
                            V4CB.Squelch = stcStatus.Value

                        Case "lblScore"
                            lblScore.Text = stcStatus.Text

                        Case "lblDisplay"
                            lblDisplay.Text = stcStatus.Text

                        Case "MODE"
                            ' Only the first three characters choose the layout, so "FEC FD" falls
                            ' under "FEC" while the full text still appears in lblMode. Text
                            ' shorter than three characters throws and ends this drain.
                            Select Case stcStatus.Text.Substring(0, 3)

                                Case "FEC"
                                    lblMode.Text = "V4 Mode: " & stcStatus.Text
                                    lblState.Text = "Capture:"
                                    lblPlayback.Visible = True
                                    lblPlaybackState.Visible = True
                                    lblXmt.Visible = True
                                    lblXmtFrame.Visible = True
                                Case "ARQ"
                                    If V4Session.Connected Then
                                        lblMode.Text = "ARQ Connected " & V4Session.ConnectedCall
                                    Else
                                        ' Whenever a MODE "ARQ" entry arrives without a
                                        ' connection, the outbound queue is emptied.
                                        lblMode.Text = "V4 Mode: ARQ (Disconnected)"
                                        ClearOBQueue()
                                    End If

                                    lblState.Text = "ARQ State:"
                                    lblPlayback.Visible = False
                                    lblPlaybackState.Visible = True
                                    lblXmt.Visible = True
                                    lblXmtFrame.Visible = True
                            End Select

                        ' The host receives the part after the first colon, trimmed. For example,
                        ' "Queue: 120" gives "BUFFER 120". Text with no colon is sent whole,
                        ' because IndexOf returns -1 and Substring(0) keeps everything.
                        Case "txtOBQueue"
                            txtOBQueue.Text = stcStatus.Text
                            objV4Port.SendCommand("BUFFER " & stcStatus.Text.Substring(1 + stcStatus.Text.IndexOf(":")).Trim)
                        Case Else

                    End Select
                Catch
                    Exception("[V4Interface, tmrPoll.Tick] queTNCStatus Err: " & Err.Description)
                    Exit While
                End Try
            End While

            ' Blank the Receive Frame after a few seconds
            If Now.Subtract(dttLastRCVFrameDisplay).TotalMilliseconds > 3000 And Not blnRcvFrameBlanked Then
                ' This blanking happens once per displayed frame: the lblRcvFrame case resets
                ' blnRcvFrameBlanked and the timestamp whenever a new frame is shown.
                lblRcvFrame.BackColor = SystemColors.Control
                lblRcvFrame.Text = ""
                blnRcvFrameBlanked = True
            End If

        Catch exc As Exception
            ' Any unexpected error in the tick is logged and does not stop polling, because the
            ' timer is still re-enabled below.
            Exception("[V4Interface.tmrPollTick]1 : " & exc.ToString)
        End Try

        ' Polling resumes unless the form is closing.
        tmrPoll.Enabled = Not blnClosing
    End Sub


End Class
