''' <summary>
''' FEC broadcast over the shared air of the stand-in sound card.
''' </summary>
Public Class FecTests

    <Fact>
    Public Sub TextSentByOneTncArrivesAtAnother()
        Dim strAir As String = HostTests.NewAir
        Using objA As New Station("V4 TNC", strAir), objB As New Station("V4 TNC", strAir)
            objA.Open("K1ABC", "FEC")
            objB.Open("W2XYZ", "FEC")
            objA.Send("Hello from A to B over the air." & vbCrLf)
            ' 31 characters of text plus CR LF make the 33 bytes queued; the buffer returns to 0
            ' once the frames have gone.
            Assert.NotNull(objA.WaitFor("BUFFER 33", 5))
            Assert.NotNull(objA.WaitFor("PTT True", 5))
            ' B puts the sender's call sign before the text; mark 0 selects received frames, not
            ' echoes or failed ones.
            Assert.True(objB.WaitForData("K1ABC: Hello from A to B over the air." & vbCrLf, ChrW(0), 30))
            Assert.NotNull(objA.WaitFor("PTT False", 10))
            Assert.NotNull(objA.WaitFor("BUFFER 0", 10))
            ' Each frame is echoed to the sending host as it goes on the air.
            Assert.Equal("K1ABC: Hello from A to B over the air." & vbCrLf, objA.Received(ChrW(6)))
        End Using
    End Sub

    <Fact>
    Public Sub FrameFailingItsSumcheckIsDeliveredMarked21()
        Dim strAir As String = HostTests.NewAir
        Using objB As New Station("V4 TNC", strAir)
            objB.Open("W2XYZ", "FEC")
            ' The frame is made in the test process with the TNC's own classes, with every third
            ' symbol s turned to (s + 2) mod 4, as 1 to 3, and is then played on B's air.
            Station.MakeFrame("A FRAME TO SPOIL", 3)
            Station.PlayOnAir(strAir)
            Assert.True(Station.WaitUntil(Function() objB.Received(ChrW(21)) <> "", 20))
            ' The frame must arrive under mark 21 alone; no copy is delivered as good.
            Assert.Equal("", objB.Received(ChrW(0)))
        End Using
    End Sub

    <Fact>
    Public Sub LeaderWithoutTheFecSyncWordTimesOutAndTheNextFrameDecodes()
        Dim strAir As String = HostTests.NewAir
        Using objB As New Station("V4 TNC", strAir)
            objB.Open("W2XYZ", "FEC")
            objB.Command("DEBUGLOG TRUE")
            ' An ACK frame: a leader followed by the ACK sync word, which FEC does not take.
            V4_TNC.V4Globals.objV4Mod.Mod1Car4FSKAckNakIDL("", True, False, "0123")
            Station.PlayOnAir(strAir)
            ' The debug log must show the capture state reaching FrameSync and later falling back
            ' to WaitLeader, the timeout that frees B for the next frame.
            Assert.True(Station.WaitUntil(Function()
                                              Dim strLog As String = objB.Logs("Debug")
                                              Dim intSync As Integer = strLog.IndexOf("New Capture State: FrameSync")
                                              Return intSync > 0 AndAlso strLog.IndexOf("New Capture State: WaitLeader", intSync) > 0
                                          End Function, 15))
            ' Sixteen characters fill one frame, sent this time unspoiled.
            Station.MakeFrame("SECOND FRAME OK!", 0)
            Station.PlayOnAir(strAir)
            Assert.True(objB.WaitForData("SECOND FRAME OK!", ChrW(0), 20))
        End Using
    End Sub

End Class
