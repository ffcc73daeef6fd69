''' <summary>
''' The coding rules the links rest on, through V4 TNC's own classes.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub ViterbiDecoderCorrectsFlippedSoftBits()
        Dim objViterbi As New Viterbi
        objViterbi.GenerateMetrics(100, 5, 0, 4)
        ' 16 bytes ending in a zero, as a frame is: 256 coded bits, of which the last 4 are not sent.
        Dim bytData() As Byte = V4Globals.GetBytes("Fifteen bytes.." & ChrW(0))
        Dim bytBits() As Byte = objViterbi.EncodeBytesToSymbolBits(bytData, False)
        ' Soft bytes as the receiver makes them, then the 20 zero soft bytes DeInterleave leaves.
        Dim bytSoft(271) As Byte
        For intI As Integer = 0 To 251
            bytSoft(intI) = CByte(If(bytBits(intI) = 1, 228, 28))
        Next
        For intI As Integer = 5 To 251 Step 23
            bytSoft(intI) = CByte(256 - bytSoft(intI))
        Next
        Assert.Equal(bytData, objViterbi.DecodeFromSymbolBits(bytSoft))
    End Sub

    <Fact>
    Public Sub LeaderSearchTimesALeaderThatFillsItsWindowOnly()
        V4Globals.V4CB.Tuning = 100
        ' Quiet, then from sample 2000 the AM leader: 1500 Hz falling to zero every 1024 samples.
        Dim dblRing(8191) As Double
        For intN As Integer = 2000 To 8191
            dblRing(intN) = 10000 * Math.Abs(Math.Sin(Math.PI * (intN - 2000) / 1024)) * Math.Sin(2 * Math.PI * 1500 * intN / 48000)
        Next
        Dim objDemod As New V4Demod
        Dim dblBin As Double
        Dim intSymbol As Integer
        ' A window starting over a symbol before the leader would time symbols ahead of it.
        Assert.True(objDemod.SearchForAMLeader47B2(dblRing, 500, dblBin, intSymbol) < 1)
        Assert.True(objDemod.SearchForAMLeader47B2(dblRing, 2300, dblBin, intSymbol) > 10 ^ 1.8)
        Assert.InRange(intSymbol, 3024 - 32, 3024 + 32)
        Assert.InRange(dblBin, 31.9, 32.1)
    End Sub

    <Fact>
    Public Sub SevenBitPackingAndInterleavingRoundTrip()
        Dim objCoder As New V4EncodeDecode
        Dim bytText() As Byte = V4Globals.GetBytes("K1ABC: 7-bit ok!")
        Assert.Equal(14, objCoder.Pack7BitASCIIToBytes(bytText).Length)
        Assert.Equal(bytText, objCoder.UnPackBytesTo7BitASCII(objCoder.Pack7BitASCIIToBytes(bytText)))
        ' 126 symbols interleaved come back in order once each is spread to its I and Q soft bytes.
        Dim bytSymbols(125) As Byte
        For intI As Integer = 0 To 125
            bytSymbols(intI) = CByte(intI)
        Next
        Dim bytSent() As Byte = objCoder.Interleave(bytSymbols)
        Assert.NotEqual(bytSymbols, bytSent)
        Dim bytSoft(271) As Byte
        For intI As Integer = 0 To 125
            bytSoft(2 * intI) = bytSent(intI)
            bytSoft(2 * intI + 1) = bytSent(intI)
        Next
        Dim bytBack() As Byte = objCoder.DeInterleave(bytSoft)
        For intI As Integer = 0 To 125
            Assert.Equal(intI, CInt(bytBack(2 * intI)))
        Next
    End Sub

    <Fact>
    Public Sub IniValueWithAnEqualsSignSurvivesAReload()
        ' V4 TNC.ini beside the running program, here the test host; it is removed afterwards.
        Dim strIni As String = Path.Combine(Windows.Forms.Application.StartupPath, "V4 TNC.ini")
        Assert.False(File.Exists(strIni))
        Try
            Call New IniFile().WriteString("Rules Test", "Macro", "CQ=K1ABC")
            Assert.Equal("CQ=K1ABC", New IniFile().GetString("Rules Test", "Macro", ""))
        Finally
            File.Delete(strIni)
        End Try
    End Sub

    <Fact>
    Public Sub CallSignsCompressAndCheck()
        Assert.Equal("AB1CDC", V4Globals.CompressSSID("ab1cd-12"))
        Assert.Equal("AB1CD-12", V4Globals.UnCompressSSID("AB1CDC"))
        Assert.Equal("K1ABC", V4Globals.UnCompressSSID(V4Globals.CompressSSID("K1ABC")))
        Assert.Equal("", V4Globals.CompressSSID("K1ABC-16"))
        Assert.True(V4Globals.IsValidCallsign("W2XYZ-7"))
        Assert.True(V4Globals.IsValidCallsign("AAA1BC"))
        Assert.False(V4Globals.IsValidCallsign("12"))
        Assert.False(V4Globals.IsValidCallsign("K1ABCDEF"))
        Assert.Equal("2310", V4Globals.CRC8ToSyncID(&HB4))
    End Sub

End Class
