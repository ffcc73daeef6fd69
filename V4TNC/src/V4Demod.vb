''' <summary>
''' The receiver's signal processing at 48000 samples a second and 1024 samples a symbol, so bin k
''' of a symbol-long DFT is k × 46.875 Hz and bin 32 is the nominal 1500 Hz pilot. Only the filter
''' keeps state, so a new instance costs next to nothing.
''' </summary>
Public Class V4Demod

    Private Const dblSampleRate As Double = 48000
    Private Const intSymbolSamples As Integer = 1024
    Private Const intLeaderWindow As Integer = 4096

    ''' <summary>
    ''' One cycle of cosine and sine in 1024 steps.
    ''' </summary>
    Private Shared ReadOnly dblCos(intSymbolSamples - 1) As Double
    Private Shared ReadOnly dblSin(intSymbolSamples - 1) As Double
    ''' <summary>
    ''' Two Butterworth biquads, a high-pass at 1000 Hz then a low-pass at 2000 Hz: b0 b1 b2 and
    ''' a1 a2 of each, a0 divided out.
    ''' </summary>
    Private Shared ReadOnly dblB(1, 2) As Double
    Private Shared ReadOnly dblA(1, 2) As Double
    Private dblFilterState(1, 1) As Double

    Shared Sub New()
        For intI As Integer = 0 To intSymbolSamples - 1
            dblCos(intI) = Math.Cos(2 * Math.PI * intI / intSymbolSamples)
            dblSin(intI) = Math.Sin(2 * Math.PI * intI / intSymbolSamples)
        Next
        SetBiquad(0, 1000, True)
        SetBiquad(1, 2000, False)
    End Sub

    Private Shared Sub SetBiquad(ByVal intSection As Integer, ByVal dblCornerHz As Double, ByVal blnHighPass As Boolean)
        Dim dblW As Double = 2 * Math.PI * dblCornerHz / dblSampleRate
        Dim dblAlpha As Double = Math.Sin(dblW) / (2 * Math.Sqrt(0.5))
        Dim dblA0 As Double = 1 + dblAlpha
        If blnHighPass Then
            dblB(intSection, 0) = (1 + Math.Cos(dblW)) / 2 / dblA0
            dblB(intSection, 1) = -(1 + Math.Cos(dblW)) / dblA0
        Else
            dblB(intSection, 0) = (1 - Math.Cos(dblW)) / 2 / dblA0
            dblB(intSection, 1) = (1 - Math.Cos(dblW)) / dblA0
        End If
        dblB(intSection, 2) = dblB(intSection, 0)
        dblA(intSection, 1) = -2 * Math.Cos(dblW) / dblA0
        dblA(intSection, 2) = (1 - dblAlpha) / dblA0
    End Sub

    ''' <summary>
    ''' Band-pass from 1000 to 2000 Hz, wide enough for the tones (1453 to 1594 Hz) tuned up to 200
    ''' Hz away. The filter carries on from where the previous call left off.
    ''' </summary>
    Public Function BPF1500B(ByVal dblSamples() As Double) As Double()
        Dim dblOut(dblSamples.Length - 1) As Double
        For intI As Integer = 0 To dblSamples.Length - 1
            Dim dblX As Double = dblSamples(intI)
            For intS As Integer = 0 To 1
                ' Transposed direct form II.
                Dim dblY As Double = dblB(intS, 0) * dblX + dblFilterState(intS, 0)
                dblFilterState(intS, 0) = dblB(intS, 1) * dblX - dblA(intS, 1) * dblY + dblFilterState(intS, 1)
                dblFilterState(intS, 1) = dblB(intS, 2) * dblX - dblA(intS, 2) * dblY
                dblX = dblY
            Next
            dblOut(intI) = dblX
        Next
        Return dblOut
    End Function

    ''' <summary>
    ''' Looks for the AM leader in the 4096 samples from intPtr, wrapping in the ring. It sets
    ''' dblPilotBin to the strongest tone within ±V4CB.Tuning Hz of 1500 Hz (a fractional bin), and
    ''' intPtrSymbol to the first symbol boundary at or after intPtr, where the leader's envelope
    ''' falls to zero. It returns 5000 × (pilot share of the energy)² × (envelope depth)² × (weakest
    ''' quarter's share of the strongest's energy): about 200 for a clean leader filling the window,
    ''' below 1 for noise, silence, data or steady tones, or a window that starts before the leader. It
    ''' also keeps V4Globals.intBusy at 3 while a tone stands out in the band, and lets it fall by one
    ''' a call otherwise.
    ''' </summary>
    Public Function SearchForAMLeader47B2(ByVal dblRing() As Double, ByVal intPtr As Integer, ByRef dblPilotBin As Double, ByRef intPtrSymbol As Integer) As Double

        Dim dblEnergy As Double = 0
        ' The energy of each of the window's four symbol-long quarters.
        Dim dblQuarter(3) As Double
        ' The 46.875 Hz component of the squared signal: the leader's envelope.
        Dim dblEnvelopeRe As Double = 0
        Dim dblEnvelopeIm As Double = 0
        ' The window moved down by 1500 Hz and summed 16 samples at a time (3000 a second).
        Dim dblMixRe(intLeaderWindow \ 16 - 1) As Double
        Dim dblMixIm(intLeaderWindow \ 16 - 1) As Double

        For intN As Integer = 0 To intLeaderWindow - 1
            Dim dblX As Double = dblRing((intPtr + intN) Mod dblRing.Length)
            dblEnergy += dblX * dblX
            dblQuarter(intN \ intSymbolSamples) += dblX * dblX
            dblEnvelopeRe += dblX * dblX * dblCos(intN Mod intSymbolSamples)
            dblEnvelopeIm -= dblX * dblX * dblSin(intN Mod intSymbolSamples)
            dblMixRe(intN \ 16) += dblX * dblCos((32 * intN) Mod intSymbolSamples)
            dblMixIm(intN \ 16) -= dblX * dblSin((32 * intN) Mod intSymbolSamples)
        Next
        If dblEnergy = 0 Then
            If V4Globals.intBusy > 0 Then V4Globals.intBusy -= 1
            Return 0
        End If

        ' The pilot: correlation power at quarter-bin steps within the tuning range.
        Dim intSteps As Integer = CInt(Math.Floor(4 * V4Globals.V4CB.Tuning * intSymbolSamples / dblSampleRate))
        Dim dblPower(2 * intSteps) As Double
        Dim intBest As Integer = 0
        For intStep As Integer = 0 To 2 * intSteps
            Dim dblAngle As Double = 2 * Math.PI * 16 * ((intStep - intSteps) / 4) / intSymbolSamples
            Dim dblRe As Double = 0
            Dim dblIm As Double = 0
            For intM As Integer = 0 To dblMixRe.Length - 1
                Dim dblC As Double = Math.Cos(dblAngle * intM)
                Dim dblS As Double = Math.Sin(dblAngle * intM)
                dblRe += dblMixRe(intM) * dblC + dblMixIm(intM) * dblS
                dblIm += dblMixIm(intM) * dblC - dblMixRe(intM) * dblS
            Next
            dblPower(intStep) = dblRe * dblRe + dblIm * dblIm
            If dblPower(intStep) > dblPower(intBest) Then intBest = intStep
        Next
        ' A parabola through the peak and its neighbours' magnitudes places the pilot between steps.
        Dim dblFraction As Double = 0
        If intBest > 0 And intBest < 2 * intSteps Then
            Dim dblLeft As Double = Math.Sqrt(dblPower(intBest - 1))
            Dim dblPeak As Double = Math.Sqrt(dblPower(intBest))
            Dim dblRight As Double = Math.Sqrt(dblPower(intBest + 1))
            If dblLeft - 2 * dblPeak + dblRight <> 0 Then dblFraction = 0.5 * (dblLeft - dblRight) / (dblLeft - 2 * dblPeak + dblRight)
        End If
        dblPilotBin = 32 + (intBest - intSteps + dblFraction) / 4

        ' 0.5 for a steady tone and 4/π² (0.405) for the leader; about 0.02 for noise.
        Dim dblConcentration As Double = dblPower(intBest) / (intLeaderWindow * dblEnergy)
        ' 0.5 for the leader's envelope; near 0 for constant-envelope signals.
        Dim dblDepth As Double = Math.Sqrt(dblEnvelopeRe ^ 2 + dblEnvelopeIm ^ 2) / dblEnergy
        ' Near 1 when the leader fills the window, as each quarter then holds one whole envelope
        ' cycle; near 0 when the first quarter comes before the leader, where the first boundary at
        ' or after intPtr would fall before the leader starts.
        Dim dblFill As Double = dblQuarter.Min / Math.Max(dblQuarter.Max, Double.Epsilon)

        If dblConcentration > 0.05 Then
            V4Globals.intBusy = 3
        ElseIf V4Globals.intBusy > 0 Then
            V4Globals.intBusy -= 1
        End If

        ' The envelope sin²(π(n - b)/1024) puts the phase of its 46.875 Hz component at
        ' π - 2πb/1024, so the boundary b samples on from intPtr is found from that phase.
        Dim intBoundary As Integer = CInt(intSymbolSamples * (Math.PI - Math.Atan2(dblEnvelopeIm, dblEnvelopeRe)) / (2 * Math.PI)) Mod intSymbolSamples
        intPtrSymbol = (intPtr + intBoundary) Mod dblRing.Length

        Return 5000 * dblConcentration ^ 2 * dblDepth ^ 2 * dblFill

    End Function

    ''' <summary>
    ''' The squared magnitude of the correlation of intCount samples from intStart (wrapping in the
    ''' array) with a tone at the fractional bin dblBin of an intCount-point DFT. dblNCOFreq is set to
    ''' that tone in Hz.
    ''' </summary>
    Public Function SQCorrelateReal(ByVal dblSamples() As Double, ByVal intStart As Integer, ByVal intCount As Integer, ByVal dblBin As Double, ByRef dblNCOFreq As Double) As Double
        Dim dblStep As Double = 2 * Math.PI * dblBin / intCount
        Dim dblRe As Double = 0
        Dim dblIm As Double = 0
        For intN As Integer = 0 To intCount - 1
            Dim dblX As Double = dblSamples((intStart + intN) Mod dblSamples.Length)
            dblRe += dblX * Math.Cos(dblStep * intN)
            dblIm -= dblX * Math.Sin(dblStep * intN)
        Next
        dblNCOFreq = dblBin * dblSampleRate / intCount
        Return dblRe * dblRe + dblIm * dblIm
    End Function

    ''' <summary>
    ''' Soft bits for a symbol from the energies of its four tones: bytI for the high bit (symbols 2
    ''' and 3) and bytQ for the low bit (symbols 1 and 3), 128 ± 100 × the energy balance. A clean
    ''' symbol gives 28 or 228; no energy at all gives 128, 128.
    ''' </summary>
    Public Sub FreqToSoftIQ(ByVal dblEnergies() As Double, ByRef bytI As Byte, ByRef bytQ As Byte)
        Dim dblTotal As Double = dblEnergies(0) + dblEnergies(1) + dblEnergies(2) + dblEnergies(3)
        bytI = 128
        bytQ = 128
        If dblTotal <= 0 Then Exit Sub
        bytI = CByte(128 + 100 * (dblEnergies(2) + dblEnergies(3) - dblEnergies(0) - dblEnergies(1)) / dblTotal)
        bytQ = CByte(128 + 100 * (dblEnergies(1) + dblEnergies(3) - dblEnergies(0) - dblEnergies(2)) / dblTotal)
    End Sub

    ''' <summary>
    ''' How far the last soft symbols are from a sync pattern. bytHistory is a ring of (I, Q) pairs
    ''' with the newest at intPtr, so the oldest is at intPtr + 2; pattern digits run oldest to
    ''' newest, digit d standing for I = 28 + 200 × (d \ 2) and Q = 28 + 200 × (d Mod 2). The result
    ''' is the root of the summed squared differences; an "X" digit is skipped.
    ''' </summary>
    Public Function ComputeIQHistoryRSSDistance(ByVal intPtr As Integer, ByVal bytHistory() As Byte, ByVal strPattern As String) As Double
        Dim dblSum As Double = 0
        For intDigit As Integer = 0 To strPattern.Length - 1
            Dim intValue As Integer = "0123".IndexOf(strPattern(intDigit))
            If intValue >= 0 Then
                Dim intSlot As Integer = (intPtr + 2 + 2 * intDigit) Mod bytHistory.Length
                dblSum += (CInt(bytHistory(intSlot)) - (28 + 200 * (intValue \ 2))) ^ 2 + (CInt(bytHistory(intSlot + 1)) - (28 + 200 * (intValue Mod 2))) ^ 2
            End If
        Next
        Return Math.Sqrt(dblSum)
    End Function

End Class
