' Handles the host-side requests of the TNC form and its DirectSound audio path. ConnectRequest
' and DisconnectRequest build 16-byte control headers from compressed callsigns and pass them
' through DataToSend to the protocol object's outbound queue. PlaySoundStream keys PTT and plays
' the wave held in memWaveStream. InititializeNotifications starts the wait thread and arms
' capture-buffer notifications. That thread drives ProcessCapturedData, which reads new capture
' bytes and either discards them while transmitting or feeds 1024-sample blocks to the level
' meter, the latency measurement, the demodulator and the display, posting UI changes through
' queTNCStatus.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Threading
Imports Microsoft.DirectX.DirectSound

Partial Public Class V4Interface
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Every outbound payload, including CW ID, reaches the protocol object through this field, so it
  ''' must be set before any host request is made.
  ''' </summary>
  Private WithEvents objV4Protocol As V4Protocol

  ''' <summary>
  ''' Minimizing also makes ProcessCapturedData skip waterfall and spectrum drawing.
  ''' </summary>
  Private Sub btnHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    WindowState = FormWindowState.Minimized
  End Sub

  Public Sub CWId(ByVal strID As String)
    'send CWID
    objV4Protocol.SendCWID(strID)

  End Sub

  Public Sub DataToSend(ByVal bytData() As Byte)
    Dim strData As String
    If V4CB.V4DebugLog = True Then
      strData = GetString(bytData)
      ' CrLf is replaced first so a CR-LF pair logs as one <CrLf> token rather than <Cr><Lf>.
      strData = strData.Replace(vbCrLf, "<CrLf>")
      strData = strData.Replace(vbCr, "<Cr>")
      strData = strData.Replace(vbLf, "<Lf>")
      WriteDebug("[V4Interface.DataToSend]: " & strData)
    End If
    objV4Protocol.QueueOBData(bytData)
  End Sub

  Public Function ConnectRequest(ByVal strTarget As String) As Boolean
    'Return True if connect request frame queued for send
    If V4Session.Connected = True Then Return False

    'Create CONREQ control frame
    'Header is 
    '0-7 compressed target SSID
    '8-15 compressed source SSID 
    Dim bytOB() As Byte
    Dim bytTemp() As Byte
    Dim bytSID As Byte
    Dim objEncodeDecode As V4EncodeDecode

    Try

      'Construct ConnectRequest header
      objEncodeDecode = New V4EncodeDecode
      ' Target SSID goes in bytes 0-7 and own call in bytes 8-15; a compressed callsign longer
      ' than 8 bytes makes Array.Copy throw, which is caught and returns False.
      bytOB = New Byte(15) {}

      bytTemp = GetBytes(CompressSSID(strTarget))
      Array.Copy(bytTemp, 0, bytOB, 0, bytTemp.Length)
      bytTemp = GetBytes(CompressSSID(V4CB.MyCall))
      Array.Copy(bytTemp, 0, bytOB, 8, bytTemp.Length)

      ' Without 7-bit packing bytTemp is the same array as bytOB; either way the bytes queued by
      ' DataToSend are the unpacked bytOB, while the CRC comes from bytTemp.
      If V4CB.Encoding = 7 Then
        bytTemp = objEncodeDecode.Pack7BitASCIIToBytes(bytOB)
      Else
        bytTemp = bytOB
      End If

      GenCRC8(bytTemp)
      ' The last byte of bytTemp after GenCRC8 becomes the session ID, so both ends derive the
      ' same ID from the same header.
      bytSID = bytTemp(bytTemp.Length - 1)

      'Ensure that we are not queuing an ACK or other short control frame
      quePendingOB.Clear()
      ' Pending frames are discarded before ClearSession so no earlier ACK or short frame goes out
      ' ahead of the connect request.
      V4Globals.bytOB = New Byte(-1) {}
      WriteDebug("ClearSession 6")
      ClearSession()

      ' LastGoodDecode + ARQTimeout lands 60 s after now; with ARQTimeout 30 it is set 30 s into
      ' the future.
      V4Session.LastGoodDecode = Now.AddSeconds(60 - V4CB.ARQTimeout) 'Avoid immediately triggering an ARQ timeout
      V4Session.SessionID = CRC8ToSyncID(bytSID)
      ' Setting this True keeps ProcessCapturedData from running a latency measurement until it is
      ' cleared elsewhere.
      blnLatencyCalculated = True
      V4Session.Calling = True
      ' Only the exact upper-case target "CQ" marks a CQ call.
      V4Session.TargetCQ = (strTarget = "CQ")
      V4Session.ConnectedCall = strTarget

      If V4CB.V4DebugLog = True Then WriteDebug("[ConnectRequest]: " & GetString(bytOB) & "  SessionID: " & V4Session.SessionID)
      DataToSend(bytOB)

    Catch ex As Exception
      Exception("[V4Interface.ConnectRequest] Err: " & ex.ToString)
      Return False
    End Try

    Return True

  End Function

  Public Function DisconnectRequest() As Boolean
    'Initiate a disconnect by queuing and sending a disconnect control frame

    If V4Session.Connected = False Then Return False

    ' Queued outbound data is dropped so the disconnect frame is not delayed behind it.
    ClearOBQueue()

    'Create disconnect control frame
    'Header is 
    '0-7 compressed source SSID
    '8-15 compressed connected station SSID 
    Dim bytOB(15) As Byte
    Dim bytTemp() As Byte

    'Header
    bytTemp = GetBytes(CompressSSID(V4Session.ConnectedCall))
    ' Unlike ConnectRequest, own call goes in bytes 0-7 and the connected call in 8-15, and no
    ' 7-bit packing or CRC is applied here.
    Array.Copy(bytTemp, 0, bytOB, 8, bytTemp.Length)
    bytTemp = GetBytes(CompressSSID(V4CB.MyCall))
    Array.Copy(bytTemp, 0, bytOB, 0, bytTemp.Length)

    If V4CB.V4DebugLog = True Then WriteDebug("[tmrPoll.Tick] Format and Queue DisconnectRequest: " & GetString(bytOB))
    DataToSend(bytOB)
    ' The three flags start the disconnect handshake: queued, not yet sent, not yet acknowledged.
    blnDisConFrameQueued = True
    blnDisConFrameACKed = False
    blnDisConFrameSent = False

    Return True

  End Function

  Private Sub InititializeNotifications()
    ' Define the notification positions in the capture buffer.

    Dim i As Integer

    ' Notifications need the capture buffer to exist already; otherwise the user is told and
    ' nothing is armed.
    If objCapture Is Nothing Then
      MsgBox("InitNotifications Capture Buffer is Nothing")
      Exit Sub
    End If

    ' The wait thread and its event are created only once; later calls just rearm the positions.
    If thrNotify Is Nothing Then
      thrNotify = New Thread(New ThreadStart(AddressOf WaitThread))
      thrNotify.Priority = ThreadPriority.AboveNormal
      'initialize notification event object before the thread is started
      objNotificationEvent = New AutoResetEvent(False)
      thrNotify.Start()                                               'start thread
    End If

    For i = 0 To intNUMBERRECORDNOTIFICATIONS - 1 Step 1
      ' Each notification sits on the last byte of its segment; with intNotifySize 4096 the
      ' offsets are 4095, 8191, 12287. All share one AutoResetEvent, so the thread cannot tell
      ' which one fired and ProcessCapturedData works from the read position instead.
      stcPositionNotify(i).Offset = (intNotifySize * i) + intNotifySize - 1
      stcPositionNotify(i).EventNotifyHandle = objNotificationEvent.SafeWaitHandle.DangerousGetHandle()
    Next

    ' Tell DirectSound when to notify the program. 
    ' First parameter = instance of Secondary or CaptureBuffer class
    ' Second parameter = structure variable containing an instance of Secondary
    ' or CaptureBufferPositionNotify
    ' Third parameter = Number of notifications
    objApplicationNotify = New Notify(objCapture)
    objApplicationNotify.SetNotificationPositions(stcPositionNotify, intNUMBERRECORDNOTIFICATIONS)

  End Sub

  Private Sub InititializeSpectrum(ByVal Color As Color)
    Dim i, t As Integer
    Try

      'Reinitialize the bitmap everytime the data source changes
      If Not bmpSpectrum Is Nothing Then

        bmpSpectrum.Dispose()
        bmpSpectrum = Nothing
      End If

      ' Create the bitmap for the Waterfall    
      If graFrequency IsNot Nothing Then graFrequency.Dispose()
      graFrequency = pnlWaterfall.CreateGraphics
      graFrequency.Clear(Color)

      ' The 240-wide bitmap has a centre marker at column 120 and two tuning markers placed
      ' symmetrically around it.
      bmpSpectrum = New Bitmap(240, 62)

      intWaterfallRow = 0
      For i = 0 To bmpSpectrum.Width - 1 Step 1
        For t = 0 To bmpSpectrum.Height - 1 Step 1

          If i = 120 Then
            bmpSpectrum.SetPixel(i, t, Color.Tomato)
          ElseIf i = (103 - (1 + Math.Round(V4CB.Tuning / 5.859375))) Or i = (137 + (1 + Math.Round(V4CB.Tuning / 5.859375))) Then
            bmpSpectrum.SetPixel(i, t, Color.Chartreuse)
          Else
            bmpSpectrum.SetPixel(i, t, Color.Black)
          End If
        Next
      Next

    Catch 'Ignore exceptions caught by closing the application while thread running
    End Try

  End Sub

  Public Function PlaySoundStream() As Boolean
    blnStartWaveStreamAfterDelay = False

    ' Both a prepared stream and a non-empty strLastWav are required; a cleared strLastWav blocks
    ' replay.
    If IsNothing(memWaveStream) Then
      Exception("[PlaySoundFile] memWaveStream is nothing")
      WriteDebug("[PlaySoundFile] memWaveStream is nothing")
      Return False
    End If

    If strLastWav = "" Then
      Exception("[PlaySoundFile] strLastWav is nothing")
      WriteDebug("[PlaySoundFile] strLastWav is nothing")
      Return False
    End If

    Dim dscBuffer As BufferDescription

    Try

      'Call back for the Play control
      devSelectedPlaybackDevice.SetCooperativeLevel(Me.Handle, CooperativeLevel.Priority)

      'pre-key PTT
      If blnPTT = False Then
        ' PTT is keyed only if not already on, and the key time is stored in
        ' dttStartWaveStreamPlay.
        blnPTT = True
        V4Session.LastFrameACKed = False
        dttStartWaveStreamPlay = Now
        Me.KeyPTT(blnPTT)
      End If

      ' Set the buffer description
      dscBuffer = New BufferDescription
      dscBuffer.Flags = BufferDescriptionFlags.ControlVolume Or _
          BufferDescriptionFlags.GlobalFocus

      ' The stream is rewound because it may have been read by an earlier playback.
      memWaveStream.Seek(0, SeekOrigin.Begin)
      ' Try to instantiate a secondary buffer to playback the file.
      objPlayback = New SecondaryBuffer(memWaveStream, dscBuffer, devSelectedPlaybackDevice)

      ' Set the volume of playback
      objPlayback.Volume = Math.Min(-5000 + (50 * V4CB.DriveLevel), 0)

      objPlayback.Play(0, BufferPlayFlags.Default)
      If V4CB.V4DebugLog = True Then WriteDebug("[PlaySoundStream] Play: " & strLastWav)

      ' The IDL flag is set once per ISS turn and only while in TransmitARQ.
      If enmARQState = ARQState.TransmitARQ And strLastWav.EndsWith("IDL") And blnIDLSentAsISS = False Then
        blnIDLSentAsISS = True
        If V4CB.V4DebugLog = True Then WriteDebug("[PlaySoundStream] set blnIDLSentAsISS = True")
      End If
      ' ACK and NAK names are cleared after playing, so a later call fails the empty check instead
      ' of repeating them.
      If strLastWav.EndsWith("ACK") Or strLastWav.EndsWith("NAK") Then
        strLastWav = ""
      End If

    Catch ex As Exception
      Exception("[PlaySoundFile] Err: " & ex.ToString)
      Return False
    End Try

    Return True

  End Function

  Private Sub ProcessCapturedData()
    'Called by the WaitThread after a Capture Buffer notification.
    'Also measures the PTT release latency.

    Dim bytNewData() As Byte

    ' The lock serialises calls so the shared offset and the static meter values are not updated
    ' concurrently.
    SyncLock objProcessNewDataLock 'Add this in to prevent multiple entry into this routine with concurrent threads in excess of the 10 mS notification interval

      bytNewData = New Byte() {}

      Dim stsCaptureStatus As Status
      Dim intCapturePosition As Int32
      Dim intReadPosition As Int32
      Dim intCaptureBytes As Integer
      stsCaptureStatus = New Status

      ' Static locals keep the demodulator and meter state across calls.
      Static objDemod As New V4Demod
      Static intMaxLevel As Integer
      Static intLevelCount As Integer

      Try

        ' Get the current capture and read positions
        If objCapture Is Nothing Then Exit Sub
        objCapture.GetCurrentPosition(intCapturePosition, intReadPosition)

        ' Calculate the offset difference from the notify cursor to the current position in bytes.
        intCaptureBytes = intReadPosition - intNextCaptureOffset
        ' The ring wraps: with buffer 65536, next offset 61440 and read position 8192, the
        ' difference -53248 becomes 12288, then is rounded down to a whole number of notify
        ' segments.
        If intCaptureBytes < 0 Then intCaptureBytes += intCaptureBufferSize
        intCaptureBytes -= intCaptureBytes Mod intNotifySize
        If intCaptureBytes = 0 Then Exit Sub
        If blnSCCapturing = False Then Exit Sub
        ' The read starts at intNextCaptureOffset, which each path below advances by the bytes
        ' read, modulo the buffer size.
        bytNewData = CType(objCapture.Read(intNextCaptureOffset, GetType(Byte), LockFlag.None, intCaptureBytes), Byte())
        If bytNewData.Length > 0 Then dttLastSoundCardCapture = Now

        'While transmitting only skip the data and sample the PTT on level
        If (V4CB.Mode = "ARQ" And (enmARQState = ARQState.TransmitACK Or enmARQState = ARQState.TransmitARQ)) _
          Or (V4CB.Mode = "FEC" And (enmXmtState = PlaybackState.TransmitFEC And Not V4CB.FECFullDuplex)) Then

          ' While transmitting, received audio is discarded, but the offset still advances so the
          ' next read starts after it.
          intNextCaptureOffset += bytNewData.Length
          intNextCaptureOffset = intNextCaptureOffset Mod intCaptureBufferSize

          If prgReceiveLevel.Value > 0 Then
            stsCaptureStatus.Value = 0
            stsCaptureStatus.ControlName = "prgReceiveLevel"
            queTNCStatus.Enqueue(stsCaptureStatus)
          End If

          ' While calling with PTT on, absolute 16-bit sample values are summed and counted to
          ' form the PTT-on noise average used at the latency test.
          If V4Session.Calling And blnPTT Then
            For intOffset As Integer = 0 To bytNewData.Length \ 2 - 1 Step 2
              dblPTTOnLevelSum += Math.Abs(CDbl(System.BitConverter.ToInt16(bytNewData, intOffset)))
              intPTTOnCount += 1
            Next
          End If

          Exit Sub
        End If

      Catch ex As Exception
        Exception("[ProcessCapturedData]1 Err:  " & ex.ToString)
        Exit Sub
      End Try

      'Update Receive Level
      Try

        Dim intPointer As Integer
        intPointer = 0

        ' Data is processed in 2048-byte blocks of 1024 16-bit samples; with 5000 bytes only 2
        ' blocks run, but the offset later advances by all 5000.
        For i As Integer = 1 To bytNewData.Length \ 2048

          Dim dblBufIn(1024 - 1) As Double

          'Re-initialize receive level variables here
          intMaxLevel = 0
          dblPTTOffLevelSum = 0.0

          'Calculate new video level for VU display
          For j As Integer = 0 To dblBufIn.Length - 1

            dblBufIn(j) = System.BitConverter.ToInt16(bytNewData, intPointer)

            'This code samples transmitter latency
            If V4Session.Calling = True And blnLatencyCalculated = False _
              And blnPTT = False Then
              dblPTTOffLevelSum += Math.Abs(dblBufIn(j))
            End If

            intMaxLevel = CInt(Math.Max(intMaxLevel, Math.Abs(dblBufIn(j))))
            intPointer += 2

          Next

          If V4Session.Calling = True And intPTTOnCount > 0 _
            And blnLatencyCalculated = False And blnPTT = False Then

            ' The receiver counts as back once the PTT-off block average exceeds 1.5 times the
            ' PTT-on average; with an on average of 200, an off average of 350 passes the 300
            ' threshold.
            If dblPTTOffLevelSum / 1024 > 1.5 * dblPTTOnLevelSum / intPTTOnCount Then
              If V4CB.V4DebugLog = True Then WriteDebug("Latency Calculated; PTTOffAvg: " & Format(dblPTTOffLevelSum / 1024, "####0.0") & "  PPTOnAvg: " & Format(dblPTTOnLevelSum / intPTTOnCount, "####0.0"))

              stsCaptureStatus.ControlName = "PTTLatency"
              intMeasuredTRLatency = CInt(Now.Subtract(dttPTTRelease).TotalMilliseconds)
              stsCaptureStatus.Text = "Measured T>R Latency: " & intMeasuredTRLatency.ToString & " ms"
              ' Latency above 250 ms is shown in salmon, otherwise green.
              If intMeasuredTRLatency > 250 Then
                stsCaptureStatus.BackColor = Color.LightSalmon
              Else
                stsCaptureStatus.BackColor = Color.LightGreen
              End If

              queTNCStatus.Enqueue(stsCaptureStatus)
              blnLatencyCalculated = True
              If V4CB.V4DebugLog = True Then WriteDebug(stsCaptureStatus.Text)
            Else
              ' Without the level jump within 1000 ms of PTT release, the measurement is abandoned
              ' and marked done.
              If Now.Subtract(dttPTTRelease).TotalMilliseconds > 1000 Then
                stsCaptureStatus.ControlName = "PTTLatency"
                stsCaptureStatus.Text = "Timeout on T>R Latency Neasurement"
                stsCaptureStatus.BackColor = Color.LightSalmon
                queTNCStatus.Enqueue(stsCaptureStatus)
                If V4CB.V4DebugLog = True Then WriteDebug("Timeout on T>R Latency Neasurement;  Insufficient background RX noise or > 1000 ms")
                blnLatencyCalculated = True
              End If
            End If

          End If

          intLevelCount += 1
          If intLevelCount > 9 Then   'Do this every 10 blocks
            ' The square root compresses the peak; a full-scale peak of 32767 gives 181, the cap.
            stsCaptureStatus.Value = Math.Min(CInt(Math.Sqrt(intMaxLevel)), 181)
            stsCaptureStatus.ControlName = "prgReceiveLevel"
            queTNCStatus.Enqueue(stsCaptureStatus)
            intLevelCount = 0
            intMaxLevel = 0
          End If

          ' If capture stops mid-loop, the method leaves without advancing intNextCaptureOffset.
          If blnSCCapturing = False Then Exit Sub

          ' Blocks reach the demodulator only when the active mode's state is not OffLine.
          If (V4CB.Mode = "FEC" And enmRcvState <> CaptureState.OffLine) _
            Or (V4CB.Mode = "ARQ" And enmARQState <> ARQState.OffLine) Then

            objV4Protocol.ProcessNewCapturedData(dblBufIn)

            If Me.WindowState <> FormWindowState.Minimized And blnClosing = False Then
              If rdoWaterfall.Checked = True Then
                UpdateWaterfall(dblBufIn)
              ElseIf rdoSpectrum.Checked = True Then
                UpdateSpectrum(dblBufIn)
              End If
            End If

          End If

        Next

        'Bump base pointer up
        intNextCaptureOffset += bytNewData.Length
        intNextCaptureOffset = intNextCaptureOffset Mod intCaptureBufferSize

      Catch ex As Exception
        Exception("[ProcessCapturedData]2 Err: " & ex.ToString())
      End Try

    End SyncLock

  End Sub

  Public ReadOnly Property CaptureDevices() As String
    Get
      Dim i As Integer
      Dim strCaptureDevices As String
      strCaptureDevices = ""
      cllCaptureDevices.Reset()
      For i = 0 To cllCaptureDevices.Count - 1
        ' Each entry is the device description, a hyphen and the last two characters of its driver
        ' GUID, joined with commas and upper-cased after the trailing comma is removed.
        strCaptureDevices += cllCaptureDevices.Item(i).Description.ToString.Trim() & "-" & cllCaptureDevices.Item(i).DriverGuid.ToString.Substring(cllCaptureDevices.Item(i).DriverGuid.ToString.Length - 2) & ","
      Next i
      Return strCaptureDevices.Substring(0, strCaptureDevices.Length - 1).ToUpper
    End Get
  End Property

  Public ReadOnly Property Codec() As Boolean
    Get
      ' Reports whether the sound card is currently capturing.
      Return blnSCCapturing
    End Get
  End Property

  Public ReadOnly Property PlaybackDevices() As String
    Get
      Dim i As Integer
      Dim strPlaybackDevices As String
      strPlaybackDevices = ""
      cllPlaybackDevices.Reset()
      For i = 0 To cllPlaybackDevices.Count - 1
        ' Built the same way as CaptureDevices, from the playback device collection.
        strPlaybackDevices += cllPlaybackDevices.Item(i).Description.ToString.Trim() & "-" & cllPlaybackDevices.Item(i).DriverGuid.ToString.Substring(cllPlaybackDevices.Item(i).DriverGuid.ToString.Length - 2) & ","
      Next i
      Return strPlaybackDevices.Substring(0, strPlaybackDevices.Length - 1).ToUpper
    End Get
  End Property


End Class
