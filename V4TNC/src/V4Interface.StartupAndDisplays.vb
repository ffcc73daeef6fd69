' Builds and runs the TNC's main window. The constructor gives the codec, protocol and DirectSound
' fields their starting values, and Load restores settings from the INI file and the command line,
' opens the TCP port and starts the codec when both audio devices are named. The closing handlers
' stop the codec and then save settings. WaitThread drives audio processing by calling
' ProcessCapturedData on each capture notification or timeout while blnSCCapturing is set.
' UpdateWaterfall turns samples into scrolling color rows, UpdateFrequencyConstellation draws I/Q
' points into a bitmap that DisplayConstellation paints, and RestartCaptureDevice rebuilds the
' capture buffer under objCodecLock.
#Region "Compiler Directives"
Option Explicit On
Option Strict On
#End Region
Imports System.IO
Imports System.Threading
Imports Microsoft.DirectX.DirectSound

Partial Public Class V4Interface
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Gives each shared field a defined starting value before InitializeComponent builds the
    ''' controls; objProcessNewDataLock and objCodecLock are the lock objects, and objV4Protocol
    ''' receives this form.
    ''' </summary>
    Public Sub New()
        bytWaveData = New Byte() {}
        blnFormClosing = False
        blnUseFiles = False
        blnEnableCaptureRestart = False
        blnInWaitThread = False
        blnWasSpectrum = False
        ' Bytes per capture notification; RestartCaptureDevice multiplies it by
        ' intNUMBERRECORDNOTIFICATIONS to size the capture buffer, so 4096 bytes is 2048 16-bit
        ' mono samples, about 42.7 ms at 48000 samples per second.
        intNotifySize = 4096
        intOneMinuteThroughput = 0
        intLoopCount = 0
        objProcessNewDataLock = New Object
        objCodecLock = New Object
        objVBViterbi = New Viterbi
        objEncoder = New V4EncodeDecode
        objV4Protocol = New V4Protocol(Me)
        objRH = New RegistrationHelper
        bufPlayback = Nothing
        cllCaptureDevices = New CaptureDevicesCollection
        cllPlaybackDevices = New DevicesCollection
        devSelectedPlaybackDevice = New Device
        objApplicationNotify = Nothing
        objCapture = Nothing
        objCaptureDeviceGuid = Guid.Empty
        objNotificationEvent = Nothing
        objPlayback = Nothing
        ' A VB array bound is the upper index, so this holds intNUMBERRECORDNOTIFICATIONS + 1
        ' position entries.
        stcPositionNotify = New BufferPositionNotify(intNUMBERRECORDNOTIFICATIONS) {}
        strTextToSend = ""
        strModePriorToTest = "ARQ"
        thrNotify = Nothing
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Keeps every fourth incoming sample in a static 2048-point buffer that persists across calls;
    ''' only when it is full does it run the FFT, add one 240-pixel row to the circular bitmap
    ''' bmpSpectrum and repaint pnlWaterfall with the rows unrolled so the newest is at the top.
    ''' </summary>
    Private Sub UpdateWaterfall(ByRef dblNewSamples() As Double)
        Static dblSampleBuffer(2047) As Double
        Static dblImagSamples(2047) As Double
        Static dblRealBuckets(2047) As Double
        Static dblImagBuckets(2047) As Double
        ' Fill position carried between calls; samples left in dblNewSamples after the buffer
        ' fills are dropped, not kept for the next block.
        Static intCaptureBufferPosition As Integer = 0
        Static dblMeanSpectrum(239) As Double
        Static dblMeanScale As Double

        Try
            'This collects a new 2048 samples to then process
            For intSampleIndex As Integer = 0 To dblNewSamples.Length - 1 Step 4
                dblSampleBuffer(intCaptureBufferPosition) = dblNewSamples(intSampleIndex)
                intCaptureBufferPosition += 1
                ' Stops mid-block once 2048 decimated samples are held; a 4096-sample block adds
                ' 1024, so two such calls fill the buffer.
                If intCaptureBufferPosition > 2047 Then Exit For
            Next intSampleIndex

            If intCaptureBufferPosition < 2048 Then Exit Sub      'Not enough new data to process FFT
            intCaptureBufferPosition = 0                          'Going to process, reset buffer

            Static objFFT As New V4FFT
            ' The imaginary input stays all zero, so this is a real-signal transform of 2048
            ' points.
            objFFT.FourierTransform(2048, dblSampleBuffer, dblImagSamples, dblRealBuckets, dblImagBuckets, False)

            'Convert complex values to power and average them
            dblMeanScale = 0
            For intIndex As Integer = 0 To dblMeanSpectrum.Length - 1
                ' Uses bins 140 through 379 only, one per pixel column. If the input is at the
                ' 48000 rate set in RestartCaptureDevice, decimation by 4 gives 12000 per second
                ' and a bin spacing of 12000 / 2048 = 5.859375 Hz, the divisor used for the tuning
                ' markers below.
                dblMeanSpectrum(intIndex) = Math.Pow(dblRealBuckets(intIndex + 140), 2) + Math.Pow(dblImagBuckets(intIndex + 140), 2)
                dblMeanScale += dblMeanSpectrum(intIndex)
            Next intIndex
            ' Log10 of the mean bin power, used to scale each pixel's brightness against the row's
            ' average.
            dblMeanScale = Math.Log10(dblMeanScale / dblMeanSpectrum.Length)
            Dim dblLogMagnitude As Double  'Temp for log10 of magnitude
            Dim colSpectrumPixel As Color   'temp for each pixel in a row
            'This adds a new row of 240 pixels to the bitmap
            For intIndex As Integer = 0 To dblMeanSpectrum.Length - 1
                ' The gain shrinks as the average rises: a mean power of 1e6 gives a scale of 6
                ' and a gain of 0.25 + 2.5 / 6 ≈ 0.667, so a bin of power 1e9 maps to about 6.0,
                ' which is not above 6.0 and lands in the Cyan band. Thresholds run from 4 to 7 in
                ' steps of 0.5.
                dblLogMagnitude = (0.25 + 2.5 / dblMeanScale) * Math.Log10(0.01 + dblMeanSpectrum(intIndex))
                If dblLogMagnitude > 7 Then
                    colSpectrumPixel = Color.Magenta
                ElseIf dblLogMagnitude > 6.5 Then
                    colSpectrumPixel = Color.Orange
                ElseIf dblLogMagnitude > 6.0 Then
                    colSpectrumPixel = Color.Khaki
                ElseIf dblLogMagnitude > 5.5 Then
                    colSpectrumPixel = Color.Cyan
                ElseIf dblLogMagnitude > 5.0 Then
                    colSpectrumPixel = Color.DeepSkyBlue
                ElseIf dblLogMagnitude > 4.5 Then
                    colSpectrumPixel = Color.RoyalBlue
                ElseIf dblLogMagnitude > 4 Then
                    colSpectrumPixel = Color.Navy
                Else
                    colSpectrumPixel = Color.Black
                End If
                ' Column 120 is the center marker and overrides the signal color.
                If intIndex = 120 Then
                    bmpSpectrum.SetPixel(intIndex, intWaterfallRow, Color.Tomato)
                ElseIf intIndex = 103 - (1 + Math.Round(V4CB.Tuning / 5.859375)) Or intIndex = 137 + (1 + Math.Round(V4CB.Tuning / 5.859375)) Then
                    bmpSpectrum.SetPixel(intIndex, intWaterfallRow, Color.Chartreuse)
                Else
                    bmpSpectrum.SetPixel(intIndex, intWaterfallRow, colSpectrumPixel)
                End If
            Next

            If bmpNewSpectrum IsNot Nothing Then bmpNewSpectrum.Dispose()
            ' A fresh bitmap for each row; the previous one is disposed first so GDI memory does
            ' not build up.
            bmpNewSpectrum = New Bitmap(bmpSpectrum.Width, bmpSpectrum.Height)

            Dim RectTop As Rectangle = New Rectangle(0, 0, bmpSpectrum.Width, bmpSpectrum.Height - intWaterfallRow)
            Dim RectBottom As Rectangle = New Rectangle(0, bmpSpectrum.Height - intWaterfallRow, bmpSpectrum.Width, intWaterfallRow)
            Dim graNewSpectrum As Graphics = Graphics.FromImage(bmpNewSpectrum)
            ' Rows from intWaterfallRow to the bottom (the newest row, then older ones) go to the
            ' top of the image, and the rows above intWaterfallRow, the oldest, go beneath them,
            ' so the picture scrolls down without moving pixels inside bmpSpectrum.
            graNewSpectrum.DrawImage(bmpSpectrum, RectTop, 0, intWaterfallRow, bmpSpectrum.Width, bmpSpectrum.Height - intWaterfallRow, GraphicsUnit.Pixel)
            graNewSpectrum.DrawImage(bmpSpectrum, RectBottom, 0, 0, bmpSpectrum.Width, intWaterfallRow, GraphicsUnit.Pixel)
            graNewSpectrum.Dispose()
            ' The panel Graphics is disposed and recreated for each row; graFrequency must already
            ' exist, otherwise the exception is logged by the Catch below.
            graFrequency.Dispose()

            graFrequency = Me.pnlWaterfall.CreateGraphics

            graFrequency.DrawImage(bmpNewSpectrum, 0, 0)

            ' Rows are written upward and wrap from 0 to the last row, which makes bmpSpectrum a
            ' ring buffer of rows.
            intWaterfallRow -= 1           'Move the next row index up a row in bitmap
            If intWaterfallRow < 0 Then
                intWaterfallRow = bmpSpectrum.Height - 1
            End If
        Catch exWaterfall As Exception
            V4Logs.Exception("[UpdateWaterfall] Err: " & exWaterfall.ToString)
        End Try
    End Sub

    'Updates the frequency constellation
    Friend Sub UpdateFrequencyConstellation(ByVal bytI As Byte, ByVal bytQ As Byte, ByVal intColor As Integer, Optional ByVal blnClear As Boolean = False)
        Dim dblScaleI As Double
        Dim dblScaleQ As Double
        Dim i As Integer
        Dim q As Integer
        Dim intRow, intCol As Integer
        Dim intX As Integer
        Dim intY As Integer

        If blnClosing Or Me.WindowState = FormWindowState.Minimized Then Exit Sub      'Exit if no longer the active window...
        ' Center index taken from the current bitmap; for 128 pixels, 127 \ 2 gives 63.
        intRow = (Me.bmpConstellation.Height - 1) \ 2
        intCol = (Me.bmpConstellation.Width - 1) \ 2

        If blnClear Then
            bmpConstellation = New Bitmap(128, 128)
            For intX = 0 To bmpConstellation.Width - 1
                For intY = 0 To bmpConstellation.Height - 1
                    'Default IQ constellation: RED dot and lines for the Center
                    If intY = intRow Or intX = intCol Then bmpConstellation.SetPixel(intX, intY, Color.Tomato)
                Next intY
            Next intX
        Else
            'Plot the new I & Q point relative to the center
            dblScaleI = 0
            dblScaleQ = 0
            ' Half scale around 128: bytI = 200 gives 63 + 36 = 99, bytI = 255 gives 63 +
            ' CInt(63.5) = 127 under banker's rounding, the last valid column, and bytI = 0 gives
            ' -1.
            i = intCol + CInt((bytI - 128) * 0.5)
            q = intRow + CInt((bytQ - 128) * 0.5)
            ' Skips points on the center lines so the cross stays intact, and points at column or
            ' row 0 or below; intColor values other than 1 and 2 draw nothing.
            If Not (i = intCol) And i > 0 And Not (q = intRow) And q > 0 Then
                If intColor = 1 Then
                    bmpConstellation.SetPixel(i, q, Color.Yellow)
                ElseIf intColor = 2 Then
                    bmpConstellation.SetPixel(i, q, Color.LightSalmon)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints bmpConstellation onto pnlConstellation through a newly created Graphics, disposing
    ''' the previous one; the black fill shows through the transparent pixels a new Bitmap starts
    ''' with.
    ''' </summary>
    Private Sub DisplayConstellation()
        If blnClosing Or Me.WindowState = FormWindowState.Minimized Then Exit Sub      'Exit if no longer the active window...
        Try
            If Not (IsNothing(graConstellation)) Then graConstellation.Dispose()      'Free old resource
            graConstellation = Me.pnlConstellation.CreateGraphics

            graConstellation.Clear(Color.Black)
            graConstellation.DrawImage(bmpConstellation, 0, 0)     'Draw the updated bitmap
        Catch
            V4Logs.Exception("[DisplayConstellation]  Err: " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Starts a blank 128 by 128 bitmap with a Tomato cross at 126 \ 2 = 63, the same center
    ''' UpdateFrequencyConstellation gets from 127 \ 2, then paints it; while closing or minimized
    ''' only the bitmap changes.
    ''' </summary>
    Public Sub ClearConstellation()
        Dim i As Integer
        Dim q As Integer
        Dim intRow, intCol As Integer
        bmpConstellation = New Bitmap(128, 128)

        intRow = (bmpConstellation.Height - 2) \ 2
        intCol = (bmpConstellation.Width - 2) \ 2
        For i = 0 To bmpConstellation.Width - 1
            For q = 0 To bmpConstellation.Height - 1
                If q = intRow Or i = intCol Then bmpConstellation.SetPixel(i, q, Color.Tomato)
            Next q
        Next i
        DisplayConstellation()
    End Sub
    ''' <summary>
    ''' Capture loop run on its own thread; blnInWaitThread reports that the loop is active, and
    ''' RestartCaptureDevice checks it before aborting the thread.
    ''' </summary>
    Private Sub WaitThread()
        blnSCCapturing = True
        blnInWaitThread = True
        Try
            While blnSCCapturing
                ' The 500 ms timeout makes the loop recheck blnSCCapturing at least twice a
                ' second, and ProcessCapturedData runs whether the event was signaled or the wait
                ' timed out.
                objNotificationEvent.WaitOne(500, True)
                ProcessCapturedData()
            End While
        Catch exWait As Exception
            V4Logs.Exception("[WaitThread] Err: " & exWait.ToString)
        End Try
        blnInWaitThread = False
    End Sub
    ''' <summary>
    ''' Runs after FormClosing has stopped the codec; closes the TCP port and saves squelch, filter
    ''' and display choices to the INI file.
    ''' </summary>
    Private Sub WMInterface_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        'Closing Form
        If Not (objV4Port Is Nothing) Then objV4Port.Close()
        objINIFile.WriteInteger("V4 TNC Form", "Squelch", V4CB.Squelch)
        objINIFile.WriteString("V4 TNC Form", "Filter", V4CB.UseFilter.ToString)
        objINIFile.WriteString("V4 TNC Form", "Spectrum", rdoSpectrum.Checked.ToString)
        objINIFile.WriteString("V4 TNC Form", "Waterfall", rdoWaterfall.Checked.ToString)
        If Me.Visible Then
            ' Negative coordinates, such as those Windows gives a minimized window, are not saved,
            ' so Load does not place the form off screen.
            If Me.Top >= 0 Then objINIFile.WriteInteger("V4 TNC Form", "Top", Me.Top)
            If Me.Left >= 0 Then objINIFile.WriteInteger("V4 TNC Form", "Left", Me.Left)
        End If
    End Sub
    ''' <summary>
    ''' A StopCodec failure is only logged and closing continues; blnClosing then makes the display
    ''' routines return early, followed by a half-second pause.
    ''' </summary>
    Private Sub WMInterface_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'Called before WMInterface_FormClosed...
        If Not StopCodec("") Then V4Logs.Exception("[V4Interface.FormClosing] Failure to Stop Codec")
        blnClosing = True
        Thread.Sleep(500)
    End Sub

    Private Sub WMInterface_Invalidated(ByVal sender As Object, ByVal e As System.Windows.Forms.InvalidateEventArgs) Handles Me.Invalidated

    End Sub

    Private Sub WMInterface_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Leave

    End Sub

    ''' <summary>
    ''' Startup order: folders, INI file, window position, host and port, codec and display
    ''' settings, fixed protocol defaults, registration check, TCP port, displays, then the codec if
    ''' both audio devices are configured.
    ''' </summary>
    Private Sub WMInterface_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Debug.Listeners.Add(New TextWriterTraceListener(Console.Out))
        Dim strCommandLine As String()
        Dim strReply As String

        ' strExecutionDirectory is joined without a separator, so it must already end with one.
        If Not Directory.Exists(strExecutionDirectory & "Logs") Then Directory.CreateDirectory(strExecutionDirectory & "Logs")
        If Not Directory.Exists(strExecutionDirectory & "Wav") Then Directory.CreateDirectory(strExecutionDirectory & "Wav")
        strWavDirectory = strExecutionDirectory & "Wav\"

        objINIFile = New IniFile()

        Me.Top = objINIFile.GetInteger("V4 TNC Form", "Top", 100)
        Me.Left = objINIFile.GetInteger("V4 TNC Form", "Left", 100)

        If Command() = "" Then
            V4CB.HostAddress = objINIFile.GetString("V4 TNC Form", "Host Address", "127.0.0.1")
            V4CB.TCPControlPort = objINIFile.GetInteger("V4 TNC Form", "TCP Control Port", 8510)
        Else
            'Command line: host address and TCP control port
            strCommandLine = Command.Split(" "c)
            If strCommandLine.Length = 2 AndAlso IsNumeric(strCommandLine(1).Trim) AndAlso (CInt(strCommandLine(1).Trim) >= 0 And CInt(strCommandLine(1).Trim) < 65535) Then
                V4CB.HostAddress = strCommandLine(0).Trim
                V4CB.TCPControlPort = CInt(strCommandLine(1).Trim)
            Else
                V4Logs.Exception("Error in command line syntax: " & Command)
                V4CB.HostAddress = objINIFile.GetString("V4 TNC Form", "Host Address", "127.0.0.1")
                V4CB.TCPControlPort = objINIFile.GetInteger("V4 TNC Form", "TCP Control Port", 8510)
            End If
        End If
        '-----------------------------------------Setup Codec Parameters
        V4CB.V4DebugLog = CBool(objINIFile.GetString("V4 TNC Form", "DebugLog", False.ToString()))
        V4CB.CaptureDevice = objINIFile.GetString("V4 TNC Form", "CaptureDevice", "")
        V4CB.PlaybackDevice = objINIFile.GetString("V4 TNC Form", "PlaybackDevice", "")
        V4CB.MyCall = objINIFile.GetString("V4 TNC Form", "MyCall", "")
        V4CB.RegKey = objINIFile.GetString("V4 TNC Form", "Registration", "")
        V4CB.UseFilter = CBool(objINIFile.GetString("V4 TNC Form", "Filter", "True"))
        rdoSpectrum.Checked = CBool(objINIFile.GetString("V4 TNC Form", "Spectrum", "False"))
        rdoWaterfall.Checked = CBool(objINIFile.GetString("V4 TNC Form", "Waterfall", "True"))
        rdoOff.Checked = Not (rdoSpectrum.Checked Or rdoWaterfall.Checked)
        ' The INI stores 314972 minus the count: a missing entry gives 0, and a stored 314960
        ' gives 12.
        intARQConnectionsMade = CInt(314972 - objINIFile.GetInteger("V4 TNC Form", "SC Cal offset", 314972))
        If V4CB.UseFilter Then
            ' Only the filter-on state changes the menu; otherwise the designer's font and text
            ' remain.
            mnuFilter.Font = New Font("Microsoft Sans Serif", 9.75!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            mnuFilter.Text = "Filter In"
        End If
        V4CB.AutoID = True
        V4CB.FECFullDuplex = False
        V4CB.DriveLevel = 100
        V4CB.Encoding = 7
        V4CB.Tuning = 100
        V4CB.ARQTimeout = 60           '60 seconds
        V4CB.EnbBusyBlock = False
        ChangeV4Mode("ARQ")
        intMaxSym47 = 126
        V4CB.Squelch = objINIFile.GetInteger("V4 TNC Form", "Squelch", 5)
        nudSquelch.Value = V4CB.Squelch
        V4CB.Visible = True
        ' Starts opposite to V4CB.Visible, so the two values differ at startup.
        blnLastVisible = Not V4CB.Visible
        V4CB.VOX = False                              'Starts in VOX = Disabled
        ' Matches VOX being disabled on the line above.
        intMinRtoTDelay = intMinRtoTDelayNoVox
        intLeaderLength = intBaseLeaderLength

        'Add version to the title of the form
        Me.Text = Me.Text & " " & Application.ProductVersion
        ' Registration is checked only for a valid callsign; otherwise blnIsRegistered keeps its
        ' earlier value.
        If IsValidCallsign(V4CB.MyCall) Then
            'Verify that the callsign and registration key are valid
            blnIsRegistered = objRH.IsValidRegistrationKey(V4CB.MyCall, V4CB.RegKey)
        End If

        tmrStartup.Start()
        Try
            ' A port that cannot be opened is logged and reported in a message box, and loading
            ' continues without it.
            objV4Port = New V4Port(Me)
        Catch
            V4Logs.Exception("[V4Main_Load] Port: " & V4CB.TCPControlPort.ToString & "   Err: " & Err.Description)
            MsgBox("There was an error in opening the TCP Port." & Chr(13) & "The port # (" & V4CB.TCPControlPort.ToString & ") may be in use!" & Chr(13) & "Check the WM Exception log for details.", MsgBoxStyle.Critical, "TCP Error!")
        End Try

        ClearConstellation()        '-----------Setup other default options not needed prior to creating objects.
        InititializeSpectrum(Color.Black)

        tmrPoll.Enabled = True        '---------------------------------Enable windows timer event(s)
        ' The codec starts only when both devices are named; its reply text and result are not
        ' used here, and the mode is set to ARQ again afterwards.
        If V4CB.PlaybackDevice <> "" And V4CB.CaptureDevice <> "" Then
            strReply = ""
            StartCodec(strReply)
            ChangeV4Mode("ARQ")
        End If
    End Sub

    ''' <summary>
    ''' Under objCodecLock, stops the wait loop, releases the old capture buffer, then finds the
    ''' configured device and starts a new looping 48000 Hz 16-bit mono buffer; returns True only if
    ''' a device matched and started without an exception.
    ''' </summary>
    Private Function RestartCaptureDevice() As Boolean      'Protected resource for audio codec
        Dim blnStarted As Boolean
        Dim objSCDesc As CaptureBufferDescription
        Dim strCDevices As String
        Dim intTemp As Integer
        Dim Ex As Exception
        SyncLock objCodecLock
            blnStarted = False
            objSCDesc = New CaptureBufferDescription

            If V4CB.V4DebugLog Then V4Logs.WriteDebug("[RestartCaptureDevice] Stop thrNotify with blnSCCapturing = False")
            ' Clearing the flag ends WaitThread's loop after its current wait of up to 500 ms; the
            ' one-second sleep allows for that before checking whether the loop is still running.
            blnSCCapturing = False
            Thread.Sleep(1000)

            If blnInWaitThread Then
                ' If the loop has not exited by then, the thread is aborted and joined for up to 3
                ' seconds.
                If thrNotify IsNot Nothing AndAlso thrNotify.IsAlive Then
                    If V4CB.V4DebugLog Then V4Logs.WriteDebug("[RestartCaptureDevice] Aborting thrNotify")
                    thrNotify.Abort()
                    Thread.Sleep(100)
                    thrNotify.Join(3000)
                End If
            Else
                If V4CB.V4DebugLog Then V4Logs.WriteDebug("[RestartCaptureDevice] blnInWaitThread = False, thrNotify ended.")
            End If
            thrNotify = Nothing
            ' The capture label turns LightSalmon while capture is down.
            lblCapture.BackColor = Color.LightSalmon

            Try
                If Not IsNothing(objCapture) Then objCapture.Stop()  ' then dispose resources
                If Not IsNothing(objCapture) Then objCapture.Dispose()
                objCapture = Nothing
                devCaptureDevice = Nothing
            Catch      'Causes problems in creating calls if an audio error is thrown (because not created yet)
                V4Logs.Exception("[RestartCaptureDevice] Error stopping objCapture: " & Err.Description)
            End Try

            Try
                strCDevices = CaptureDevices
                For intTemp = 0 To cllCaptureDevices.Count - 1
                    ' The device key is the trimmed description, a dash and the last two
                    ' characters of the driver GUID, upper-cased; V4CB.CaptureDevice is compared
                    ' as stored, so it must already be upper case, such as "MICROPHONE-3F".
                    If V4CB.CaptureDevice = (cllCaptureDevices.Item(intTemp).Description.ToString.Trim & "-" & cllCaptureDevices.Item(intTemp).DriverGuid.ToString.Substring(cllCaptureDevices.Item(intTemp).DriverGuid.ToString.Length - 2)).ToUpper Then
                        If V4CB.V4DebugLog Then V4Logs.WriteDebug("[RestartCaptureDevice] Restarting: " & V4CB.CaptureDevice)
                        objCaptureDeviceGuid = cllCaptureDevices.Item(intTemp).DriverGuid
                        devCaptureDevice = New Capture(objCaptureDeviceGuid)

                        stcSCFormat.SamplesPerSecond = 48000
                        stcSCFormat.Channels = 1
                        stcSCFormat.BitsPerSample = 16
                        stcSCFormat.BlockAlign = 2
                        ' 96000 = 48000 samples per second × 2 bytes per block.
                        stcSCFormat.AverageBytesPerSecond = 96000
                        stcSCFormat.FormatTag = WaveFormatTag.Pcm

                        objApplicationNotify = Nothing       ' dispose the existing object
                        objCapture = Nothing

                        ' The buffer holds intNUMBERRECORDNOTIFICATIONS slices of intNotifySize
                        ' bytes each.
                        intCaptureBufferSize = (intNotifySize * intNUMBERRECORDNOTIFICATIONS)
                        objSCDesc.BufferBytes = intCaptureBufferSize

                        stcSCFormat.FormatTag = WaveFormatTag.Pcm
                        objSCDesc.Format = stcSCFormat

                        If Not IsNothing(objCapture) Then
                            objCapture.Dispose()
                            objCapture = Nothing
                        End If

                        objCapture = New CaptureBuffer(objSCDesc, devCaptureDevice)

                        ' Reading restarts at the start of the new buffer.
                        intNextCaptureOffset = 0

                        ' Set before notifications are initialized and capture starts, so the flag
                        ' is already true once data can arrive.
                        blnSCCapturing = True
                        InititializeNotifications()
                        ' True makes the buffer loop, writing again from its start after reaching
                        ' the end.
                        objCapture.Start(True)
                        blnStarted = True
                        Exit For
                    End If
                Next intTemp
                ' A failed match is logged with the list of available devices, and the function
                ' returns False.
                If Not blnStarted Then V4Logs.Exception("[RestartCaptureDevice] Could not find DirectSound capture device " & V4CB.CaptureDevice & " from list:" & strCDevices)
            Catch Ex
                V4Logs.Exception("[RestartCaptureDevice] Err: " & Ex.ToString)
                blnStarted = False
            End Try
        End SyncLock
        Return blnStarted
    End Function
End Class
