' Turns captured audio into V4 frames and drives the FEC and ARQ link states held in V4Globals.
' ProcessNewCapturedData copies each batch into an 8192-sample ring buffer and runs a stepped
' leader search. Once ThreshDetect sees two correlations in a row above the squelch, it hands each
' whole 1024-sample symbol to ProcessSymbol. ProcessSymbol matches a rolling I/Q history against
' four session-specific sync patterns to classify the frame as FEC, ACK, NAK or IDL, then collects
' symbols for a Viterbi decode that ProcessFECFrame or ProcessARQFrame checks by CRC8. The
' handlers change the capture and ARQ states through SetCaptureState and SetARQState, which post
' display updates to V4Globals.queTNCStatus. Replies are scheduled by setting
' dttStartPlaySoundStream before raising blnStartWaveStreamAfterDelay.
Imports System.Timers
''' <summary>
''' The only constructor takes a V4Interface, so objInterface is set before any method can reach the
''' playback, repeat-stop or constellation calls that go through it.
''' </summary>
Public Class V4Protocol
    Dim strSCControl, strPTTSignals, strTrace As String
    Private strLastConnectionSessionID As String
    Private strLastConnectedCallsign As String

    Dim intSamplePtr As Integer = 0, intFrameType As Integer = 0, intMaxIQPtr, intOutputLevel, intTCPport As Integer
    Private intLastVerifiedACK As Integer
    Dim intPeakSamplesToProcess As Integer = 0
    ''' <summary>
    ''' intLastScore holds the score of the most recent frame decode and weights the MEMARQ combine
    ''' in ProcessARQFrame. intMEMARQScore set to -1 marks that no averaged symbols are stored.
    ''' intSymbolsProcessed grows by 2 per ThreshDetect call and is cleared when a wait-leader or
    ''' FrameSync state is entered.
    ''' </summary>
    Private intLastScore, intMEMARQScore, intSymbolsProcessed As Integer
    Private intPtrTracker As Integer
    ''' <summary>
    ''' Start of the next leader-correlation window in dblSamplesInProcess. While symbols are
    ''' decoded, it is pulled along to the symbol pointer, so the search resumes just past the last
    ''' symbol handled.
    ''' </summary>
    Private intPtrLeaderSearch As Integer
    ''' <summary>
    ''' Write position for the next captured sample. It is the end point for both the "samples left
    ''' to search" and the "symbols available" counts.
    ''' </summary>
    Private intPtrNextSample As Integer
    ''' <summary>
    ''' Start of the next symbol to demodulate. It is passed into the leader search, copied into the
    ''' search pointer on detection, and advanced ByRef by ProcessSymbol by about 1024 samples per
    ''' symbol.
    ''' </summary>
    Private intPtrSymbol As Integer
    ''' <summary>
    ''' Symbols examined since sync began without a pattern match. Reaching intMaxSymbolLength in
    ''' ProcessSymbol abandons the sync. The setters of the wait-leader, sync and Receiving states
    ''' clear it.
    ''' </summary>
    Private intSymbolCounter As Integer
    ''' <summary>
    ''' Number of captured samples between the search pointer and the write pointer. The leader loop
    ''' runs only while at least 4096 remain.
    ''' </summary>
    Private intLeaderSamples As Integer

    ''' <summary>
    ''' dblPilotBin is the centre correlation bin. Its displayed offset is 46.875 * bin - 1500, so
    ''' bin 32 shows 0.0 Hz and bin 33 shows 46.9 Hz.
    ''' </summary>
    Dim dblCor As Double, dblLastNCOFreq As Double = 375, dblCorAvg As Double, dblPilotBin As Double = 32
    ''' <summary>
    ''' Distances from the most recent ProcessSymbol call. ProcessACKs and ProcessIDLs read
    ''' dblDistanceACK and dblDistanceIDL again to require a stronger match (below 0.75 of the
    ''' threshold) before turning the link over.
    ''' </summary>
    Dim dblDistanceFEC, dblDistanceACK, dblDistanceNAK, dblDistanceIDL As Double

    ''' <summary>
    ''' A sync pattern is accepted only when its distance is below its threshold. In ARQ it must
    ''' also be smaller than the other three distances. dblARQDistanceThreshold applies to the FEC
    ''' pattern when the station is connected and in IRSSync.
    ''' </summary>
    Private dblACKDistanceThreshold As Double = 240
    Private dblNAKDistanceThreshold As Double = 280
    Private dblIDLDistanceThreshold As Double = 240
    Private dblFECDistanceThreshold As Double = 250
    Private dblARQDistanceThreshold As Double = 280

    Private blnIDSent As Boolean = False
    ''' <summary>
    ''' Ring buffer of 8192 filtered samples shared by the leader search and the symbol decoder. A
    ''' symbol spans 1024 samples, and a leader test needs 4096 samples ahead of the search pointer.
    ''' </summary>
    Private dblSamplesInProcess(8191) As Double

    Private bytIQSymbols() As Byte = {}
    ''' <summary>
    ''' Running weighted average of the soft I/Q of ARQ frames that failed CRC. It is combined with
    ''' the next retry so the frame may decode even when neither copy passes alone.
    ''' </summary>
    Private bytMEMARQSymbols() As Byte = {}

    Private objDemodulate As New V4Demod
    Private WithEvents objEncodeDecode As New V4EncodeDecode
    ''' <summary>
    ''' Guards the rebuild of V4Globals.bytOB when ProcessIDLs prepends the station ID to the
    ''' outbound data.
    ''' </summary>
    Private objBytOBLock As New Object

    Dim WithEvents tmrCallback As System.Timers.Timer
    Dim objInterface As V4Interface
    Private objWave As New WaveTools

    ''' <summary>
    ''' Held by SetARQState so that comparing and writing V4Globals.enmARQState happen as one step
    ''' for callers on different threads.
    ''' </summary>
    Private objChangeStateLock As New Object
    Private Structure OBPackets
        Dim CarrierNum As Integer
        Dim PSN As Byte
        Dim Data() As Byte
        Dim ByteCnt As Byte
    End Structure
    Private cllOBPacketsInProcess As New Microsoft.VisualBasic.Collection
    Private cllOBPacketsQueued As New Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Raised whenever objEncodeDecode raises its own V4ReceivedData. The handler in this class
    ''' forwards the bytes to objV4Port.SendData.
    ''' </summary>
    Public Event V4ReceivedData(ByVal bytData() As Byte)

    ''' <summary>
    ''' Every call queues the data in V4Globals.quePendingOB. It is moved on to the outbound buffer
    ''' at once only in ARQ mode: in the receive-side states IRSSync, IRSWaitLeader, Receiving and
    ''' TransmitACK, or in the send-side states ISSSync, ISSWaitLeader and TransmitARQ as long as no
    ''' IDL was sent as ISS. In every other case it waits for a later DequeueOutboundPending.
    ''' </summary>
    Public Sub QueueOBData(ByVal bytData As Byte())

        V4Globals.quePendingOB.Enqueue(bytData)
        'Check to see if we have a reply to an IRS transmission pending...
        If V4Globals.V4CB.Mode = "ARQ" And (V4Globals.enmARQState = V4Globals.ARQState.IRSSync Or V4Globals.enmARQState = V4Globals.ARQState.IRSWaitLeader Or V4Globals.enmARQState = V4Globals.ARQState.Receiving Or V4Globals.enmARQState = V4Globals.ARQState.TransmitACK) Then
            V4Globals.DequeueOutboundPending()
        ElseIf V4Globals.V4CB.Mode = "ARQ" And (V4Globals.enmARQState = V4Globals.ARQState.ISSSync Or V4Globals.enmARQState = V4Globals.ARQState.ISSWaitLeader Or V4Globals.enmARQState = V4Globals.ARQState.TransmitARQ) And (Not V4Globals.blnIDLSentAsISS) Then
            V4Globals.DequeueOutboundPending()
        End If
    End Sub

    Private Sub OnV4ReceivedData(ByVal bytData() As Byte) Handles objEncodeDecode.V4ReceivedData
        RaiseEvent V4ReceivedData(bytData)
    End Sub
    ''' <summary>
    ''' Shows the ID in the PTTLatency status, labelled FSK when VOX is on, then builds and plays a
    ''' CW identification. Setting blnSendingCWID keeps the leader search from reporting BUSY
    ''' changes while it is set.
    ''' </summary>
    Public Sub SendCWID(ByVal strID As String)
        V4Globals.blnSendingCWID = True

        Dim objStatus As New V4Globals.Status
        objStatus.ControlName = "PTTLatency"
        objStatus.BackColor = Color.LightSalmon
        If V4Globals.V4CB.VOX Then
            objStatus.Text = "FSK CWID: " & strID

        Else
            objStatus.Text = "CWID: " & strID

        End If

        V4Globals.queTNCStatus.Enqueue(objStatus)

        ' Drops everything from the first hyphen, so "CALL-7" is keyed as "CALL". An ID with no
        ' hyphen is sent unchanged.
        If strID.IndexOf("-") <> -1 Then
            strID = strID.Substring(0, strID.IndexOf("-"))
        End If


        ' The wave is generated first and PlaySoundStream is called last. strLastWav holds the
        ' text that SetARQState shows as the transmitted frame.
        V4Globals.objV4Mod.CWID(strID)
        V4Globals.strLastWav = "CW ID: " & strID

        If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[SendCWID] " & objStatus.Text)

        objInterface.PlaySoundStream()
    End Sub
    ''' <summary>
    ''' Called once per capture batch. It optionally band-pass filters the batch, appends it to the
    ''' ring buffer, searches for a leader while a wait state is active, then demodulates as many
    ''' whole symbols as are buffered while a sync or receive state is active. Both phases can run
    ''' in one call when a leader is found partway through.
    ''' </summary>
    Public Sub ProcessNewCapturedData(ByRef dblSamples() As Double)

        Dim intSampleIndex As Integer
        Dim dblPostFiltered() As Double
        Dim intSamples As Integer
        ' BPF1500B returns a new filtered array. Without the filter the caller's array itself is
        ' read.
        If V4Globals.V4CB.UseFilter Then
            dblPostFiltered = objDemodulate.BPF1500B(dblSamples)
        Else
            dblPostFiltered = dblSamples
        End If

        intSamples = dblPostFiltered.Length

        'Always save the captured samples in the rotating buffer dblSamplesInProcess
        'Define a pointer intPtrLeaderSearch used to track our independent leader search process
        'Define  a pointer intPtrNextSample to point to the location of the next sample written to dblSamplesInProcess
        'Each of these pointers will rotate so that the end of dblSamplesInProcess is space IN+1 or 0.  Update pointers with  If IN >= dblSamplesInProcess.Length then IN=0


        For intSampleIndex = 0 To intSamples - 1
            ' Writes wrap at 8192. A batch larger than the room ahead of a pointer overwrites
            ' samples that pointer has not yet consumed.
            dblSamplesInProcess(intPtrNextSample) = dblPostFiltered(intSampleIndex)
            intPtrNextSample += 1
            If intPtrNextSample >= dblSamplesInProcess.Length Then intPtrNextSample = 0

        Next intSampleIndex

        ' Unsearched count with wraparound. With the write pointer at 100 and the search pointer
        ' at 8000 it is 8192 - 8000 + 100 = 292. When the two pointers are equal the else branch
        ' gives 8192, a full buffer.
        If intPtrNextSample > intPtrLeaderSearch Then
            intLeaderSamples = intPtrNextSample - intPtrLeaderSearch
        Else
            intLeaderSamples = dblSamplesInProcess.Length - intPtrLeaderSearch + intPtrNextSample
        End If


        ' Static locals persist across batches, so the busy edge detection compares against the
        ' intBusy value seen during the previous search step.
        Static intBusyLast As Integer = 0
        Static objLeaderStatus As New V4Globals.Status


        'Note the system's independent leader search continues even after a leader is detected.  Only if we are processing symbols 
        'using the last leader detected (running across the buffer) does the leader search stop.

        Try
            ' Searches when the mode is not ARQ and the capture state is WaitLeader, or when the
            ' ARQ state is either IRSWaitLeader or ISSWaitLeader.
            If Not V4Globals.V4CB.Mode = "ARQ" And (V4Globals.enmRcvState = V4Globals.CaptureState.WaitLeader) Or (V4Globals.enmARQState = V4Globals.ARQState.IRSWaitLeader Or V4Globals.enmARQState = V4Globals.ARQState.ISSWaitLeader) Then
                'Search for a Leader
                While intLeaderSamples >= 4096
                    ' Correlates a leader window starting at intPtrLeaderSearch around
                    ' dblPilotBin. A negative result tells ThreshDetect this position fails.
                    ' intPtrSymbol is what the search pointer jumps to when a leader is accepted.
                    dblCor = objDemodulate.SearchForAMLeader47B2(dblSamplesInProcess, intPtrLeaderSearch, dblPilotBin, intPtrSymbol)
                    'Is the channel Busy?

                    If intBusyLast = 0 And V4Globals.intBusy > 0 And Not (V4Globals.blnSendingCWID Or V4Globals.blnPTT) And Not (V4Globals.V4Session.Connected) Then
                        'transition from not busy to busy
                        V4Globals.objV4Port.SendCommand("BUSY TRUE")
                    ElseIf intBusyLast > 0 And V4Globals.intBusy = 0 And Not (V4Globals.blnSendingCWID Or V4Globals.blnPTT) And Not (V4Globals.V4Session.Connected) Then
                        'transition from busy to clear
                        V4Globals.objV4Port.SendCommand("BUSY FALSE")
                    End If
                    ' BUSY TRUE or BUSY FALSE goes to the host only on a change of intBusy between
                    ' zero and non-zero, and not while transmitting, sending CWID or connected.
                    ' Recording intBusy after every step keeps a change from being reported twice.
                    intBusyLast = V4Globals.intBusy

                    'Did we detect a Frame Sync?
                    If ThreshDetect(dblCor) Then
                        ' On a leader: show the frequency offset, count the leader, and move to
                        ' the matching sync state. In ARQ, ISSWaitLeader leads to ISSSync and
                        ' IRSWaitLeader to IRSSync.
                        Dim objStatus As V4Globals.Status
                        objStatus.ControlName = "lblOffset"
                        ' Example: a pilot bin of 31 shows 46.875 * 31 - 1500 = -46.9 Hz.
                        objStatus.Text = Format(46.875 * dblPilotBin - 1500, "##0.0") & " Hz"
                        V4Globals.queTNCStatus.Enqueue(objStatus)
                        V4Globals.V4Session.LeadersDetected += 1
                        If V4Globals.V4CB.Mode <> "ARQ" Then
                            SetCaptureState(V4Globals.CaptureState.FrameSync)
                        Else
                            If V4Globals.enmARQState = V4Globals.ARQState.ISSWaitLeader Then
                                SetARQState(V4Globals.ARQState.ISSSync, "")
                            ElseIf V4Globals.enmARQState = V4Globals.ARQState.IRSWaitLeader Then
                                SetARQState(V4Globals.ARQState.IRSSync, "")

                            End If
                        End If

                        ' Aligning the search pointer with the symbol start makes the symbol loop
                        ' below begin at the detected leader. It also keeps the search from
                        ' rescanning the same samples.
                        intPtrLeaderSearch = intPtrSymbol
                        Exit While 'Exit the leader search loop

                    Else
                        'No, advance the search
                        Dim dttDuration As TimeSpan = Now.Subtract(V4Globals.dttLastSyncDetected)
                        ' Steps 512 samples within 15 s of the last sync and 2048 otherwise. With
                        ' 6144 unsearched samples, a 512 step tests five positions in this call,
                        ' while a 2048 step tests only two before fewer than 4096 samples remain.
                        If dttDuration.TotalSeconds < 15 Then
                            intPtrLeaderSearch += 512
                        Else
                            intPtrLeaderSearch += 2048

                        End If


                        ' The step is less than the buffer length, so one subtraction is enough to
                        ' wrap.
                        If intPtrLeaderSearch >= dblSamplesInProcess.Length Then
                            intPtrLeaderSearch -= dblSamplesInProcess.Length
                        End If


                        If intPtrNextSample > intPtrLeaderSearch Then
                            intLeaderSamples = intPtrNextSample - intPtrLeaderSearch
                        Else
                            intLeaderSamples = dblSamplesInProcess.Length - intPtrLeaderSearch + intPtrNextSample
                        End If


                    End If

                End While
            End If

            ' Symbols are demodulated in FrameSync or Receiving outside ARQ, and in ISSSync,
            ' IRSSync or Receiving in ARQ.
            If Not V4Globals.V4CB.Mode = "ARQ" And (V4Globals.enmRcvState = V4Globals.CaptureState.FrameSync Or V4Globals.enmRcvState = V4Globals.CaptureState.Receiving) Or ((V4Globals.V4CB.Mode = "ARQ" And (V4Globals.enmARQState = V4Globals.ARQState.ISSSync Or V4Globals.enmARQState = V4Globals.ARQState.IRSSync Or V4Globals.enmARQState = V4Globals.ARQState.Receiving))) Then
                'A frame sync was detected.
                'Now, how many symbols should we process? We will want to process all the symbols that we can queue up. 
                Dim intSymbolsToProcess As Integer
                ' Whole symbols buffered ahead of the symbol pointer. With the symbol pointer at
                ' 7000 and the write pointer at 1000, (8192 - 7000 + 1000) / 1024 gives 2. Equal
                ' pointers give 0, unlike the leader count.
                If intPtrNextSample >= intPtrSymbol Then
                    intSymbolsToProcess = Math.Floor((intPtrNextSample - intPtrSymbol) / 1024)
                Else
                    intSymbolsToProcess = Math.Floor((dblSamplesInProcess.Length - intPtrSymbol + intPtrNextSample) / 1024)
                End If

                For intItrace = 1 To intSymbolsToProcess
                    ' A state change partway (an ACK, a finished frame) leaves the rest of the
                    ' batch to the leader search: it is no longer this frame's symbols.
                    If Not (Not V4Globals.V4CB.Mode = "ARQ" And (V4Globals.enmRcvState = V4Globals.CaptureState.FrameSync Or V4Globals.enmRcvState = V4Globals.CaptureState.Receiving) Or ((V4Globals.V4CB.Mode = "ARQ" And (V4Globals.enmARQState = V4Globals.ARQState.ISSSync Or V4Globals.enmARQState = V4Globals.ARQState.IRSSync Or V4Globals.enmARQState = V4Globals.ARQState.Receiving)))) Then Exit For
                    ' ProcessSymbol moves intPtrSymbol forward through its ByRef argument and may
                    ' change the capture or ARQ state, which the check at the top of the loop
                    ' reads again.
                    ProcessSymbol(dblSamplesInProcess, intPtrSymbol)
                    'Track our leader search to the last symbol processed in support of the
                    'process of not searching for a leader while we are processing symbols.

                    intPtrLeaderSearch = intPtrSymbol

                Next intItrace


            End If
        Catch ex As Exception
            ' Any exception ends this batch after the samples are already stored. Symbols not yet
            ' processed stay in the buffer for the next call.
            V4Logs.Exception("[ProcessNewCapturedData]: " & ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Demodulates one symbol at intPtr (a ring index). It picks the strongest of four bins, trims
    ''' the timing by up to 2 samples, and converts the result to soft I/Q. In a sync state it tests
    ''' the I/Q history against the sync patterns and dispatches on a match. Otherwise it stores the
    ''' symbol and decodes the frame when it is full. intPtr is advanced in place.
    ''' </summary>
    Private Sub ProcessSymbol(ByRef dblSamples() As Double, ByRef intPtr As Integer)

        ' An out-of-range pointer is logged and reset to 0, and the symbol is skipped.
        If intPtr < 0 Or intPtr >= dblSamples.Length Then
            V4Logs.Exception("[ProcessSymbol] intPtr:" & intPtr.ToString & "  Samples.length:" & dblSamples.Length.ToString)
            intPtr = 0
            Exit Sub
        End If

        Dim intMaxIQNdx As Integer
        Dim dblMaxCor As Double
        Dim dblLateData() As Double = {0, 0, 0, 0}
        Dim dblEarlyData() As Double = {0, 0, 0, 0}
        Dim dblOnTimeData() As Double = {0, 0, 0, 0}
        Dim intDataPtr As Integer
        Dim intTimingAdjust As Integer
        Dim dblLateCor, dblEarlyCor, dblNCOFreq As Double
        Dim bytI, bytQ As Byte
        ' How many symbols a sync state may run without a pattern match before it is abandoned.
        Dim intMaxSymbolLength As Integer = V4Globals.intBaseLeaderLength + V4Globals.intLeaderExtension + 10
        Dim strDetectedFrameType As String = ""

        Dim objStatus As New V4Globals.Status

        ' These statics carry frame totals across calls: distance, S/N, symbol count, timing
        ' adjust and an 8-symbol I/Q history. They persist between frames and are cleared only
        ' where the code resets them.
        Static intTotalFrameAdjust As Integer = 0
        Static strLastDetectID As String = ""
        ' 16 bytes hold 8 I/Q pairs. intDecodeIQPtr moves in steps of 2 and wraps to 0, so the
        ' newest pair overwrites the oldest.
        Static bytIQHistories(15) As Byte
        Static intDecodeIQPtr As Integer = 0
        Static dblTotalDistance, dblTotalSN As Double
        Static intTotalSN As Integer
        Static intMaxIQPtr As Integer

        ' Correlates bins pilot-1 through pilot+2. For pilot 32 that is bins 31, 32, 33 and 34.
        ' The largest value sets intMaxIQNdx. dblMaxCor starts at 0, so if no bin is positive
        ' index 0 is kept.
        For intDataPtr = 0 To 3
            'We start the first loop by processing the On-Time  samples that
            'should represent the +3dB point of the symbol transitions..
            'If we are off in our frequency a bit, pick up the maximum data

            dblOnTimeData(intDataPtr) = objDemodulate.SQCorrelateReal(dblSamples, intPtr, 1024, dblPilotBin + (intDataPtr - 1), dblNCOFreq)
            If dblOnTimeData(intDataPtr) > dblMaxCor Then
                dblMaxCor = dblOnTimeData(intDataPtr)
                intMaxIQNdx = intDataPtr

            End If

        Next intDataPtr
        'Now that we found the best pilot, perform early and late calculations in the max 
        'domain....
        If intPtr - 2 >= 0 Then
            ' Late test: the same bin, starting 2 samples before the on-time point.
            dblLateCor = objDemodulate.SQCorrelateReal(dblSamples, intPtr - 2, 1024, dblPilotBin + (intMaxIQNdx - 1), dblNCOFreq)
        Else

            ' Wraps a negative start. intPtr = 1 gives 1 - 2 + 8192 = 8191.
            dblLateCor = objDemodulate.SQCorrelateReal(dblSamples, intPtr - 2 + dblSamples.Length, 1024, dblPilotBin + (intMaxIQNdx - 1), dblNCOFreq)

        End If

        If intPtr + 2 < dblSamples.Length Then
            ' Early test: the same bin, starting 2 samples after the on-time point, wrapped at the
            ' end of the buffer.
            dblEarlyCor = objDemodulate.SQCorrelateReal(dblSamples, intPtr + 2, 1024, dblPilotBin + (intMaxIQNdx - 1), dblNCOFreq)
        Else
            dblEarlyCor = objDemodulate.SQCorrelateReal(dblSamples, intPtr + 2 - dblSamples.Length, 1024, dblPilotBin + (intMaxIQNdx - 1), dblNCOFreq)
        End If

        ' A shift is taken only when it beats both the on-time peak and the opposite shift. Its
        ' value then replaces the peak bin before the soft decision, and intTimingAdjust (-2 or
        ' +2) later moves the pointer.
        If dblLateCor > dblMaxCor And dblLateCor > dblEarlyCor Then
            intTimingAdjust = -2
            dblOnTimeData(intMaxIQNdx) = dblLateCor
        ElseIf dblEarlyCor > dblMaxCor And dblEarlyCor > dblLateCor Then
            intTimingAdjust = 2
            dblOnTimeData(intMaxIQNdx) = dblEarlyCor
        End If

        ' Converts the four bin values into the soft bytes bytI and bytQ used by both the sync
        ' test and the frame buffer.
        objDemodulate.FreqToSoftIQ(dblOnTimeData, bytI, bytQ)

        'Now compute an array of distances for each phase shift symbol...

        If (V4Globals.V4CB.Mode = "FEC" And V4Globals.enmRcvState = V4Globals.CaptureState.FrameSync) Or (V4Globals.V4CB.Mode = "ARQ" And (V4Globals.enmARQState = V4Globals.ARQState.ISSSync Or V4Globals.enmARQState = V4Globals.ARQState.IRSSync)) Then
            'If we get here, we have already detected the pilot and we are looking for a reversal..

            'Is this reversal data?
            intPtr += 1024
            ' Sync search moves exactly one symbol. The timing trim is applied only after a
            ' pattern match.
            If intPtr >= dblSamples.Length Then intPtr -= dblSamples.Length

            ' The first symbol of a sync attempt fills the history with 128 and starts it at slot
            ' 0, so stale pairs from an earlier attempt do not bias the match.
            If intSymbolCounter = 0 Then
                'Starting a new Preamble
                ResetIQHistory(bytIQHistories)
                intDecodeIQPtr = 0

            End If

            ' The newest pair is written at the decode pointer, and every pattern distance is
            ' measured from that slot.
            bytIQHistories(intDecodeIQPtr) = bytI 'Byte as I Data
            bytIQHistories(intDecodeIQPtr + 1) = bytQ 'Byte as Q Data

            ' Each reference is a fixed four-digit prefix followed by the current session ID, so
            ' the ACK, NAK and IDL patterns match only for this session. Smaller means closer.
            dblDistanceFEC = objDemodulate.ComputeIQHistoryRSSDistance(intDecodeIQPtr, bytIQHistories, "1302" & V4Globals.V4Session.SessionID)
            dblDistanceACK = objDemodulate.ComputeIQHistoryRSSDistance(intDecodeIQPtr, bytIQHistories, "0123" & V4Globals.V4Session.SessionID)
            dblDistanceNAK = objDemodulate.ComputeIQHistoryRSSDistance(intDecodeIQPtr, bytIQHistories, "2031" & V4Globals.V4Session.SessionID)
            dblDistanceIDL = objDemodulate.ComputeIQHistoryRSSDistance(intDecodeIQPtr, bytIQHistories, "3210" & V4Globals.V4Session.SessionID)

            ' In FEC mode, or whenever not connected, the FEC pattern needs only to be below its
            ' threshold. A match reallocates the frame buffer and restarts the symbol index.
            If (V4Globals.V4CB.Mode = "FEC" Or Not V4Globals.V4Session.Connected) And dblDistanceFEC < dblFECDistanceThreshold Then
                strDetectedFrameType = "FEC"
                V4Globals.V4Session.FECSyncs += 1
                ReDim bytIQSymbols((2 * V4Globals.intMaxSym47 + (3 * 6 + 1)))
                intMaxIQPtr = 0

            ElseIf V4Globals.V4CB.Mode = "ARQ" And (V4Globals.V4Session.Connected And V4Globals.enmARQState = V4Globals.ARQState.IRSSync) And dblDistanceFEC < dblARQDistanceThreshold And dblDistanceFEC < dblDistanceACK And dblDistanceFEC < dblDistanceNAK And dblDistanceFEC < dblDistanceIDL Then
                ' While connected and in IRSSync, the FEC pattern uses the ARQ threshold and must
                ' also beat the ACK, NAK and IDL distances.
                strDetectedFrameType = "FEC"
                V4Globals.V4Session.FECSyncs += 1
                ReDim bytIQSymbols((2 * V4Globals.intMaxSym47 + (3 * 6 + 1)))
                intMaxIQPtr = 0
            ElseIf V4Globals.V4CB.Mode = "ARQ" And (V4Globals.V4Session.Connected Or V4Globals.V4Session.Calling) And dblDistanceACK < dblACKDistanceThreshold And dblDistanceACK < dblDistanceFEC And dblDistanceACK < dblDistanceNAK And dblDistanceACK < dblDistanceIDL Then
                ' An ACK counts while connected or calling, needs a distance below 240, and must
                ' beat every other pattern.
                strDetectedFrameType = "ACK"
                V4Globals.V4Session.ACKs += 1
            ElseIf V4Globals.V4CB.Mode = "ARQ" And V4Globals.V4Session.Connected And dblDistanceNAK < dblNAKDistanceThreshold And dblDistanceNAK < dblDistanceFEC And dblDistanceNAK < dblDistanceACK And dblDistanceNAK < dblDistanceIDL Then
                ' A NAK counts only while connected, below 280, and closest of the four.
                strDetectedFrameType = "NAK"
                V4Globals.V4Session.NAKs += 1
            ElseIf V4Globals.V4CB.Mode = "ARQ" And V4Globals.V4Session.Connected And dblDistanceIDL < dblIDLDistanceThreshold And dblDistanceIDL < dblDistanceFEC And dblDistanceIDL < dblDistanceACK And dblDistanceIDL < dblDistanceNAK Then
                ' An IDL counts only while connected, below 240, and closest of the four.
                strDetectedFrameType = "IDL"
                V4Globals.V4Session.IDLs += 1
            Else
                ' No pattern matched. After intMaxSymbolLength misses, FEC returns to WaitLeader,
                ' ISSSync goes to TransmitARQ to send again, and IRSSync goes back to
                ' IRSWaitLeader.
                intSymbolCounter += 1
                If (intSymbolCounter >= intMaxSymbolLength) Then
                    intSymbolCounter = 0
                    V4Globals.V4Session.SyncFails += 1
                    If V4Globals.V4CB.Mode = "FEC" Then
                        SetCaptureState(V4Globals.CaptureState.WaitLeader)
                    Else
                        If V4Globals.enmARQState = V4Globals.ARQState.ISSSync Then
                            If V4Globals.V4CB.V4DebugLog = True Then V4Logs.WriteDebug("Sync Timeout; Symbol Cntr:" & (intMaxSymbolLength + 1).ToString)
                            SetARQState(V4Globals.ARQState.TransmitARQ, "ProcessSymbol1")
                        ElseIf V4Globals.enmARQState = V4Globals.ARQState.IRSSync Then
                            SetARQState(V4Globals.ARQState.IRSWaitLeader, "")
                        End If
                    End If
                End If
            End If

            ' dttLastSyncDetected sets the 15 s window that keeps the leader search at its fine
            ' 512-sample step.
            If strDetectedFrameType <> "" Then
                'A new frame is starting..Update the lead sync...
                V4Globals.dttLastSyncDetected = Now
                V4Globals.dblLastPilotBin = dblPilotBin
                Debug.WriteLine("[ProcessSymbol] Limited Ptr Adj:" & intTimingAdjust.ToString & " ID:" & V4Globals.V4Session.SessionID & "  FEC:" & Format(dblDistanceFEC, "000") & " ACK:" & Format(dblDistanceACK, "000") & " NAK:" & Format(dblDistanceNAK, "000") & " IDL:" & Format(dblDistanceIDL, "000"))
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessSymbol] Limited Ptr Adj:" & intTimingAdjust.ToString & " ID:" & V4Globals.V4Session.SessionID & "  FEC:" & Format(dblDistanceFEC, "000") & " ACK:" & Format(dblDistanceACK, "000") & " NAK:" & Format(dblDistanceNAK, "000") & " IDL:" & Format(dblDistanceIDL, "000"))

                'Update the sample pointer to reposition a limited sync...don't let is stray more than 2 milliseconds.
                intPtr += intTimingAdjust
                ' Applies the ±2-sample trim once per matched sync and wraps the result into the
                ' buffer.
                If intPtr < 0 Then
                    intPtr += dblSamples.Length
                ElseIf intPtr >= dblSamples.Length Then
                    intPtr -= dblSamples.Length
                End If
            Else
                'No sync detected with this symbol. Note that the pointer remains
                'unchanged from our searching loop...
                intDecodeIQPtr += 2
                ' No match: move to the next history slot and leave without touching the display
                ' or the state.
                If intDecodeIQPtr >= bytIQHistories.Length Then intDecodeIQPtr = 0
                Exit Sub
            End If
            ' Plots the sync symbol, flagged True to mark it as a sync point.
            objInterface.UpdateFrequencyConstellation(bytI, bytQ, 1, True)


            ' An FEC frame in FEC mode starts Receiving and clears the per-frame totals that the
            ' decode branch averages.
            If V4Globals.V4CB.Mode = "FEC" And strDetectedFrameType = "FEC" Then
                SetCaptureState(V4Globals.CaptureState.Receiving)
                dblTotalDistance = 0
                dblTotalSN = 0
                intTotalSN = 0
                intTotalFrameAdjust = 0
                strLastDetectID = ""

            ElseIf V4Globals.V4CB.Mode = "ARQ" And strDetectedFrameType = "FEC" Then
                dblTotalDistance = 0
                dblTotalSN = 0
                intTotalSN = 0
                intTotalFrameAdjust = 0
                strLastDetectID = ""
                ' In ARQ, an FEC-pattern frame heard as IRS is received. Heard while ISSSync, it
                ' sends the station back to TransmitARQ.
                If V4Globals.enmARQState = V4Globals.ARQState.IRSSync Then
                    SetARQState(V4Globals.ARQState.Receiving, "")
                ElseIf V4Globals.enmARQState = V4Globals.ARQState.ISSSync Then
                    SetARQState(V4Globals.ARQState.TransmitARQ, "ProcessSymbol2")
                End If
            ElseIf strDetectedFrameType = "ACK" Then
                ' ACK, NAK and IDL each leave the state change to their handler, which reads the
                ' distances kept in fields.
                ProcessACKs()

            ElseIf strDetectedFrameType = "NAK" Then
                ProcessNAKs()

            ElseIf strDetectedFrameType = "IDL" Then
                ProcessIDLs()
            Else
                'Undefined frame type.....must be a fluke...
                intSymbolCounter += 1
                If (intSymbolCounter >= intMaxSymbolLength) Then
                    intSymbolCounter = 0
                    V4Globals.V4Session.SyncFails += 1
                    If V4Globals.V4CB.Mode = "FEC" Then
                        SetCaptureState(V4Globals.CaptureState.WaitLeader)
                    ElseIf V4Globals.enmARQState = V4Globals.ARQState.ISSSync Then
                        SetARQState(V4Globals.ARQState.TransmitARQ, "ProcessSymbol3")
                    ElseIf V4Globals.enmARQState = V4Globals.ARQState.IRSSync Then
                        SetARQState(V4Globals.ARQState.IRSWaitLeader, "")
                    End If
                End If
            End If
        Else

            'If we get here, we are in the symbolic decode process..
            intPtr += 1024 + intTimingAdjust
            ' The trim is applied on every data symbol and summed for the frame log. A frame of n
            ' symbols can drift by at most 2n samples.
            intTotalFrameAdjust += intTimingAdjust
            If intPtr < 0 Then
                intPtr += dblSamples.Length
            ElseIf intPtr >= dblSamples.Length Then
                intPtr -= dblSamples.Length
            End If

            'Accumulate distance traveled this process..
            dblTotalDistance += ComputeEucluidianDistance(bytI, bytQ)
            ' Sums the per-symbol S/N for the frame average.
            dblTotalSN += ComputeSNdB(dblOnTimeData)
            intTotalSN += 1

            'Display the constellation of the last known good frame..
            objInterface.UpdateFrequencyConstellation(bytI, bytQ, 1, False)
            ' Symbol k goes to slots 2k (I) and 2k+1 (Q).
            bytIQSymbols(2 * intMaxIQPtr) = bytI
            bytIQSymbols(2 * intMaxIQPtr + 1) = bytQ
            intMaxIQPtr += 1
            ' A frame is complete after intMaxSym47 symbols. The Viterbi decoder is then given the
            ' whole buffer, including the zeroed slack after the filled slots.
            If intMaxIQPtr >= V4Globals.intMaxSym47 Then

                'Decode the Frame
                Dim bytDecodedSymbols As Byte()
                bytDecodedSymbols = objEncodeDecode.DecodeViterbiIQSymbols(bytIQSymbols)

                objStatus.ControlName = "lblScore"
                ' Averages: with a total distance of 400 over 20 symbols, the score is 100 - 2 *
                ' 400 / 20 = 60. Any result below 0 is clamped to 0.
                dblTotalSN /= intTotalSN
                intLastScore = Math.Max(0, CInt(100 - (2 * dblTotalDistance / intTotalSN)))
                V4Globals.V4Session.ScoreSum += intLastScore
                ' The S/N average is rounded to whole dB for display and for the session sums.
                Dim intSN As Integer = Math.Round(dblTotalSN)
                V4Globals.V4Session.SNSum += intSN
                V4Globals.V4Session.SNCounts += 1

                objStatus.Text = "Score:" & intLastScore.ToString.PadRight(5) & "S/N dB:" & intSN.ToString
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("Frame Decode: Score=" & intLastScore.ToString & "; S/N dB=" & intSN.ToString & ";  Accumulated Frame Adjust=" & intTotalFrameAdjust.ToString)
                Debug.WriteLine("Frame Decode: Score=" & intLastScore.ToString & "; S/N dB=" & intSN.ToString & ";  Accumulated Frame Adjust=" & intTotalFrameAdjust.ToString)
                V4Globals.V4Session.AccumlatedFrameAdjust += intTotalFrameAdjust
                V4Globals.queTNCStatus.Enqueue(objStatus)
                objStatus.ControlName = "Constellation"
                V4Globals.queTNCStatus.Enqueue(objStatus)

                ' FEC frames are always delivered and then return to WaitLeader. ARQ frames go
                ' through the MEMARQ, ACK and NAK logic. Both counters are reset so the next sync
                ' starts clean.
                If V4Globals.V4CB.Mode = "FEC" Then
                    ProcessFECFrame(bytDecodedSymbols)
                ElseIf (V4Globals.V4CB.Mode = "ARQ") Then
                    ProcessARQFrame(bytDecodedSymbols)
                End If
                intSymbolCounter = 0
                intMaxIQPtr = 0

            End If

        End If

    End Sub
    ''' <summary>
    ''' Handles an ACK pattern according to state. FEC mode returns to waiting. A caller in ISSSync
    ''' that is not targeting CQ completes the connection. A connected ISS marks its frame
    ''' acknowledged or finishes a disconnect. An IRS with a pending turnover and a strong ACK
    ''' becomes ISS. Any other IRSSync or ISSSync is logged and either waits again or transmits.
    ''' </summary>
    Private Sub ProcessACKs()
        Dim objStatus As New V4Globals.Status
        objStatus.ControlName = "lblRcvFrame"
        objStatus.Text = "V4ARQ ACK"
        objStatus.BackColor = Color.LightGreen
        V4Globals.queTNCStatus.Enqueue(objStatus)

        If V4Globals.V4CB.Mode = "FEC" Then
            SetCaptureState(V4Globals.CaptureState.WaitLeader)

        ElseIf V4Globals.V4Session.Calling And V4Globals.enmARQState = V4Globals.ARQState.ISSSync And Not V4Globals.V4Session.TargetCQ Then
            ' The round trip is measured once per session, from PTT release to this ACK. It is
            ' kept only if strictly between 200 and 2000 ms. 800 ms gives an ARQ spacing of 1300
            ' ms.
            If V4Globals.V4Session.RoundTripDelay = 0 Then
                Dim intMsec As Integer = Now.Subtract(V4Globals.dttPTTRelease).TotalMilliseconds
                If intMsec > 200 And intMsec < 2000 Then
                    V4Globals.V4Session.RoundTripDelay = intMsec
                    V4Globals.intARQSpacing = intMsec + 500
                    If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACSs]1 Round trip delay measurement: " & intMsec.ToString & " ms; ARQSpacing: " & V4Globals.intARQSpacing.ToString & " ms")
                Else
                    If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACSs]2 Out of range round trip delay measurement: " & intMsec.ToString & " ms")
                End If

            End If
            V4Globals.V4Session.LastGoodDecode = Now
            V4Globals.V4Session.Calling = False
            objStatus.ControlName = "PTTLatency"
            objStatus.Text = ""
            V4Globals.queTNCStatus.Enqueue(objStatus)

            ' Marks the session connected, tells the host, stops the repeat, loads pending
            ' outbound data and switches to TransmitARQ.
            V4Globals.V4Session.Connected = True
            V4Globals.objV4Port.SendCommand("CONNECTED " & V4Globals.V4Session.ConnectedCall)
            V4Globals.intARQConnectionsMade += 1
            objInterface.RepeatStop()

            V4Globals.DequeueOutboundPending()
            V4Globals.V4Session.LastFrameACKed = True
            objStatus.ControlName = "MODE"
            objStatus.Text = "ARQ"
            V4Globals.queTNCStatus.Enqueue(objStatus)
            SetARQState(V4Globals.ARQState.TransmitARQ, "ProcessACKs1")


        ElseIf V4Globals.enmARQState = V4Globals.ARQState.ISSSync And V4Globals.V4Session.Connected Then
            If V4Globals.V4Session.RoundTripDelay = 0 Then
                Dim intMsec As Integer = Now.Subtract(V4Globals.dttPTTRelease).TotalMilliseconds
                If intMsec > 200 And intMsec < 2000 Then
                    V4Globals.V4Session.RoundTripDelay = intMsec
                    V4Globals.intARQSpacing = intMsec + 500
                    If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACSs]4 Round trip delay measurement: " & intMsec.ToString & " ms; ARQSpacing: " & V4Globals.intARQSpacing.ToString & " ms")
                Else
                    If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACSs]5 Out of range round trip delay measurement: " & intMsec.ToString & " ms")
                End If

            End If
            objInterface.RepeatStop()
            If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACKs]8 ACK received")
            ' When the acknowledged transmission was a data wave, the frame in process is also
            ' passed to the host port.
            If V4Globals.strLastWav.IndexOf("V4FSK Data") <> -1 Then
                V4Globals.objV4Port.SendData(V4Globals.bytOBFrameInProcess)

            End If
            If V4Globals.blnIDLSentAsISS Then
                V4Globals.blnIDLSentAsISS = False
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACKs]9 blnIDLSentAsISS cleared")
            End If

            V4Globals.DequeueOutboundPending()
            V4Globals.V4Session.LastFrameACKed = True
            ' An ACK of an IDL does not refresh LastGoodDecode. Any other acknowledged wave does.
            If V4Globals.strLastWav.IndexOf("IDL") = -1 Then V4Globals.V4Session.LastGoodDecode = Now

            ' An acknowledged disconnect frame empties the outbound data, records the time, clears
            ' the session and returns to IRSWaitLeader. The second IRSWaitLeader call has no
            ' effect if the state is still IRSWaitLeader, because SetARQState exits on an
            ' unchanged state.
            If V4Globals.blnDisConFrameSent Then
                V4Globals.ClearOBQueue()
                V4Globals.bytOB = {}
                SetARQState(V4Globals.ARQState.IRSWaitLeader, "")
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACKs]Disconnect Request ACKed")
                V4Globals.blnDisConFrameACKed = True
                V4Globals.dttDisconnecACKRcvd = Now

                objInterface.RepeatStop()

                If V4Globals.V4CB.V4DebugLog Then

                    V4Globals.LogStats()
                End If

                V4Logs.WriteDebug("ClearSession 7")
                V4Globals.ClearSession()
                SetARQState(V4Globals.ARQState.IRSWaitLeader, "")
                objStatus.ControlName = "MODE"
                objStatus.Text = "ARQ"
                V4Globals.queTNCStatus.Enqueue(objStatus)
                Exit Sub
            Else

                SetARQState(V4Globals.ARQState.TransmitARQ, "ProcessACKs2")

            End If
        ElseIf V4Globals.blnIRStoISS And V4Globals.enmARQState = V4Globals.ARQState.IRSSync And V4Globals.V4Session.Connected And dblDistanceACK < 0.75 * dblACKDistanceThreshold Then
            ' Turning over to ISS needs an ACK distance below 0.75 * 240 = 180, a stricter test
            ' than the 240 used to classify the ACK.
            If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACKs]8 ACK received While blnIRStoISS=True, Transition to ISS,  DistanceACK=" & Format(dblDistanceACK, "000"))

            objInterface.RepeatStop()
            V4Globals.blnIRStoISS = False
            If V4Globals.blnIDLSentAsISS Then
                V4Globals.blnIDLSentAsISS = False
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACKs]90 blnIDLSentAsISS cleared")
            End If

            V4Globals.V4Session.LastGoodDecode = Now
            V4Globals.V4Session.IRSISSTurnovers += 1
            V4Globals.V4Session.LastFrameACKed = True

            SetARQState(V4Globals.ARQState.TransmitARQ, "ProcessACKs3")

        ElseIf V4Globals.enmARQState = V4Globals.ARQState.IRSSync Then
            ' An ACK heard as IRS with no turnover pending is logged and ignored by waiting for
            ' the next leader.
            If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACKs]10 ACK received while IRS and blnIRStoISS was false.  DistanceACK=" & Format(dblDistanceACK, "000"))
            V4Logs.Exception("[ProcessACKs] ACK received while IRS and blnIRStoISS was false.")
            SetARQState(V4Globals.ARQState.IRSWaitLeader, "")
        ElseIf V4Globals.enmARQState = V4Globals.ARQState.ISSSync Then
            ' An ISSSync ACK that reaches this branch clears any pending IDL flag and transmits
            ' again.
            If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACKs]11 ACK received while IRS and blnIRStoISS was false.  DistanceACK=" & Format(dblDistanceACK, "000"))
            V4Logs.Exception("[ProcessACKs] ACK received while ISS and not connected.")
            If V4Globals.blnIDLSentAsISS Then
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACKs]12 ACK received while IRS and blnIRStoISS was false.  DistanceACK=" & Format(dblDistanceACK, "000"))
                V4Globals.blnIDLSentAsISS = False
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessACKs]13 blnIDLSentAsISS cleared")
            End If

            SetARQState(V4Globals.ARQState.TransmitARQ, "ProcessACKs4")

        End If
    End Sub

    ''' <summary>
    ''' A NAK in FEC mode returns to WaitLeader. In IRSSync it waits for the next leader. In ISSSync
    ''' it transmits again. In any other ARQ state the state is left unchanged.
    ''' </summary>
    Private Sub ProcessNAKs()

        Dim objStatus As New V4Globals.Status
        objStatus.ControlName = "lblRcvFrame"
        objStatus.Text = "V4ARQ NAK"
        objStatus.BackColor = Color.LightSalmon
        V4Globals.queTNCStatus.Enqueue(objStatus)
        If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessNAKs] NAK received")

        'We are going to set the state to TransmitARQ only if we were in state ISSSync and are waiting for confirmation...
        If V4Globals.V4CB.Mode = "FEC" Then
            SetCaptureState(V4Globals.CaptureState.WaitLeader)
        ElseIf V4Globals.enmARQState = V4Globals.ARQState.IRSSync Then
            SetARQState(V4Globals.ARQState.IRSWaitLeader, "")
        ElseIf V4Globals.enmARQState = V4Globals.ARQState.ISSSync Then
            SetARQState(V4Globals.ARQState.TransmitARQ, "ProcessNAKs1")

        End If
    End Sub

    ''' <summary>
    ''' Handles an IDL pattern. As IRS with a strong IDL (below 180) and no turnover pending, it
    ''' replies with an ACK when there is nothing to send, or with its own IDL to start a turnover.
    ''' As ISS with no outbound bytes and a strong IDL, it ACKs and counts a turnover. Every other
    ''' case transmits ARQ again.
    ''' </summary>
    Private Sub ProcessIDLs()

        Dim objStatus As New V4Globals.Status
        objStatus.ControlName = "lblRcvFrame"
        objStatus.Text = "V4ARQ IDL"
        objStatus.BackColor = Color.LightBlue
        V4Globals.queTNCStatus.Enqueue(objStatus)

        If V4Globals.V4CB.Mode = "FEC" Then
            If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessIDLs] IDL received in FEC mode")
            SetCaptureState(V4Globals.CaptureState.WaitLeader)

        ElseIf V4Globals.enmARQState = V4Globals.ARQState.IRSSync And dblDistanceIDL < 0.75 * dblIDLDistanceThreshold And Not V4Globals.blnIRStoISS Then
            ' Pending outbound data is moved into bytOB first, so the length test below sees data
            ' queued since the last frame.
            V4Globals.DequeueOutboundPending()
            If V4Globals.V4CB.V4DebugLog Then
                V4Logs.WriteDebug("[ProcessIDLs] IDL received as IRS, bytOBlength:" & V4Globals.bytOB.Length.ToString & " DataRcvdWhileIRS=" & V4Globals.blnDataRcvdWhileIRS.ToString & "  IdleDistance=" & Format(dblDistanceIDL, "000"))
            End If

            ' Either an empty bytOB or no data received while IRS is enough to send a plain ACK
            ' after intMinRtoTDelay.
            If V4Globals.bytOB.Length = 0 Or Not V4Globals.blnDataRcvdWhileIRS Then
                ' The start time is set and the wave built before blnStartWaveStreamAfterDelay is
                ' raised, so playback finds both ready.
                objInterface.dttStartPlaySoundStream = Now.AddMilliseconds(V4Globals.intMinRtoTDelay)

                V4Globals.objV4Mod.Mod1Car4FSKAckNakIDL(V4Globals.strWavDirectory & "\V4ACK.wav", True, False, V4Globals.V4Session.SessionID)
                SetARQState(V4Globals.ARQState.TransmitACK, "ProcessIDLs1")
                V4Globals.blnStartWaveStreamAfterDelay = True
            Else
                'We have data to send... don't queue an ACK.
                'Add the ID to the outbound data...if configured to do so.
                If V4Globals.V4CB.AutoID And Not V4Globals.blnDisConFrameQueued Then
                    ' Prepends "MyCall: " to the outbound bytes under objBytOBLock. A 6-byte
                    ' prefix and 10 data bytes give a 16-byte array with the data at indexes 6 to
                    ' 15. It is skipped once a disconnect frame is queued.
                    SyncLock objBytOBLock
                        If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessIDLs] Auto ID: " & V4Globals.V4CB.MyCall)

                        Dim bytNewOB() As Byte = V4Globals.GetBytes(V4Globals.V4CB.MyCall & ": ")
                        Dim intNewOBPtr As Integer = bytNewOB.Length
                        ReDim Preserve bytNewOB(bytNewOB.Length - 1 + V4Globals.bytOB.Length)
                        Array.Copy(V4Globals.bytOB, 0, bytNewOB, intNewOBPtr, V4Globals.bytOB.Length)
                        V4Globals.bytOB = bytNewOB

                    End SyncLock
                End If
                ' Delays the IDL reply by half of (intIDLCycle - 682.656) minus
                ' intMinRtoTDelayNoVox. For example, 2000 and 100 give 658.672, stored as 659.
                Dim intOffset As Integer = (V4Globals.intIDLCycle - 682.656) / 2 - V4Globals.intMinRtoTDelayNoVox
                objInterface.dttStartPlaySoundStream = Now.AddMilliseconds(V4Globals.intMinRtoTDelay + intOffset)

                ' Sends an IDL rather than an ACK and sets blnIRStoISS. ProcessACKs completes the
                ' turnover when the other station's strong ACK arrives.
                V4Globals.objV4Mod.Mod1Car4FSKAckNakIDL(V4Globals.strWavDirectory & "\V4IDL.wav", False, True, V4Globals.V4Session.SessionID)
                SetARQState(V4Globals.ARQState.TransmitACK, "ProcessIDLs2")
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessIDLs] Set blnIRStoISS, begin transition to ISS")
                V4Globals.blnIRStoISS = True
                V4Globals.blnStartWaveStreamAfterDelay = True

            End If
        ElseIf V4Globals.enmARQState = V4Globals.ARQState.IRSSync And V4Globals.blnIRStoISS = True Then
            ' With a turnover already pending, another IDL is answered by staying in TransmitACK,
            ' so this station's IDL keeps repeating.
            If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessIDLs] IDL received as IRS with blnIRStoISS True...Ignore and let IDL's repeat")
            SetARQState(V4Globals.ARQState.TransmitACK, "ProcessIDLs3")
        ElseIf V4Globals.enmARQState = V4Globals.ARQState.ISSSync And V4Globals.bytOB.Length = 0 And dblDistanceIDL < 0.75 * dblIDLDistanceThreshold Then
            ' The repeat is stopped before the ACK is scheduled, and blnDataRcvdWhileIRS is
            ' cleared for the coming IRS role.
            objInterface.RepeatStop()
            V4Logs.WriteDebug("[ProcessIDLs]1 Stop repeat")
            objInterface.dttStartPlaySoundStream = Now.AddMilliseconds(V4Globals.intMinRtoTDelay)

            V4Globals.blnDataRcvdWhileIRS = False

            V4Globals.objV4Mod.Mod1Car4FSKAckNakIDL(V4Globals.strWavDirectory & "\V4ACK.wav", True, False, V4Globals.V4Session.SessionID)
            V4Globals.V4Session.IRSISSTurnovers += 1
            If V4Globals.blnIDLSentAsISS Then
                V4Globals.blnIDLSentAsISS = False
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessIDLs] blnIDLSentAsISS cleared")

            End If
            SetARQState(V4Globals.ARQState.TransmitACK, "ProcessIDLs4")
            V4Globals.blnStartWaveStreamAfterDelay = True
        Else

            ' Covers ISSSync with outbound bytes, a weak IDL, and IRSSync or ISSSync cases not
            ' matched above. All of them go to TransmitARQ.
            If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessIDLs] IDL Received as ISS and queue not empty. No switch to IRS.")
            V4Logs.Exception("[ProcessIDLs] IDL Received as ISS and queue not empty. No switch to IRS.")
            SetARQState(V4Globals.ARQState.TransmitARQ, "ProcessIDLs1")
        End If

    End Sub
    ''' <summary>
    ''' Bytes 0–7 hold the compressed target call and bytes 8–15 the caller. The input needs at
    ''' least 16 bytes, or Array.Copy throws. The target may be "CQ", but the caller must pass
    ''' IsValidCallsign. The ByRef outputs keep whatever was decoded before a False return.
    ''' </summary>
    Private Function DecodeConReq(ByVal bytReceived() As Byte, ByRef strTargetCallsign As String, ByRef strCallerCallsign As String) As Boolean
        Dim bytTempHeader(7) As Byte
        Array.Copy(bytReceived, 0, bytTempHeader, 0, 8)

        Dim strCompressedCallsign As String
        strCompressedCallsign = V4Globals.GetString(bytTempHeader, 0, -1)
        strTargetCallsign = V4Globals.UnCompressSSID(strCompressedCallsign)
        If strTargetCallsign <> "CQ" And Not V4Globals.IsValidCallsign(strTargetCallsign) Then Return False
        Array.Copy(bytReceived, 8, bytTempHeader, 0, 8)

        strCompressedCallsign = V4Globals.GetString(bytTempHeader, 0, -1)
        strCallerCallsign = V4Globals.UnCompressSSID(strCompressedCallsign)
        If Not V4Globals.IsValidCallsign(strCallerCallsign) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' The decoded byte two from the end is the received CRC8. The ReDim Preserve keeps all but the
    ''' last two bytes. After GenCRC8, the last element is compared with the received CRC and then
    ''' dropped before delivery. For example, a 20-byte decode takes its CRC from index 18.
    ''' </summary>
    Private Sub ProcessFECFrame(ByRef bytDecodedSymbols() As Byte)
        Dim objStatus As New V4Globals.Status
        Dim bytCRC8 As Byte = bytDecodedSymbols(bytDecodedSymbols.Length - 2)
        ReDim Preserve bytDecodedSymbols(bytDecodedSymbols.Length - 3)

        'Test CRC and handle retransmits
        V4Globals.GenCRC8(bytDecodedSymbols)
        objStatus.ControlName = "lblRcvFrame"

        If bytDecodedSymbols(bytDecodedSymbols.Length - 1) = bytCRC8 Then 'Deliver the data...
            ReDim Preserve bytDecodedSymbols(bytDecodedSymbols.Length - 2)
            Dim bytOutPutString() As Byte
            ' With encoding 7 the bytes are unpacked to 7-bit ASCII. Otherwise the decoded array
            ' is delivered as is.
            If V4Globals.V4CB.Encoding = 7 Then

                bytOutPutString = objEncodeDecode.UnPackBytesTo7BitASCII(bytDecodedSymbols)
            Else
                bytOutPutString = bytDecodedSymbols

            End If

            V4Globals.V4Session.GoodCRCs += 1

            Dim strTargetCall As String = ""
            Dim strSourceCall As String = ""
            Dim blnValidConReq As Boolean = DecodeConReq(bytOutPutString, strSourceCall, strTargetCall)
            If blnValidConReq = True Then
                ' A valid connect request sets the session ID from its CRC8, so later ACK, NAK and
                ' IDL patterns carry that ID. It is reported to the host as CONREQ.
                V4Globals.V4Session.SessionID = V4Globals.CRC8ToSyncID(bytCRC8)
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("Connect Request: " & strSourceCall & " de " & strTargetCall & "; Session ID:" & V4Globals.V4Session.SessionID)
                objStatus.BackColor = Color.LightGreen
                objStatus.Text = "V4ARQ CON REQ"
                V4Globals.queTNCStatus.Enqueue(objStatus)

                V4Globals.objV4Port.SendCommand("CONREQ " & strSourceCall & " de " & strTargetCall)

            Else
                If V4Globals.V4CB.V4DebugLog Then
                    Dim strData As String = V4Globals.GetString(bytOutPutString, 0, -1)
                    strData = strData.Replace(vbCrLf, "<CrLf>")
                    strData = strData.Replace(vbCr, "<Cr>")
                    strData = strData.Replace(vbLf, "<Lf>")
                    V4Logs.WriteDebug("   FEC Decoded Text (OK):" & strData)
                End If
                ' ReDim Preserve adds one zero byte at the end: 12 bytes become 13 before
                ' SendData.
                ReDim Preserve bytOutPutString(bytOutPutString.Length)

                objStatus.BackColor = Color.LightGreen
                objStatus.Text = "V4FSK FEC OK"
                V4Globals.queTNCStatus.Enqueue(objStatus)

                V4Globals.objV4Port.SendData(bytOutPutString)

            End If


        Else
            'Decoded but CRC failed on the data portion of the frame. 
            ReDim Preserve bytDecodedSymbols(bytDecodedSymbols.Length - 2)
            Dim bytOutPutString() As Byte

            If V4Globals.V4CB.Encoding = 7 Then
                bytOutPutString = objEncodeDecode.UnPackBytesTo7BitASCII(bytDecodedSymbols)
            Else
                bytOutPutString = bytDecodedSymbols

            End If
            V4Globals.V4Session.FailedCRCs += 1

            If V4Globals.V4CB.V4DebugLog Then
                Dim strData As String = V4Globals.GetString(bytOutPutString, 0, -1)

                strData = strData.Replace(vbCrLf, "<CrLf>")
                strData = strData.Replace(vbCr, "<Cr>")
                strData = strData.Replace(vbLf, "<Lf>")
                V4Logs.WriteDebug("   Decoded Text (CRC Fail):" & strData)
                If V4Globals.strExecutionDirectory.IndexOf("Debug") <> -1 Then
                    Debug.WriteLine("*****CRC Fail: " & strData)
                End If
            End If

            ' Data that fails CRC is still delivered, with one appended byte of value 21 and a CRC
            ' Fail status.
            ReDim Preserve bytOutPutString(bytOutPutString.Length)
            bytOutPutString(bytOutPutString.Length - 1) = 21
            objStatus.BackColor = Color.LightSalmon
            objStatus.Text = "V4FSK CRC Fail"
            V4Globals.queTNCStatus.Enqueue(objStatus)
            V4Globals.objV4Port.SendData(bytOutPutString)

        End If
        ' Every FEC frame, good or bad, ends by waiting for the next leader.
        SetCaptureState(V4Globals.CaptureState.WaitLeader)
    End Sub
    ''' <summary>
    ''' Checks an ARQ frame's CRC8. On failure it tries MEMARQ, combining this frame's soft I/Q with
    ''' the stored average. A good frame is classified as a disconnect request, a connect request,
    ''' or data, and answered with an ACK. Repeats are recognized against the last delivered frame.
    ''' A frame that still fails is NAKed while connected, or delivered with a trailing 21 and
    ''' dropped back to waiting when not.
    ''' </summary>
    Private Sub ProcessARQFrame(ByVal bytDecodedSymbols() As Byte)
        ' bytLastFEC holds the last delivered output, including its trailing pad byte. It persists
        ' across calls and detects retransmitted frames.
        Static bytLastFEC(16) As Byte

        Dim objStatus As New V4Globals.Status
        Dim blnMEMARQSucess As Boolean
        Dim intTrace, intItrace As Integer
        Dim dblAlpha As Double
        Dim bytRcvBuf() As Byte
        Dim bytMEMDecoded() As Byte
        Dim bytMEMCRC8 As Byte
        Dim dblTrialDistanceTraveled As Double
        Dim intScoreOnF As Integer
        Dim blnMEMARQEngaged As Boolean
        Dim bytCRC8 As Byte

        bytCRC8 = bytDecodedSymbols(bytDecodedSymbols.Length - 2)
        ReDim Preserve bytDecodedSymbols(bytDecodedSymbols.Length - 3)

        'Test CRC and handle retransmits
        V4Globals.GenCRC8(bytDecodedSymbols)
        objStatus.ControlName = "lblRcvFrame"
        'Did everything get decoded successfully? 
        If (bytDecodedSymbols(bytDecodedSymbols.Length - 1) <> bytCRC8) Then

            'MEMARQ
            Try
                ' A score of -1 or a length change means nothing usable is stored. This frame's
                ' symbols become the stored copy, and no recovery is attempted this time.
                If intMEMARQScore = -1 Or bytMEMARQSymbols.Length <> bytIQSymbols.Length Then
                    ReDim bytMEMARQSymbols(bytIQSymbols.Length - 1)
                    bytMEMARQSymbols = bytIQSymbols
                    intMEMARQScore = intLastScore
                    blnMEMARQSucess = False
                    If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessARQFrame] Initialize MEMARQSymbols with IQSumbols")
                Else
                    intTrace = 1
                    ' The new frame is weighted by the square of its score: a score of 60 gives
                    ' alpha 0.36. A new byte of 200 with a stored byte of 100 combines to 72 + 64
                    ' = 136.
                    dblAlpha = (intLastScore / 100) ^ 2
                    ReDim bytRcvBuf(bytIQSymbols.Length - 1)
                    intTrace = 2

                    For intSymbolIndex As Integer = 0 To bytIQSymbols.Length - 1
                        intItrace = intSymbolIndex
                        bytRcvBuf(intSymbolIndex) = dblAlpha * bytIQSymbols(intSymbolIndex) + (1 - dblAlpha) * bytMEMARQSymbols(intSymbolIndex)
                        If intSymbolIndex Mod 2 = 1 Then
                            ' Odd indexes close each I/Q pair. The trial score divides the summed
                            ' distance by the pair count, without the factor 2 used for the frame
                            ' score.
                            dblTrialDistanceTraveled += ComputeEucluidianDistance(bytRcvBuf(intSymbolIndex - 1), bytRcvBuf(intSymbolIndex))

                        End If
                    Next
                    intScoreOnF = Math.Max(0, CInt(100 - dblTrialDistanceTraveled / (bytIQSymbols.Length / 2)))

                    intTrace = 3
                    bytMEMDecoded = objEncodeDecode.DecodeViterbiIQSymbols(bytRcvBuf)
                    bytMEMCRC8 = bytMEMDecoded(bytMEMDecoded.Length - 2)
                    ReDim Preserve bytMEMDecoded(bytMEMDecoded.Length - 3)
                    intTrace = 4
                    V4Globals.GenCRC8(bytMEMDecoded)

                    ' Recovery succeeds when the combined decode passes its own CRC8. The
                    ' recovered bytes replace this frame and the store is marked empty.
                    Dim blnMemRecov As Boolean = (bytMEMDecoded(bytMEMDecoded.Length - 1) = bytMEMCRC8)
                    intTrace = 5
                    If blnMemRecov Then
                        blnMEMARQSucess = True
                        bytDecodedSymbols = bytMEMDecoded
                        V4Globals.V4Session.MEMARQRecoveries += 1
                        intMEMARQScore = -1
                        blnMEMARQEngaged = True
                        If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessARQFrame] Frame recovery by MEMARQ: LastScore:" & intLastScore.ToString & "  MEMARQScore:" & intMEMARQScore.ToString & "  TrialScore:" & intScoreOnF.ToString)

                    Else
                        intTrace = 6
                        If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessARQFrame] Update MEMARQ with New Weighted Average.  TrialScore:" & intScoreOnF.ToString & "  LastScore:" & intLastScore.ToString & "  Alpha:" & Format(dblAlpha, "0.000"))
                        ' When the combination also fails, it becomes the stored average for the
                        ' next retry and its trial score is kept.
                        intMEMARQScore = intScoreOnF
                        bytMEMARQSymbols = bytRcvBuf
                        V4Globals.V4Session.MEMARQUpdates += 1
                        blnMEMARQSucess = False
                    End If
                End If
            Catch ex As Exception
                ' An exception here leaves blnMEMARQSucess False, so the frame takes the
                ' CRC-failure path below.
                V4Logs.Exception("[ProcessARQFrame] Trace:" & intTrace.ToString & "  intItrace=" & intItrace.ToString & " Err: " & Err.Description & vbCr & ex.ToString)
            End Try
        Else
            ' A good CRC empties the store. The new array is one longer than bytIQSymbols and the
            ' score is -1, so the next failure starts a fresh average.
            ReDim bytMEMARQSymbols(bytIQSymbols.Length)
            intMEMARQScore = -1
            blnMEMARQSucess = True
        End If 'CRC Check

        If blnMEMARQSucess Then
            ReDim Preserve bytDecodedSymbols(bytDecodedSymbols.Length - 2)
            Dim bytOutPutString() As Byte
            If V4Globals.V4CB.Encoding = 7 Then
                bytOutPutString = objEncodeDecode.UnPackBytesTo7BitASCII(bytDecodedSymbols)
            Else
                bytOutPutString = bytDecodedSymbols
            End If
            ' While not connected, a frame equal to the compressed last-connected call followed by
            ' the compressed own call is a repeated disconnect request. It is ACKed with the last
            ' session ID, so the earlier peer can finish.
            If Not V4Globals.V4Session.Connected Then
                'Check for Disconnect Request before checking repeats...
                If V4Globals.GetString(bytOutPutString, 0, -1) = V4Globals.CompressSSID(strLastConnectedCallsign) & V4Globals.CompressSSID(V4Globals.V4CB.MyCall) Then
                    If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("[ProcessARQFrame] Disconnect Request received while disconnected. :" & V4Globals.GetString(bytOutPutString, 0, -1))
                    objStatus.BackColor = Color.LightGreen
                    objStatus.Text = "V4ARQ DISCON REQ"
                    V4Globals.queTNCStatus.Enqueue(objStatus)

                    V4Globals.objV4Mod.Mod1Car4FSKAckNakIDL(V4Globals.strWavDirectory & "\V4ACK.wav", True, False, strLastConnectionSessionID)

                    objInterface.dttStartPlaySoundStream = Now.AddMilliseconds(V4Globals.intMinRtoTDelay)
                    V4Globals.blnDisConReqRcvd = True
                    V4Globals.blnIRStoISS = False
                    SetARQState(V4Globals.ARQState.IRSWaitLeader, "")
                    V4Globals.blnStartWaveStreamAfterDelay = True

                Else
                    Dim strSessionID As String = ""
                    Dim strSourceCall As String = ""
                    Dim strTargetCall As String = ""

                    ' Anything else is tried as a connect request: the target call first, then the
                    ' source call.
                    Dim blnValidConReq As Boolean = DecodeConReq(bytOutPutString, strTargetCall, strSourceCall)


                    If blnValidConReq = True Then
                        strSessionID = V4Globals.CRC8ToSyncID(bytCRC8)
                        If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("Connect Request: " & strTargetCall & " de " & strSourceCall & "; Session ID:" & strSessionID)
                        ' A request to this station clears the old session, records the caller and
                        ' the CRC-derived session ID, tells the host CONNECTED, and schedules an
                        ' ACK. blnDataRcvdWhileIRS is set so a later IDL leads to the
                        ' ID-and-turnover path.
                        If strTargetCall = V4Globals.V4CB.MyCall Then
                            V4Logs.WriteDebug("ClearSession 2")
                            V4Globals.ClearSession()
                            V4Globals.blnIRStoISS = False
                            V4Globals.V4Session.LastGoodDecode = Now
                            V4Globals.V4Session.ConnectedCall = strSourceCall
                            strLastConnectedCallsign = V4Globals.V4Session.ConnectedCall
                            V4Globals.blnDataRcvdWhileIRS = True
                            V4Globals.V4Session.Connected = True

                            V4Globals.V4Session.SessionID = strSessionID
                            strLastConnectionSessionID = strSessionID
                            Debug.WriteLine("ProcessARQFrame: Session ID: " & V4Globals.V4Session.SessionID)
                            V4Globals.V4Session.GoodCRCs += 1
                            V4Globals.objV4Port.SendCommand("CONNECTED " & strSourceCall)
                            V4Globals.intARQConnectionsMade += 1
                            objStatus.BackColor = Color.LightGreen
                            objStatus.Text = "V4ARQ CON REQ"
                            V4Globals.queTNCStatus.Enqueue(objStatus)
                            ReDim Preserve bytOutPutString(bytOutPutString.Length)
                            bytLastFEC = bytOutPutString

                            objInterface.dttStartPlaySoundStream = Now.AddMilliseconds(V4Globals.intMinRtoTDelay)

                            V4Globals.objV4Mod.Mod1Car4FSKAckNakIDL(V4Globals.strWavDirectory & "\V4ACK.wav", True, False, V4Globals.V4Session.SessionID)
                            SetARQState(V4Globals.ARQState.TransmitACK, "ProcessARQFrame1")
                            V4Globals.blnStartWaveStreamAfterDelay = True

                            objStatus.ControlName = "MODE"
                            objStatus.Text = "ARQ"
                            V4Globals.queTNCStatus.Enqueue(objStatus)

                        Else
                            ' A connect request for another station is only reported, and the
                            ' receiver waits for the next leader.
                            objStatus.BackColor = Color.LightGreen
                            objStatus.Text = "V4ARQ CON REQ"
                            V4Globals.queTNCStatus.Enqueue(objStatus)
                            V4Globals.objV4Port.SendCommand("CONREQ " & strTargetCall & " de " & strSourceCall)
                            SetARQState(V4Globals.ARQState.IRSWaitLeader, "")

                        End If
                    Else
                        ' Output that matches bytLastFEC byte by byte counts as a repeat and is
                        ' not delivered again. A first difference stops the comparison.
                        Dim blnIDSame As Boolean = True
                        For intFECPtr = 0 To bytOutPutString.Length - 1

                            If bytOutPutString(intFECPtr) <> bytLastFEC(intFECPtr) Then
                                blnIDSame = False
                                Exit For
                            End If

                        Next intFECPtr
                        If Not blnIDSame Then
                            ReDim Preserve bytOutPutString(bytOutPutString.Length)
                            bytLastFEC = bytOutPutString
                            objStatus.BackColor = Color.LightGreen
                            objStatus.Text = "V4FSK FEC OK"
                            V4Globals.objV4Port.SendData(bytOutPutString)

                        Else
                            objStatus.BackColor = Color.Khaki
                            objStatus.Text = "V4FSK REPEAT"
                        End If
                        V4Globals.queTNCStatus.Enqueue(objStatus)

                        SetARQState(V4Globals.ARQState.IRSWaitLeader, "")
                    End If
                End If

            Else
                ' Connected: a frame of the compressed connected call followed by the own call is
                ' the peer's disconnect request. It is ACKed, and the host is told DISCONREQ.
                V4Globals.V4Session.LastGoodDecode = Now
                'Check to see if we got a disc req...

                V4Globals.V4Session.GoodCRCs += 1
                If V4Globals.V4CB.V4DebugLog Then
                    Dim strData As String = V4Globals.GetString(bytOutPutString, 0, -1)

                    strData = strData.Replace(vbCrLf, "<CrLf>")
                    strData = strData.Replace(vbCr, "<Cr>")
                    strData = strData.Replace(vbLf, "<Lf>")
                    V4Logs.WriteDebug("   ARQ Decoded Text (OK):" & strData)
                End If
                'Check for a good disconnect request....
                If V4Globals.GetString(bytOutPutString, 0, -1) = V4Globals.CompressSSID(V4Globals.V4Session.ConnectedCall) & V4Globals.CompressSSID(V4Globals.V4CB.MyCall) Then
                    'We have sucessfully sent and ACK/ACK..sending node disconnect....
                    objStatus.BackColor = Color.LightGreen
                    objStatus.Text = "V4ARQ DISCON REQ"
                    V4Globals.queTNCStatus.Enqueue(objStatus)

                    objInterface.dttStartPlaySoundStream = Now.AddMilliseconds(V4Globals.intMinRtoTDelay)
                    V4Globals.objV4Mod.Mod1Car4FSKAckNakIDL(V4Globals.strWavDirectory & "\V4ACK.wav", True, False, V4Globals.V4Session.SessionID)
                    SetARQState(V4Globals.ARQState.TransmitACK, "ProcessARQFrame2")
                    V4Globals.blnStartWaveStreamAfterDelay = True
                    V4Globals.objV4Port.SendCommand("DISCONREQ")
                    V4Globals.blnDisConReqRcvd = True
                    V4Globals.blnIRStoISS = False
                    V4Globals.dttDisconnectRequested = Now
                Else
                    ' Data frames are ACKed even when they repeat, so the sender can move on. Only
                    ' new data reaches the host and sets blnDataRcvdWhileIRS, and MEMARQ
                    ' recoveries are shown in their own colour.
                    ReDim Preserve bytOutPutString(bytOutPutString.Length)

                    If blnMEMARQEngaged Then
                        objStatus.BackColor = Color.Violet
                        objStatus.Text = "V4FSK MEMARQ"
                    Else
                        objStatus.BackColor = Color.LightGreen
                        objStatus.Text = "V4FSK FEC OK"
                    End If

                    Dim blnIDSame As Boolean = True
                    For intFECPtr = 0 To bytOutPutString.Length - 1

                        If bytOutPutString(intFECPtr) <> bytLastFEC(intFECPtr) Then
                            blnIDSame = False
                            Exit For
                        End If

                    Next intFECPtr
                    If Not blnIDSame Then

                        V4Globals.objV4Port.SendData(bytOutPutString)
                        V4Globals.blnDataRcvdWhileIRS = True
                        bytLastFEC = bytOutPutString
                    Else
                        objStatus.BackColor = Color.Khaki
                        objStatus.Text = "V4FSK REPEAT"
                    End If
                    V4Globals.queTNCStatus.Enqueue(objStatus)


                    objInterface.dttStartPlaySoundStream = Now.AddMilliseconds(V4Globals.intMinRtoTDelay)
                    V4Globals.objV4Mod.Mod1Car4FSKAckNakIDL(V4Globals.strWavDirectory & "\V4ACK.wav", True, False, V4Globals.V4Session.SessionID)
                    ' Receiving data cancels any pending turnover to ISS.
                    V4Globals.blnIRStoISS = False
                    SetARQState(V4Globals.ARQState.TransmitACK, "ProcessARQFrame3")
                    V4Globals.blnStartWaveStreamAfterDelay = True

                End If
            End If

        Else
            'Decoded but CRC failed on the data portion of the frame. 
            ReDim Preserve bytDecodedSymbols(bytDecodedSymbols.Length - 2)
            Dim bytOutPutString() As Byte
            If V4Globals.V4CB.Encoding = 7 Then
                bytOutPutString = objEncodeDecode.UnPackBytesTo7BitASCII(bytDecodedSymbols)
            Else
                bytOutPutString = bytDecodedSymbols
            End If
            If V4Globals.V4CB.V4DebugLog Then
                Dim strData As String = V4Globals.GetString(bytOutPutString, 0, -1)

                strData = strData.Replace(vbCrLf, "<CrLf>")
                strData = strData.Replace(vbCr, "<Cr>")
                strData = strData.Replace(vbLf, "<Lf>")
                V4Logs.WriteDebug("   Decoded Text (CRC Fail):" & strData)
                If V4Globals.strExecutionDirectory.IndexOf("Debug") <> -1 Then
                    Debug.WriteLine("*****CRC Fail: " & strData)

                End If
            End If

            ' The failure is shown in every case. Only a connected session answers with a NAK and
            ' counts it as a failed CRC.
            objStatus.BackColor = Color.LightSalmon
            objStatus.Text = "V4FSK CRC Fail"
            V4Globals.queTNCStatus.Enqueue(objStatus)
            If V4Globals.V4Session.Connected Then
                V4Globals.V4Session.FailedCRCs += 1
                objInterface.dttStartPlaySoundStream = Now.AddMilliseconds(V4Globals.intMinRtoTDelay)
                V4Globals.objV4Mod.Mod1Car4FSKAckNakIDL(V4Globals.strWavDirectory & "\V4NAK.wav", False, False, V4Globals.V4Session.SessionID)
                SetARQState(V4Globals.ARQState.TransmitACK, "ProcessARQFrame4")

                V4Globals.blnStartWaveStreamAfterDelay = True
            Else
                ' When not connected there is nobody to NAK, so the bytes are delivered with an
                ' appended 21 and the receiver waits again.
                ReDim Preserve bytOutPutString(bytOutPutString.Length)
                bytOutPutString(bytOutPutString.Length - 1) = 21
                V4Globals.objV4Port.SendData(bytOutPutString)
                SetARQState(V4Globals.ARQState.IRSWaitLeader, "")
            End If
        End If

    End Sub
    ''' <summary>
    ''' Stores the interface used to schedule playback, stop repeats and draw the constellation.
    ''' </summary>
    Public Sub New(ByVal objCaller As V4Interface)
        objInterface = objCaller
    End Sub
    ''' <summary>
    ''' Posts the new capture state to the display and records it. Enum.ToString returns a bare name
    ''' such as "FrameSync", so IndexOf(".") is -1 and Substring(0) shows the whole name.
    ''' </summary>
    Friend Sub SetCaptureState(ByVal V4state As V4Globals.CaptureState)
        Dim objStatus As New V4Globals.Status

        objStatus.ControlName = "lblCaptureState"
        objStatus.Text = V4state.ToString.Substring(1 + V4state.ToString.IndexOf("."))

        ' Asking for the current state returns before anything is posted or reset.
        If V4Globals.enmRcvState = V4state Then Exit Sub
        Select Case V4state
            ' Clearing intSymbolsProcessed makes ThreshDetect need two fresh correlations again.
            ' Setting strDetectedFrame to "X" resets the frame tag checked in Receiving.
            Case V4Globals.CaptureState.FrameSync
                objStatus.BackColor = Color.LightBlue
                V4Globals.queTNCStatus.Enqueue(objStatus)
                intSymbolsProcessed = 0
                V4Globals.strDetectedFrame = "X"
                V4Globals.dttLastSearch4Leader = Now

            ' Receiving posts the state label here. The lblBusy update built below is posted after
            ' the Select, and intBusy is set to 3.
            Case V4Globals.CaptureState.Receiving
                intSymbolCounter = 0
                objStatus.BackColor = Color.Khaki

                If V4Globals.strDetectedFrame.EndsWith("310") Then
                    objStatus.Text &= " (ARQ)"
                ElseIf V4Globals.strDetectedFrame.EndsWith("023") Then
                    objStatus.Text &= " (FEC)"
                End If
                V4Globals.queTNCStatus.Enqueue(objStatus)

                objStatus.ControlName = "lblBusy"
                objStatus.BackColor = Color.Khaki
                objStatus.Text = "Busy V4"
                V4Globals.intBusy = 3

            Case V4Globals.CaptureState.WaitLeader
                objStatus.BackColor = Color.Khaki
                intSymbolCounter = 0

            Case V4Globals.CaptureState.WaitIRSProcess

            Case V4Globals.CaptureState.WaitISSProcess

            Case Else
                objStatus.BackColor = SystemColors.Control
        End Select
        V4Globals.queTNCStatus.Enqueue(objStatus)

        If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("New Capture State: " & V4state.ToString)
        ' The state is written last, after its status is queued.
        V4Globals.enmRcvState = V4state

    End Sub
    ''' <summary>
    ''' Posts and records the playback state and is a no-op for an unchanged state.
    ''' LeaderSync_ISSWaitRunResidual also shows strLastWav as the transmitted frame. Idle clears
    ''' that label.
    ''' </summary>
    Friend Sub SetPlaybackState(ByVal V4state As V4Globals.PlaybackState)
        Dim objStatus As New V4Globals.Status

        objStatus.ControlName = "lblPlaybackState"
        objStatus.Text = V4state.ToString.Substring(1 + V4state.ToString.IndexOf("."))


        If V4Globals.enmXmtState = V4state Then Exit Sub
        Select Case V4state
            Case V4Globals.PlaybackState.LeaderSync_ISSWaitRunResidual
                objStatus.BackColor = Color.LightSalmon
                V4Globals.queTNCStatus.Enqueue(objStatus)
                objStatus.ControlName = "lblXmtFrame"
                objStatus.Text = V4Globals.strLastWav
                objStatus.BackColor = Color.Khaki

            Case V4Globals.PlaybackState.Idle
                objStatus.BackColor = Color.LightBlue
                objStatus.Text = "Idle"
                V4Globals.queTNCStatus.Enqueue(objStatus)


                objStatus.ControlName = "lblXmtFrame"
                objStatus.Text = ""
                objStatus.BackColor = SystemColors.Control

            Case Else
                objStatus.BackColor = SystemColors.Control
        End Select
        V4Globals.queTNCStatus.Enqueue(objStatus)
        If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("New Playback State: " & V4state.ToString)
        V4Globals.enmXmtState = V4state

    End Sub
    ''' <summary>
    ''' ARQ returns to waiting as IRS. Other modes set the playback state to Idle and leave the
    ''' capture state unchanged.
    ''' </summary>
    Friend Sub Abort()

        If V4Globals.V4CB.Mode = "ARQ" Then
            SetARQState(V4Globals.ARQState.IRSWaitLeader, "")

        Else
            SetPlaybackState(V4Globals.PlaybackState.Idle)

        End If
    End Sub
    ''' <summary>
    ''' Changes enmARQState under objChangeStateLock, resets the symbol counters the new state
    ''' needs, and posts display updates. strTag is added to the debug log only. Exit Sub on an
    ''' unchanged state leaves the SyncLock and releases the lock.
    ''' </summary>
    Friend Sub SetARQState(ByVal V4state As V4Globals.ARQState, Optional ByVal strTag As String = "")
        Dim objStatus As New V4Globals.Status
        SyncLock objChangeStateLock

            objStatus.ControlName = "lblCaptureState"

            objStatus.Text = V4state.ToString.Substring(1 + V4state.ToString.IndexOf("."))

            If V4Globals.enmARQState = V4state Then Exit Sub
            Select Case V4state
                ' Both wait-leader states clear intSymbolsProcessed and intSymbolCounter, so the
                ' leader search starts with a fresh two-hit requirement.
                Case V4Globals.ARQState.IRSWaitLeader, V4Globals.ARQState.ISSWaitLeader
                    intSymbolCounter = 0
                    objStatus.BackColor = Color.LightBlue
                    V4Globals.queTNCStatus.Enqueue(objStatus)
                    objStatus.ControlName = "lblXmtFrame"
                    objStatus.Text = ""
                    objStatus.BackColor = SystemColors.Control
                    intSymbolsProcessed = 0
                    V4Globals.strDetectedFrame = "X"
                    V4Globals.dttLastSearch4Leader = Now
                Case V4Globals.ARQState.Receiving
                    intSymbolCounter = 0
                    objStatus.BackColor = Color.Khaki

                    If V4Globals.strDetectedFrame.EndsWith("310") Then
                        objStatus.Text &= " (ARQ)"
                    ElseIf V4Globals.strDetectedFrame.EndsWith("023") Then
                        objStatus.Text &= " (FEC)"
                    End If
                    V4Globals.queTNCStatus.Enqueue(objStatus)

                    objStatus.ControlName = "lblBusy"
                    objStatus.BackColor = Color.Khaki
                    objStatus.Text = "Busy V4"
                    V4Globals.intBusy = 3

                Case V4Globals.ARQState.IRSSync, V4Globals.ARQState.ISSSync
                    objStatus.BackColor = Color.Khaki
                    intSymbolCounter = 0
                Case V4Globals.ARQState.TransmitARQ
                    objStatus.BackColor = Color.LightSalmon
                    V4Globals.queTNCStatus.Enqueue(objStatus)
                    objStatus.ControlName = "lblXmtFrame"
                    objStatus.Text = V4Globals.strLastWav
                    objStatus.BackColor = Color.Khaki


                ' IRSWaitResidualIDF clears the symbol counter and posts the state label with its
                ' default colour.
                Case V4Globals.ARQState.IRSWaitResidualIDF
                    intSymbolCounter = 0


                Case V4Globals.ARQState.TransmitACK
                    objStatus.BackColor = Color.LightSalmon
                    V4Globals.queTNCStatus.Enqueue(objStatus)
                    objStatus.ControlName = "lblXmtFrame"
                    objStatus.Text = V4Globals.strLastWav
                    objStatus.BackColor = Color.Khaki
                Case V4Globals.ARQState.ISSWaitResidualIDF
                    objStatus.BackColor = SystemColors.Control

                Case Else
                    objStatus.BackColor = SystemColors.Control
            End Select
            V4Globals.queTNCStatus.Enqueue(objStatus)
            If strTag = "" Then
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("New ARQ State: " & V4state.ToString)

            Else
                If V4Globals.V4CB.V4DebugLog Then V4Logs.WriteDebug("New ARQ State: " & V4state.ToString & "  :" & strTag)

            End If

            V4Globals.enmARQState = V4state

        End SyncLock
    End Sub

    Public Sub Initialize()

    End Sub
    ''' <summary>
    ''' Accepts a leader when two correlations in a row both exceed Squelch ^ 1.8 and the counter
    ''' has reached 4, which is two calls after a reset. With squelch 10 the bar is about 63.1, so
    ''' 70 followed by 80 succeeds. A negative input stores its magnitude as the previous value.
    ''' After a hit, -1 blocks the next call.
    ''' </summary>
    Private Function ThreshDetect(ByVal dblCor As Double) As Boolean

        Static dblLastCor As Double = -1
        intSymbolsProcessed += 2

        If dblCor < 0 Then
            dblLastCor = -dblCor
            Return False
        End If

        If intSymbolsProcessed >= 4 And dblLastCor > V4Globals.V4CB.Squelch ^ 1.8 And dblCor > V4Globals.V4CB.Squelch ^ 1.8 Then
            Debug.WriteLine("[ThreshDetect] Cor: " & Format(dblCor, "#####0.0") & "  LastCor: " & Format(dblLastCor, "#####0.0") & "  Symbols: " & intSymbolsProcessed.ToString)
            dblLastCor = -1
            Return True
        End If
        dblLastCor = dblCor
        Return False

    End Function
    ''' <summary>
    ''' Returns the index of the smallest distance as a string and passes that distance out. Only
    ''' distances below 1000 count, and ties keep the first. An empty or all-large array gives "0"
    ''' with 1000.
    ''' </summary>
    Private Function DecodeSymbol(ByVal dblDist() As Double, ByRef dblDecodeDistance As Double) As String
        Dim dblMinDistance As Double = 1000
        Dim index As Integer
        For intX As Integer = 0 To dblDist.Length - 1
            If dblDist(intX) < dblMinDistance Then
                dblMinDistance = dblDist(intX)
                index = intX
            End If
        Next intX
        dblDecodeDistance = dblMinDistance
        Return index.ToString
    End Function

    ''' <summary>
    ''' Each axis is measured to 28 when the byte is at most 128, otherwise to 228. I = 40 and Q =
    ''' 220 give sqrt(12² + 8²) = sqrt(208) ≈ 14.4.
    ''' </summary>
    Private Function ComputeEucluidianDistance(ByVal bytI As Byte, ByVal bytQ As Byte) As Double
        Dim dblDeltaI, dblDeltaQ As Double
        If bytI <= 128 Then dblDeltaI = (bytI - 28) ^ 2 Else dblDeltaI = (228 - bytI) ^ 2
        If bytQ <= 128 Then dblDeltaQ = (bytQ - 28) ^ 2 Else dblDeltaQ = (228 - bytQ) ^ 2
        Return Math.Sqrt(dblDeltaQ + dblDeltaI)
    End Function
    ''' <summary>
    ''' Returns 0 when the on-time and late peaks fall in different bins. Otherwise it compares each
    ''' peak divided by the root of its array's energy: 1 if the late one is larger, -1 if not.
    ''' </summary>
    Private Function ComputeFrameAdjust(ByVal dblFreq() As Double, ByVal dblFreqLate() As Double) As Integer
        'The max time adjust for a given frame is +- 1 symbol period
        'Pick the peak symbol and the peak-1 or peak+1....
        Dim dblA As Double = 0
        Dim dblB As Double = 0
        Dim dblPeakFreq As Double
        Dim A As Double
        Dim B As Double
        Dim intBinPeak As Integer
        For intX As Integer = 0 To dblFreq.Length - 1
            dblA += dblFreq(intX) ^ 2
            If dblFreq(intX) > dblPeakFreq Then dblPeakFreq = dblFreq(intX) : intBinPeak = intX
        Next intX

        A = dblPeakFreq / Math.Sqrt(dblA)
        Dim dblFreqPeakLate As Double

        Dim intBinPeakLate As Integer
        For intY As Integer = 0 To dblFreq.Length - 1
            dblB += dblFreqLate(intY) ^ 2
            If dblFreqLate(intY) > dblFreqPeakLate Then dblFreqPeakLate = dblFreqLate(intY) : intBinPeakLate = intY
        Next intY

        If intBinPeak <> intBinPeakLate Then Return 0
        'Now that we know the freq bin peaks are the same..Is this the earliest or latest symbol?

        'Is the late symbol the maximum data bin?
        B = dblFreqPeakLate / Math.Sqrt(dblB)

        If B > A Then
            Return 1
        Else
            Return -1
        End If

    End Function
    ''' <summary>
    ''' Delivers every decoded block raised by objEncodeDecode to the host port.
    ''' </summary>
    Private Sub WMLinkProtocol_V4ReceivedData(ByVal bytData() As Byte) Handles Me.V4ReceivedData
        V4Globals.objV4Port.SendData(bytData)
    End Sub
    ''' <summary>
    ''' Fills every byte with 128, the state sync matching starts from.
    ''' </summary>
    Private Sub ResetIQHistory(ByRef bytHistory() As Byte)

        For intC As Integer = 0 To bytHistory.Length - 1
            bytHistory(intC) = 128
        Next
    End Sub
    Private Function ComputeSNdB(ByVal dblFreq() As Double) As Double
        Dim dblTotalEnergy As Double
        Dim dblPeakPower As Double
        Dim dblAvgNoise As Double
        Dim intPeakBin As Integer
        For intX As Integer = 0 To dblFreq.Length - 1
            dblTotalEnergy += dblFreq(intX)
            If dblFreq(intX) > dblPeakPower Then intPeakBin = intX : dblPeakPower = dblFreq(intX)
        Next intX

        ' The noise is the mean of the non-peak bins, but at least peak / 100000. Bins 50, 0, 0, 0
        ' give noise 0.0005, a ratio of (50 - 0.0005) / (4 * 0.0005) ≈ 25000, and about 88 dB.
        dblAvgNoise = Math.Max((dblTotalEnergy - dblPeakPower) / (dblFreq.Length - 1), dblPeakPower / 100000)
        ' The ratio is floored at 0.01, so the result never falls below -40. With bins 100, 1,
        ' 1, 1: noise is 1, the ratio is 99 / 4 = 24.75, and the result is about 27.9.
        Return 20 * Math.Log10(Math.Max((dblPeakPower - dblAvgNoise) / (dblFreq.Length * dblAvgNoise), 0.01))
    End Function

    ''' <summary>
    ''' Copies 4096 samples from the search pointer, wrapping at the end of the buffer, and writes
    ''' them as a floating-point RIFF file at 48000 with 16.
    ''' </summary>
    Private Sub DebugCaptureSamplesToWavFile(ByVal strFilename As String)
        'It may be helpful to collect a group of samples starting at the last detected leader.  
        'These samples may be used to playback and thereby validate the protocol as well as 
        'setup pilot search windows.
        Dim dblSamples(4095) As Double
        Dim intPtr As Integer = intPtrLeaderSearch
        For X As Integer = 0 To 4095
            dblSamples(X) = dblSamplesInProcess(intPtr)
            intPtr += 1
            If intPtr >= dblSamplesInProcess.Length Then intPtr -= dblSamplesInProcess.Length
        Next

        objWave.WriteFloatingRIFF(strFilename, 48000, 16, dblSamples)
    End Sub
    Private Sub tmrCallback_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrCallback.Elapsed
    End Sub
End Class
