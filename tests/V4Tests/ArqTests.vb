''' <summary>
''' ARQ connections between V4 TNCs over the shared air of the stand-in sound card.
''' </summary>
Public Class ArqTests

    <Fact>
    Public Sub AnsweredCallCarriesTextBothWaysAndEnds()
        ' Both stations get the same air folder, which reaches each program as V4_AIR, so each
        ' hears what the other plays; a fresh folder per test keeps earlier sound out.
        Dim strAir As String = HostTests.NewAir
        Using objA As New Station("V4 TNC", strAir), objB As New Station("V4 TNC", strAir)
            objA.Open("K1ABC", "ARQ")
            objB.Open("W2XYZ", "ARQ")
            objA.Command("ARQCONNECT W2XYZ")
            ' Each Station keeps its own control lines and read position, so waiting on B first
            ' loses nothing from A, whose line is still found afterwards.
            Assert.NotNull(objB.WaitFor("CONNECTED K1ABC", 30))
            Assert.NotNull(objA.WaitFor("CONNECTED W2XYZ", 10))
            objA.Send("Text from A to B." & vbCrLf)
            Assert.True(objB.WaitForData("Text from A to B." & vbCrLf, ChrW(0), 40))
            ' B answers: it takes the link over as the sending station.
            objB.Send("Reply from B to A." & vbCrLf)
            Assert.True(objA.WaitForData("W2XYZ: Reply from B to A." & vbCrLf, ChrW(0), 60))
            objA.Command("ARQEND")
            ' The average S/N in dB stays within what 16-bit audio can carry, about 96 dB.
            Assert.InRange(CDbl(objB.WaitFor("AVGSN", 30).Substring(6)), 0, 96)
            Assert.NotNull(objB.WaitFor("DISCONNECTED", 30))
            Assert.NotNull(objA.WaitFor("DISCONNECTED", 20))
        End Using
    End Sub

    <Fact>
    Public Sub UnansweredCallRepeatsUntilTheTimeoutWhileAnFecStationReportsIt()
        Dim strAir As String = HostTests.NewAir
        Using objA As New Station("V4 TNC", strAir), objB As New Station("V4 TNC", strAir)
            objA.Open("K1ABC", "ARQ")
            objB.Open("W2XYZ", "FEC")
            objA.Command("ARQCONNECT W2XYZ")
            Assert.NotNull(objB.WaitFor("CONREQ W2XYZ de K1ABC", 20))
            Assert.NotNull(objA.WaitFor("DISCONNECTED ARQ Timeout", 90))
            ' Count scans every line since the start, not from the read position, so this needs at
            ' least five keyings over the repeated calls.
            Assert.True(objA.Count("PTT True") >= 5)
        End Using
    End Sub

    <Fact>
    Public Sub AbortEndsACall()
        Using objA As New Station("V4 TNC", HostTests.NewAir)
            objA.Open("K1ABC", "ARQ")
            objA.Command("ARQCONNECT W2XYZ")
            Assert.NotNull(objA.WaitFor("PTT True", 10))
            objA.Command("ABORT")
            Assert.NotNull(objA.WaitFor("DISCONNECTED Abort", 15))
            Assert.Contains("ARQSTATE IRSWaitLeader", objA.Command("ARQSTATE"))
        End Using
    End Sub

End Class
