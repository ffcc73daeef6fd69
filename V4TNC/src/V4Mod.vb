''' <summary>
''' Makes the V4 audio: 4-FSK data frames and ACK, NAK and IDL frames, each behind an AM leader, the
''' CW ID and the two tone test. Every wave replaces memWaveStream as a mono 16-bit RIFF file with
''' peaks of intPeakAmplitude, and is also written to the given path when blnEnableTestWaveFile is
''' set.
''' </summary>
Public Class V4Mod

    Private intSamplesPerSymbol As Integer
    Private intSampleRate As Integer
    Private intSymbol0Bin As Integer

    ''' <summary>
    ''' Letter, then its dots and dashes.
    ''' </summary>
    Private Shared ReadOnly strMorse() As String = {"A.-", "B-...", "C-.-.", "D-..", "E.", "F..-.", "G--.", "H....", "I..", "J.---", "K-.-", "L.-..", "M--", "N-.", "O---", "P.--.", "Q--.-", "R.-.", "S...", "T-", "U..-", "V...-", "W.--", "X-..-", "Y-.--", "Z--..",
        "0-----", "1.----", "2..---", "3...--", "4....-", "5.....", "6-....", "7--...", "8---..", "9----.", "/-..-."}

    ''' <summary>
    ''' Symbol s (0 to 3) is the tone at bin intSymbol0Bin + s of a symbol-long DFT. With 256 samples
    ''' a symbol at 12000 Hz and bin 31 that is 1453.125, 1500, 1546.875 and 1593.75 Hz at 46.875
    ''' baud. Each symbol holds a whole number of cycles, so tones join without phase steps.
    ''' </summary>
    Public Sub New(ByVal intSamplesPerSymbol As Integer, ByVal intSampleRate As Integer, ByVal intSymbol0Bin As Integer)
        Me.intSamplesPerSymbol = intSamplesPerSymbol
        Me.intSampleRate = intSampleRate
        Me.intSymbol0Bin = intSymbol0Bin
    End Sub

    ''' <summary>
    ''' A data frame: leader, the sync word "1302" with the session ID, then the data symbols.
    ''' </summary>
    Public Sub Mod1Car4FSK47B(ByVal strFilename As String, ByVal bytSymbols() As Byte)
        Dim lstWave As New List(Of Double)
        AddLeaderAndSync(lstWave, "1302" & V4Session.SessionID)
        For Each bytSymbol As Byte In bytSymbols
            AddSymbol(lstWave, bytSymbol, False)
        Next
        WriteWave(strFilename, lstWave)
        strLastWav = "V4FSK Data"
    End Sub

    ''' <summary>
    ''' A frame of leader and sync word only: "0123" for ACK, "3210" for IDL, else "2031" for NAK,
    ''' each followed by strSessionID.
    ''' </summary>
    Public Sub Mod1Car4FSKAckNakIDL(ByVal strFilename As String, ByVal blnACK As Boolean, ByVal blnIDL As Boolean, ByVal strSessionID As String)
        Dim lstWave As New List(Of Double)
        If blnACK Then
            AddLeaderAndSync(lstWave, "0123" & strSessionID)
            strLastWav = "V4FSK ACK"
        ElseIf blnIDL Then
            AddLeaderAndSync(lstWave, "3210" & strSessionID)
            strLastWav = "V4FSK IDL"
        Else
            AddLeaderAndSync(lstWave, "2031" & strSessionID)
            strLastWav = "V4FSK NAK"
        End If
        WriteWave(strFilename, lstWave)
    End Sub

    ''' <summary>
    ''' The ID in Morse at 20 words a minute on the 1500 Hz tone, keyed with 5 ms ramps. Characters
    ''' without a Morse code are left out.
    ''' </summary>
    Public Sub CWID(ByVal strID As String)
        Dim intDot As Integer = CInt(1.2 / 20 * intSampleRate)
        Dim lstWave As New List(Of Double)
        For Each chrID As Char In strID.ToUpper
            If chrID = " "c Then AddKeying(lstWave, 4 * intDot, False) ' 3 after the last letter make 7
            For Each strCode As String In strMorse
                If strCode(0) = chrID Then
                    For Each chrElement As Char In strCode.Substring(1)
                        AddKeying(lstWave, If(chrElement = "-"c, 3, 1) * intDot, True)
                        AddKeying(lstWave, intDot, False)
                    Next
                    AddKeying(lstWave, 2 * intDot, False)
                End If
            Next
        Next
        WriteWave("", lstWave)
    End Sub

    ''' <summary>
    ''' Five seconds of the two outer 4-FSK tones at equal level.
    ''' </summary>
    Public Sub TwoToneTest()
        Dim lstWave As New List(Of Double)
        For intN As Integer = 0 To 5 * intSampleRate - 1
            lstWave.Add(intPeakAmplitude / 2 * (Tone(0, intN) + Tone(3, intN)))
        Next
        WriteWave("", lstWave)
    End Sub

    ''' <summary>
    ''' The leader is intLeaderLength symbols of symbol 1's tone (1500 Hz) whose amplitude falls to
    ''' zero at every symbol boundary, so a receiver finds both its frequency and the symbol timing.
    ''' Then each sync digit is sent as that symbol; a wildcard "X" is sent as symbol 0.
    ''' </summary>
    Private Sub AddLeaderAndSync(ByVal lstWave As List(Of Double), ByVal strSync As String)
        For intI As Integer = 1 To intLeaderLength
            AddSymbol(lstWave, 1, True)
        Next
        For Each chrDigit As Char In strSync
            AddSymbol(lstWave, Math.Max(0, "0123".IndexOf(chrDigit)), False)
        Next
    End Sub

    Private Sub AddSymbol(ByVal lstWave As List(Of Double), ByVal intSymbol As Integer, ByVal blnAM As Boolean)
        For intN As Integer = 0 To intSamplesPerSymbol - 1
            Dim dblLevel As Double = intPeakAmplitude
            If blnAM Then dblLevel *= Math.Sin(Math.PI * intN / intSamplesPerSymbol)
            lstWave.Add(dblLevel * Tone(intSymbol, intN))
        Next
    End Sub

    ''' <summary>
    ''' intSamples of the 1500 Hz tone when blnOn, else silence, continuing the phase of the wave.
    ''' </summary>
    Private Sub AddKeying(ByVal lstWave As List(Of Double), ByVal intSamples As Integer, ByVal blnOn As Boolean)
        Dim intRamp As Integer = intSampleRate \ 200
        For intN As Integer = 0 To intSamples - 1
            Dim dblLevel As Double = 0
            If blnOn Then dblLevel = intPeakAmplitude * Math.Min(1, Math.Min(intN, intSamples - intN) / intRamp)
            lstWave.Add(dblLevel * Tone(1, lstWave.Count))
        Next
    End Sub

    Private Function Tone(ByVal intSymbol As Integer, ByVal intN As Integer) As Double
        Return Math.Sin(2 * Math.PI * (intSymbol0Bin + intSymbol) * intN / intSamplesPerSymbol)
    End Function

    Private Sub WriteWave(ByVal strFilename As String, ByVal lstWave As List(Of Double))
        Dim shoSamples(lstWave.Count - 1) As Short
        For intI As Integer = 0 To shoSamples.Length - 1
            shoSamples(intI) = CShort(lstWave(intI))
        Next
        Dim bytWave() As Byte = WaveTools.RIFF(intSampleRate, shoSamples)
        memWaveStream = New MemoryStream(bytWave)
        If blnEnableTestWaveFile And strFilename <> "" Then File.WriteAllBytes(strFilename, bytWave)
    End Sub

End Class
