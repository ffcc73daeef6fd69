' Holds the TNC's shared state as module-level globals: the ARQ, capture and playback state
' variables, timing settings, the outbound byte buffer with its pending queue and lock, and the
' per-connection Session counters that ClearSession resets and LogStats writes out. Outbound data
' arrives as byte arrays in quePendingOB, and DequeueOutboundPending appends them to bytOB under
' objbytOBLock, posting a Status item to queTNCStatus when the buffer length changes. Helper
' functions convert between strings and bytes, pack a callsign's SSID into one trailing character
' and back, append a CRC-8 to a byte array, turn a CRC byte into a four-digit sync ID, and check
' callsign formats.
Imports System.IO.Ports
Imports V4_TNC.V4Logs
Imports V4_TNC.V4Globals
Imports nsoftware.IPWorks

Public Module V4Globals

    Public objV4Mod As New V4Mod(256, 12000, 31)
    Public Enum ARQState
        OffLine = 0
        ISSSync = 1
        ISSWaitLeader = 2
        TransmitARQ = 3
        IRSWaitLeader = 4
        IRSSync = 5
        Receiving = 6
        TransmitACK = 7
        IRSWaitResidualIDF = 8
        ISSWaitResidualIDF = 9
    End Enum
    Public Enum CaptureState
        OffLine
        WaitLeader
        FrameSync
        Receiving
        WaitIRSProcess
        WaitISSProcess
    End Enum
    Public Enum PlaybackState
        OffLine
        Idle
        TransmitFEC
        LeaderSync_ISSWaitRunResidual
    End Enum

    ''' <summary>
    ''' Current receive, transmit and ARQ states; all three start OffLine.
    ''' </summary>
    Public enmRcvState As CaptureState = CaptureState.OffLine
    Public enmXmtState As PlaybackState = PlaybackState.OffLine
    Public enmARQState As ARQState = ARQState.OffLine

    Public blnPTT As Boolean
    Public blnCWIdSent As Boolean = False
    Public blnSCCapturing As Boolean = False
    Public blnEnableTestWaveFile As Boolean = False
    Public blnIsRegistered As Boolean = False
    Public blnAborting As Boolean = False
    Public blnIRStoISS As Boolean = False
    Public blnStartWaveStreamAfterDelay As Boolean = False
    Public blnDataRcvdWhileIRS As Boolean = False
    Public blnDisConReqRcvd As Boolean = False
    Public blnDisConFrameSent As Boolean = False
    Public blnDisConFrameQueued As Boolean = False
    Public blnDisConFrameACKed As Boolean = False
    Public blnSendingCWID As Boolean = False
    Public blnRequestCWID As Boolean = False
    Public blnIDLSentAsISS As Boolean = False

    Public intCaptureRange As Integer = 100
    Public intFECSpacing As Integer = 300
    Public intIDLCycle As Integer = 1800
    Public intARQSpacing As Integer = 2000
    Public intLeaderExtension As Integer = 6
    Public intBaseLeaderLength As Integer = 8
    Public intLeaderLength As Integer = 14
    Public intPeakAmplitude As Integer = 30000
    Public intBusy As Integer
    Public intMaxSym47 As Integer = 126
    Public intDisconnectTimeout As Integer = 60
    Public intMinRtoTDelayNoVox As Integer = 300
    Public intMinRtoTDelay As Integer = 300
    Public intMeasuredPTTHold As Integer
    Public intMeasuredTRLatency As Integer
    Public intARQConnectionsMade As Integer
    Public intSNCounts As Integer
    Public intSNSum As Integer
    Public intCorsPtr As Integer

    ''' <summary>
    ''' Outbound byte buffer, declared with upper bound -1 so it starts empty; it is grown and
    ''' cleared only under objbytOBLock.
    ''' </summary>
    Public bytOB(-1) As Byte
    Public bytOBFrameInProcess(16) As Byte

    Public V4CB As V4ControlBlock
    Public V4Session As Session

    Public memWaveStream As IO.MemoryStream
    Public objINIFile As IniFile
    Public objPTTSerialPort As System.IO.Ports.SerialPort
    Public objV4Port As V4Port
    Public objRSLock As New Object
    Public objSavedPropertiesLock As New Object
    Public objbytOBLock As New Object

    ''' <summary>
    ''' Both queues are wrapped with Queue.Synchronized, so single Enqueue and Dequeue calls can be
    ''' made from different threads without extra locking.
    ''' </summary>
    Public queTNCStatus As Queue = Queue.Synchronized(New Queue)
    Public quePendingOB As Queue = Queue.Synchronized(New Queue)

    Public dblLastPilotBin As Double = 0
    ''' <summary>
    ''' Two-dimensional array of 100 by 4 doubles, since VB bounds are inclusive upper bounds.
    ''' </summary>
    Public dblCors(99, 3) As Double
    Public dblMag2(5) As Double
    Public dttLastBusy As DateTime
    Public dttLastClear As DateTime
    Public dttLastSearch4Leader As DateTime
    Public dttPTTRelease As DateTime
    Public dttDisconnectRequested As DateTime
    Public dttLastSyncDetected As DateTime
    Public dttDisconnecACKRcvd As DateTime


    Public strLogsDirectory As String
    ''' <summary>
    ''' The trailing backslash lets callers append a file name directly.
    ''' </summary>
    Public strExecutionDirectory As String = Application.StartupPath & "\"
    Public strProductVersion As String = Application.ProductVersion

    Public strDetectedFrame As String
    Public strLastWav As String = ""
    Public strSessionID As String = "0000"
    Public strWavDirectory As String

    ''' <summary>
    ''' Structure of configuration values; because it is a value type, assigning V4CB to another
    ''' variable copies every field.
    ''' </summary>
    Public Structure V4ControlBlock
        Dim AutoID As Boolean
        Dim ARQTimeout As Integer
        Dim CaptureDevice As String
        Dim DriveLevel As Integer
        Dim Encoding As Integer
        Dim HostAddress As String
        Dim MyCall As String
        Dim PlaybackDevice As String
        Dim Mode As String
        Dim RegKey As String
        Dim Squelch As Integer
        Dim Visible As Boolean
        Dim TCPControlPort As Integer
        Dim V4DebugLog As Boolean
        Dim VOX As Boolean
        Dim Tuning As Integer
        Dim FECFullDuplex As Boolean
        Dim EnbBusyBlock As Boolean
        Dim UseFilter As Boolean
    End Structure

    ''' <summary>
    ''' Status item posted to queTNCStatus; a fresh local of this type has BackColor at its default,
    ''' Value 0 and empty strings until set.
    ''' </summary>
    Public Structure Status
        Dim BackColor As System.Drawing.Color
        Dim ControlName As String
        Dim Text As String
        Dim Value As Integer
    End Structure
    ''' <summary>
    ''' Per-connection counters; V4Session is a module field, so statements like V4Session.ACKs += 1
    ''' update the shared copy in place.
    ''' </summary>
    Public Structure Session
        Dim FramesSent As Integer
        Dim LeadersDetected As Integer
        Dim FECSyncs As Integer
        Dim ACKs As Integer
        Dim NAKs As Integer
        Dim IDLs As Integer
        Dim GoodCRCs As Integer
        Dim FailedCRCs As Integer
        Dim AccumlatedFrameAdjust As Integer
        Dim SyncFails As Integer
        Dim Connected As Boolean
        Dim SessionID As String
        Dim StartTimeUTC As DateTime
        Dim ConnectedCall As String
        Dim RoundTripDelay As Integer
        Dim LastGoodDecode As DateTime
        Dim Calling As Boolean
        Dim TargetCQ As Boolean
        Dim MEMARQRecoveries As Integer
        Dim MEMARQUpdates As Integer
        Dim LastFrameACKed As Boolean
        Dim IRSISSTurnovers As Integer
        Dim SNCounts As Integer
        Dim SNSum As Integer
        Dim ScoreSum As Integer
    End Structure

    ''' <summary>
    ''' Returns the session counters to zero, records the new start time in UTC, and also resets the
    ''' module-level ARQ spacing to its initial 2000, the measured PTT hold and three disconnect
    ''' flags.
    ''' </summary>
    Public Sub ClearSession()
        V4Session.FramesSent = 0
        V4Session.LeadersDetected = 0
        V4Session.FECSyncs = 0
        V4Session.ACKs = 0
        V4Session.NAKs = 0
        V4Session.IDLs = 0
        V4Session.GoodCRCs = 0
        V4Session.FailedCRCs = 0
        V4Session.AccumlatedFrameAdjust = 0
        V4Session.SyncFails = 0
        V4Session.IRSISSTurnovers = 0
        V4Session.Connected = False
        V4Session.SessionID = "XXXX"
        Debug.WriteLine("ClearSession: Session ID: " & V4Session.SessionID)
        V4Session.StartTimeUTC = DateTime.UtcNow
        V4Session.ConnectedCall = ""
        V4Session.RoundTripDelay = 0
        V4Session.LastGoodDecode = Now
        V4Session.Calling = False
        V4Session.TargetCQ = False
        V4Session.MEMARQRecoveries = 0
        V4Session.MEMARQUpdates = 0
        intARQSpacing = 2000
        intMeasuredPTTHold = 0
        V4Session.LastFrameACKed = False
        blnDisConReqRcvd = False
        blnDisConFrameSent = False
        blnDisConFrameQueued = False
        V4Session.SNCounts = 0
        V4Session.SNSum = 0
        V4Session.ScoreSum = 0
    End Sub

    ''' <summary>
    ''' Packs the SSID into one trailing hex character: "W1AW" becomes "W1AW0", "w1aw-5" becomes
    ''' "W1AW5" and "W1AW-12" becomes "W1AWC".
    ''' </summary>
    Public Function CompressSSID(ByVal strCallsign As String) As String

        Dim intN As Integer

        If IsNothing(strCallsign) Then Return ""
        ' Nothing and one-character input give an empty result rather than an exception.
        If strCallsign.Length < 2 Then Return ""

        Try
            If strCallsign.IndexOf("-") = -1 Then
                ' With no SSID, "0" is appended, the same character an explicit "-0" produces.
                Return strCallsign.ToUpper.Trim & "0"
            End If
            ' A non-numeric SSID makes CInt throw, which the Catch turns into an empty result.
            intN = CInt(strCallsign.Substring(strCallsign.Trim.IndexOf("-") + 1).Trim)
            ' SSIDs outside 0 to 15 have no single hex digit, so they return an empty string.
            If intN >= 0 And intN <= 15 Then
                Return strCallsign.Substring(0, strCallsign.IndexOf("-")).ToUpper & "0123456789ABCDEF".Substring(intN, 1)
            End If
            Return ""
        Catch ex As Exception
            Exception("[CompressSSID] Err: " & ex.ToString)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reverses CompressSSID: "W1AWC" gives "W1AW-12", "W1AW5" gives "W1AW-5" and "W1AW0" gives
    ''' "W1AW" with no suffix.
    ''' </summary>
    Public Function UnCompressSSID(ByVal strCompressedCall As String) As String

        Dim intN As Integer
        Dim strSSID As String

        Try
            If strCompressedCall = "" Then
                Return ""
            End If

            strSSID = strCompressedCall.Substring(strCompressedCall.Length - 1, 1)
            If strSSID = "0" Then
                Return strCompressedCall.Substring(0, strCompressedCall.Length - 1)
            End If
            ' IndexOf is case-sensitive, so a lower-case or non-hex last character gives -1 and
            ' falls through to the empty result.
            intN = "0123456789ABCDEF".IndexOf(strSSID)
            If intN > 0 And intN <= 15 Then
                Return strCompressedCall.Substring(0, strCompressedCall.Length - 1) + "-" & intN.ToString
            End If
            Return ""
        Catch ex As Exception
            Exception("[UnCompressSSID] Compressed Call=" & strCompressedCall & "  Err: " & ex.ToString)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Converts each character to one byte using Asc; an empty string yields an empty array.
    ''' </summary>
    Public Function GetBytes(ByVal strText As String) As Byte()

        Dim bytRet(strText.Length - 1) As Byte
        Dim intI As Integer = 0

        For intI = 0 To bytRet.Length - 1
            bytRet(intI) = Asc(strText.Substring(intI, 1))
        Next

        Return bytRet

    End Function

    ''' <summary>
    ''' Builds a string from bytes intFirst through intLast inclusive, dropping zero bytes; for
    ''' example {65, 0, 66} gives "AB".
    ''' </summary>
    Public Function GetString(ByVal bytBuffer() As Byte, Optional ByVal intFirst As Integer = 0, Optional ByVal intLast As Integer = -1) As String

        If intFirst > bytBuffer.GetUpperBound(0) Then
            Return ""
        End If
        ' An intLast of -1, or one past the end, is clamped to the last index; if intFirst ends up
        ' above intLast the loop does not run and "" is returned.
        If intLast = -1 Or intLast > bytBuffer.GetUpperBound(0) Then
            intLast = bytBuffer.GetUpperBound(0)
        End If

        Dim sbRet As New Text.StringBuilder
        Dim bytChar As Byte
        Dim N As Integer

        For N = intFirst To intLast
            bytChar = bytBuffer(N)
            If bytChar <> 0 Then sbRet.Append(Chr(bytChar))
        Next

        Return sbRet.ToString

    End Function

    ''' <summary>
    ''' Computes a CRC-8 over Data, most significant bit first, starting from a remainder of
    ''' &amp;HFF, and appends it as one extra byte; the array is replaced through ByRef.
    ''' </summary>
    Public Sub GenCRC8(ByRef Data() As Byte)

        Const Polynomial As Int32 = 198
        Const HIBIT As Byte = 128

        Dim intRem As Integer = &HFF
        Dim bytDat As Byte

        For Each bytDat In Data
            For i As Integer = 7 To 0 Step -1
                Dim Bit As Boolean = (bytDat And CByte(2 ^ i)) <> 0
                ' Each data bit is shifted into the low end of the remainder; when the bit shifted
                ' out of the top was set, the result is XORed with the polynomial.
                If (intRem And HIBIT) = HIBIT Then
                    If Bit Then intRem = &HFF And (1 + 2 * intRem) Else intRem = &HFF And (2 * intRem)
                    intRem = intRem Xor Polynomial
                Else
                    If Bit Then intRem = &HFF And (1 + 2 * intRem) Else intRem = &HFF And (2 * intRem)
                End If
            Next
        Next

        ' ReDim Preserve to upper bound Data.Length grows the array by exactly one element, which
        ' then holds the CRC.
        ReDim Preserve Data(Data.Length)
        Data(Data.Length - 1) = intRem And &HFF

    End Sub

    ''' <summary>
    ''' UTC time to the minute; TimestampEx adds seconds.
    ''' </summary>
    Public Function Timestamp() As String

        Return Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm")

    End Function

    Public Function TimestampEx() As String

        Return Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss")

    End Function

    ''' <summary>
    ''' Limits the base call to 7 characters before any SSID, then accepts it if it passes either
    ''' the ham or the MARS pattern check.
    ''' </summary>
    Public Function IsValidCallsign(ByVal strCallsign As String) As Boolean

        If strCallsign.IndexOf("-") = -1 Then
            If strCallsign.Trim.Length > 7 Then Return False
        Else
            ' With an SSID, a dash after index 7 means the base call is longer than 7 characters.
            If strCallsign.IndexOf("-") > 7 Then Return False
        End If

        If IsValidHamCallsign(strCallsign) Then
            Return True
        End If

        If IsValidMARSCallsign(strCallsign) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Works on an upper-cased, trimmed copy; each regex checks only the start of the call, and the
    ''' first prefix that matches decides the result through IsValidSSID.
    ''' </summary>
    Public Function IsValidHamCallsign(ByVal strCallsign As String) As Boolean

        strCallsign = strCallsign.ToUpper.Trim
        Dim intI As Integer = strCallsign.IndexOf("-")

        If intI = -1 Then
            ' Without an SSID the call must be 3 to 6 characters; the 9-character limit below
            ' leaves room for a suffix such as "-15".
            If strCallsign.Length < 3 Or strCallsign.Length > 6 Then Return False
        Else
            If strCallsign.Length < 3 Or strCallsign.Length > 9 Then Return False
        End If

        Dim objREGEX As New System.text.RegularExpressions.Regex("^[A-Z][A-Z][0-9][A-Z]")
        If objREGEX.IsMatch(strCallsign) Then
            Return IsValidSSID(strCallsign)
        End If

        ' For example, "G4ABC" fails the two-letter prefix above but matches letter, digit, letter
        ' here.
        objREGEX = New System.Text.RegularExpressions.Regex("^[A-Z][0-9][A-Z]")
        If objREGEX.IsMatch(strCallsign) Then
            Return IsValidSSID(strCallsign)
        End If


        objREGEX = New System.Text.RegularExpressions.Regex("^[A-Z][0-9][0-9][A-Z]")
        If objREGEX.IsMatch(strCallsign) Then
            Return IsValidSSID(strCallsign)
        End If

        objREGEX = New System.Text.RegularExpressions.Regex("^[0-9][A-Z][0-9][A-Z]")
        If objREGEX.IsMatch(strCallsign) Then
            Return IsValidSSID(strCallsign)
        End If

        objREGEX = New System.Text.RegularExpressions.Regex("^[0-9][A-Z][A-Z][0-9][A-Z]")
        If objREGEX.IsMatch(strCallsign) Then
            Return IsValidSSID(strCallsign)
        End If

        objREGEX = New System.Text.RegularExpressions.Regex("^[A-Z][A-Z][0-9]")
        If objREGEX.IsMatch(strCallsign) Then
            Return IsValidSSID(strCallsign)
        End If

        ' Calls matching none of the ham prefixes get one more try as a UK cadet call.
        Return IsValidUKCadetCallsign(strCallsign)

    End Function

    ''' <summary>
    ''' Calls starting with M are rejected here and are left to the UK cadet check; when the pattern
    ''' does not match, the function returns the default False.
    ''' </summary>
    Public Function IsValidMARSCallsign(ByVal strCallsign As String) As Boolean

        strCallsign = strCallsign.ToUpper

        If strCallsign.StartsWith("M") Then Return False

        Dim objREGEX As New System.text.RegularExpressions.Regex("^[A-Z][A-Z][A-Z][0-9]")
        If objREGEX.IsMatch(strCallsign) Then
            Return IsValidSSID(strCallsign)
        End If

    End Function

    ''' <summary>
    ''' Accepts M followed by two letters and a digit, then checks the SSID; with no match it
    ''' returns the default False.
    ''' </summary>
    Public Function IsValidUKCadetCallsign(ByVal strCallsign As String) As Boolean

        strCallsign = strCallsign.ToUpper
        Dim objREGEX As New System.Text.RegularExpressions.Regex("^[M][A-Z][A-Z][0-9]")

        If objREGEX.IsMatch(strCallsign) Then
            Return IsValidSSID(strCallsign)
        End If

    End Function

    ''' <summary>
    ''' No dash means no SSID, which is accepted; otherwise the call must end in -0 through -15.
    ''' </summary>
    Public Function IsValidSSID(ByVal strCallsign As String) As Boolean

        If strCallsign.IndexOf("-") = -1 Then Return True
        If strCallsign.EndsWith("-0") Or strCallsign.EndsWith("-1") Or strCallsign.EndsWith("-2") Or strCallsign.EndsWith("-3") Or _
            strCallsign.EndsWith("-4") Or strCallsign.EndsWith("-5") Or strCallsign.EndsWith("-6") Or strCallsign.EndsWith("-7") Or _
            strCallsign.EndsWith("-8") Or strCallsign.EndsWith("-9") Or strCallsign.EndsWith("-10") Or strCallsign.EndsWith("-11") Or _
            strCallsign.EndsWith("-12") Or strCallsign.EndsWith("-13") Or strCallsign.EndsWith("-14") Or strCallsign.EndsWith("-15") Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Discards all outbound data: pending chunks are first moved into bytOB and then the buffer is
    ''' emptied, so nothing queued before the call survives.
    ''' </summary>
    Public Sub ClearOBQueue()

        ' Under objbytOBLock, so a DequeueOutboundPending on another thread never copies into a
        ' buffer replaced halfway.
        SyncLock objbytOBLock
            ' SyncLock is re-entrant on the same thread, so the nested lock inside
            ' DequeueOutboundPending does not block here.
            DequeueOutboundPending()
            ReDim bytOB(-1)
        End SyncLock

        Dim objStatus As V4Globals.Status

        With objStatus
            .ControlName = "txtOBQueue"
            ' Reports the now-empty buffer, so the displayed count drops to 0.
            .Text = "OB Queue: " & bytOB.Length.ToString
        End With
        queTNCStatus.Enqueue(objStatus)

    End Sub

    ''' <summary>
    ''' Appends each pending chunk to the end of bytOB in the order queued; intArrayLength tracks
    ''' where the next chunk is copied.
    ''' </summary>
    Public Sub DequeueOutboundPending()

        Dim bytPartial() As Byte
        ' Static, starting at -1, so the first call always posts a status and later calls post
        ' only when the length has changed.
        Static intLastReportedLength As Integer = -1
        Dim objstatus As V4Globals.Status

        SyncLock objbytOBLock

            Dim intArrayLength As Integer = bytOB.Length

            While quePendingOB.Count > 0
                bytPartial = CType(quePendingOB.Dequeue, Byte())
                ' The new upper bound is old length plus chunk length minus one, making room for
                ' exactly the chunk; a 3-byte buffer and a 2-byte chunk give 5 bytes.
                ReDim Preserve bytOB(bytOB.Length + bytPartial.Length - 1)
                Array.Copy(bytPartial, 0, bytOB, intArrayLength, bytPartial.Length)
                intArrayLength = bytOB.Length
            End While

        End SyncLock

        If intLastReportedLength <> bytOB.Length Then
            With objstatus
                .ControlName = "txtOBQueue"
                .Text = "OB Queue: " & bytOB.Length.ToString
            End With

            intLastReportedLength = bytOB.Length
            queTNCStatus.Enqueue(objstatus)
        End If

    End Sub

    ''' <summary>
    ''' Splits the byte into four 2-bit fields, highest first, and writes each as a digit 0 to 3;
    ''' for example &amp;HB4 (10110100) gives "2310".
    ''' </summary>
    Public Function CRC8ToSyncID(ByVal bytCRC As Byte) As String

        Dim bytMask As Byte = &HC0
        Dim strRet As String = ""
        Dim intV As Integer

        For intI As Integer = 0 To 3
            ' The mask moves right two bits per pass and the shift falls 6, 4, 2, 0, so each field
            ' lands in the low two bits before lookup.
            intV = (bytCRC And bytMask) >> ((2 * (3 - intI)) And 7)
            strRet = strRet & "0123".Substring(intV, 1)
            bytMask = bytMask >> 2
        Next

        Return strRet

    End Function

    ''' <summary>
    ''' Writes the session counters to the debug log only while V4Session.Connected is True.
    ''' </summary>
    Public Sub LogStats()

        If V4Session.Connected = False Then Exit Sub

        WriteDebug("Session Stats: *******************************")
        WriteDebug("   Connected Call sign: " & V4Session.ConnectedCall)
        WriteDebug("   Frames Sent = " & V4Session.FramesSent.ToString)
        WriteDebug("   Leaders Det = " & V4Session.LeadersDetected.ToString)
        WriteDebug("   Accumlated Frame Adjust = " & V4Session.AccumlatedFrameAdjust.ToString)
        WriteDebug("   FEC Syncs = " & V4Session.FECSyncs.ToString)
        WriteDebug("   ACK Syncs = " & V4Session.ACKs.ToString)
        WriteDebug("   NAK Syncs = " & V4Session.NAKs.ToString)
        WriteDebug("   IDL Syncs = " & V4Session.IDLs.ToString)
        WriteDebug("   Sync Fails = " & V4Session.SyncFails.ToString)
        ' Both averages divide a running sum by the S/N sample count and are formatted to one
        ' decimal place.
        WriteDebug("   Avg S/N dB = " & Format(V4Session.SNSum / V4Session.SNCounts, "##0.0"))
        WriteDebug("   Avg Score = " & Format(V4Session.ScoreSum / V4Session.SNCounts, "##0.0"))
        WriteDebug("   Measured Round Trip: " & V4Session.RoundTripDelay.ToString & " ms")
        WriteDebug("   Good Sumchecks = " & V4Session.GoodCRCs.ToString)
        WriteDebug("   Failed Sumchecks = " & V4Session.FailedCRCs.ToString)
        WriteDebug("   MEMARQ Recoveries = " & V4Session.MEMARQRecoveries.ToString)
        WriteDebug("   MEMARQ Updates = " & V4Session.MEMARQUpdates.ToString)
        WriteDebug("   IRS<>ISS Link turnovers = " & V4Session.IRSISSTurnovers.ToString)
        WriteDebug("********************************************")

    End Sub

End Module
