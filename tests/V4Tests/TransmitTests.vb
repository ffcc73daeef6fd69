''' <summary>
''' What V4 TNC sends besides frames: the CW ID and the two tone test.
''' </summary>
Public Class TransmitTests

    <Fact>
    Public Sub CwIdAndSendCwKeyThePttButNotOverPendingData()
        Using objTnc As New Station("V4 TNC", HostTests.NewAir)
            objTnc.Open("K1ABC", "ARQ")
            objTnc.Command("CWID NOW")
            ' CWID NOW must key the transmitter within 5 seconds and release it within 20.
            Assert.NotNull(objTnc.WaitFor("PTT True", 5))
            Assert.NotNull(objTnc.WaitFor("PTT False", 20))
            ' SENDCW keys at once, so PTT True comes back in its reply; waiting for PTT False lets
            ' the ID end before any data is queued.
            Assert.Contains("PTT True", objTnc.Command("SENDCW TEST"))
            Assert.NotNull(objTnc.WaitFor("PTT False", 20))
            objTnc.Send("pending")
            ' "pending" is seven characters, so the buffer reports 7 once it is queued; with
            ' outbound data waiting, SENDCW must refuse rather than key over it.
            Assert.NotNull(objTnc.WaitFor("BUFFER 7", 5))
            Assert.Contains("FAULT not while Outbound pending", objTnc.Command("SENDCW TEST"))
        End Using
    End Sub

    <Fact>
    Public Sub TwoToneTestKeysThePttForItsLength()
        Using objTnc As New Station("V4 TNC", HostTests.NewAir)
            objTnc.Open("K1ABC", "ARQ")
            ' The start time is taken before the command, so the 4.5 to 8 second range covers the
            ' keyed period plus command and wait overhead.
            Dim dttStart As Date = Now
            Assert.Contains("PTT True", objTnc.Command("TWOTONETEST"))
            Assert.NotNull(objTnc.WaitFor("PTT False", 15))
            Assert.InRange(Now.Subtract(dttStart).TotalSeconds, 4.5, 8)
        End Using
    End Sub

End Class
