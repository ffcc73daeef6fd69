<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' V4 TNC driven by a host over its control and data ports.
''' </summary>
Public Class HostTests

    ''' <summary>
    ''' Only names a new folder under the temp path, with 32 hex digits and no hyphens, so no two
    ''' tests share air; nothing here creates it, and Station.Dispose deletes it.
    ''' </summary>
    Public Shared Function NewAir() As String
        Return Path.Combine(Path.GetTempPath, "v4air-" & Guid.NewGuid.ToString("N"))
    End Function

    <Fact>
    Public Sub EveryCommandAnswersOrFaults()
        Using objTnc As New Station("V4 TNC", NewAir)
            ' Each case is a command and its expected answer, run in order on one TNC so later
            ' cases see earlier settings: MYCALL reads back K1ABC once set, TUNING 123 reads back
            ' 120, and MODE FEC moves capture from OffLine to WaitLeader and playback to Idle.
            For Each strCase As String() In {
                    New String() {"MYCALL", "MYCALL "},
                    New String() {"MYCALL K1ABC", ""},
                    New String() {"MYCALL", "MYCALL K1ABC"},
                    New String() {"MYCALL 12", "FAULT Invalid Call sign (MYCALL 12)"},
                    New String() {"SQUELCH 11", "FAULT Invalid parameter (SQUELCH 11)"},
                    New String() {"TUNING 123", ""},
                    New String() {"TUNING", "TUNING 120"},
                    New String() {"TUNING 10", "FAULT Invalid parameter (TUNING 10)"},
                    New String() {"ENCODING 8", ""},
                    New String() {"ENCODING", "ENCODING 8"},
                    New String() {"ENCODING 6", "FAULT Invalid parameter (ENCODING 6)"},
                    New String() {"VERSION", "VERSION 1.0.0"},
                    New String() {"AUTOID FALSE", ""},
                    New String() {"AUTOID", "AUTOID False"},
                    New String() {"AUTOID MAYBE", "FAULT Illegal parameter (AUTOID MAYBE)"},
                    New String() {"DEBUGLOG", "DEBUGLOG False"},
                    New String() {"DEBUGLOG X", "FAULT Illegal parameter (DEBUGLOG X)"},
                    New String() {"FECFULLDUPLEX TRUE", ""},
                    New String() {"FECFULLDUPLEX", "FECFULLDUPLEX True"},
                    New String() {"DRIVELEVEL 50", ""},
                    New String() {"DRIVELEVEL", "DRIVELEVEL 50"},
                    New String() {"DRIVELEVEL 101", "FAULT Invalid parameter (DRIVELEVEL 101)"},
                    New String() {"TIMEOUT 90", ""},
                    New String() {"TIMEOUT", "TIMEOUT 90"},
                    New String() {"TIMEOUT 20", "FAULT Invalid parameter (TIMEOUT 20)"},
                    New String() {"VOX TRUE", ""},
                    New String() {"VOX", "VOX True"},
                    New String() {"VOX ON", "FAULT illegal parameter (VOX ON)"},
                    New String() {"DISPLAY Hello", ""},
                    New String() {"CAPTURE", "CAPTURE "},
                    New String() {"CAPTUREDEVICES", "CAPTUREDEVICES PRIMARY SOUND CAPTURE DRIVER-00," & Station.CaptureDevice},
                    New String() {"PLAYBACKDEVICES", "PLAYBACKDEVICES PRIMARY SOUND DRIVER-00," & Station.PlaybackDevice},
                    New String() {"CAPTURESTATE", "CAPTURESTATE OffLine"},
                    New String() {"PLAYBACKSTATE", "PLAYBACKSTATE OffLine"},
                    New String() {"ARQSTATE", "ARQSTATE IRSWaitLeader"},
                    New String() {"MODE FEC", ""},
                    New String() {"CAPTURESTATE", "CAPTURESTATE WaitLeader"},
                    New String() {"PLAYBACKSTATE", "PLAYBACKSTATE Idle"},
                    New String() {"MODE", "FAULT illegal parameter (MODE)"},
                    New String() {"BUSY", "BUSY False"},
                    New String() {"BUFFER", "BUFFER 0"},
                    New String() {"BUFFER 5", "FAULT Invalid parameter (BUFFER 5)"},
                    New String() {"CWID", "FAULT Illegal parameter (CWID)"},
                    New String() {"ARQCONNECT 1X", "FAULT Illegal parameter (ARQCONNECT 1X)"},
                    New String() {"ARQEND", "FAULT Not connected!"},
                    New String() {"REGKEY 0123456789ABCDEF0123456789ABCDEF", "FAULT Registration Key does not match Call sign"},
                    New String() {"REGKEY", "REGKEY 0123456789ABCDEF0123456789ABCDEF"},
                    New String() {"SHOW SOMETIMES", "FAULT illegal parameter (SHOW SOMETIMES)"},
                    New String() {"PROCESSID", "PROCESSID "},
                    New String() {"JUMP", "FAULT Command not recognized (JUMP)"}}
                Dim strAnswer As String = objTnc.Command(strCase(0))
                ' An empty expectation demands no answer lines at all; otherwise only the start is
                ' checked, as with PROCESSID or the device lists, whose values follow the prefix.
                If strCase(1) = "" Then Assert.Equal("", strAnswer) Else Assert.StartsWith(strCase(1), strAnswer)
            Next
            ' Squelch goes through the form, so it reads back once the form has taken it.
            Assert.Equal("", objTnc.Command("SQUELCH 7"))
            Thread.Sleep(500)
            Assert.Equal("SQUELCH 7", objTnc.Command("SQUELCH"))
            ' DISPLAY reads back the text set earlier, in upper case.
            Assert.Equal("DISPLAY HELLO", objTnc.Command("DISPLAY"))
        End Using
    End Sub

    ''' <summary>
    ''' A Station connects its host to both ports at the start, so data sent now is queued at once.
    ''' </summary>
    <Fact>
    Public Sub DataPortTakesBytesOnlyWhileAHostIsOnTheControlPort()
        Using objTnc As New Station("V4 TNC", NewAir)
            objTnc.Send("queued")
            ' The buffer count arrives as its own control line, so it is awaited before BUFFER
            ' reads the 6 queued bytes back.
            Assert.NotNull(objTnc.WaitFor("BUFFER 6", 5))
            Assert.Equal("BUFFER 6", objTnc.Command("BUFFER"))
            ' BUFFER 0 empties the queue and answers nothing; other values fault, as BUFFER 5 did
            ' above.
            Assert.Equal("", objTnc.Command("BUFFER 0"))
            Assert.Equal("BUFFER 0", objTnc.Command("BUFFER"))
            ' A second host takes the control port over; the first one leaving does not end its session.
            Using objSecond As New TcpClient("127.0.0.1", objTnc.Port)
                objSecond.ReceiveTimeout = 5000
                Dim bytAnswer(99) As Byte
                Thread.Sleep(500)
                ' The sleeps give the TNC time to take the second connection and then to notice
                ' the first one closing.
                objTnc.Hangup()
                Thread.Sleep(1000)
                ' Eight bytes: the seven of VERSION and the CR that ends a command.
                objSecond.GetStream.Write(Text.Encoding.ASCII.GetBytes("VERSION" & vbCr), 0, 8)
                Thread.Sleep(500)
                ' A single Read takes whatever has arrived, up to 100 bytes; ReceiveTimeout makes
                ' it throw after 5 s instead of hanging.
                Assert.Contains("VERSION 1.0.0", Text.Encoding.ASCII.GetString(bytAnswer, 0, objSecond.GetStream.Read(bytAnswer, 0, 100)))
            End Using
            ' Once the hosts have left the control port, a data client is closed at once.
            Thread.Sleep(1000)
            Using objLate As New TcpClient("127.0.0.1", objTnc.Port + 1)
                objLate.ReceiveTimeout = 5000
                ' Read returning 0 means the TNC closed the data connection; had the connection
                ' stayed open, the 5 s timeout would throw instead.
                Assert.Equal(0, objLate.GetStream.Read(New Byte(9) {}, 0, 10))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CodecStartsAndStopsOnTheStandInDevices()
        Using objTnc As New Station("V4 TNC", NewAir)
            objTnc.Command("PLAYBACK NO SUCH DEVICE-00")
            ' The unknown playback device is reported when the codec starts, under the name set
            ' above.
            Assert.Equal("FAULT Failure to find playback device NO SUCH DEVICE-00", objTnc.Command("CODEC TRUE"))
            objTnc.Command("PLAYBACK " & Station.PlaybackDevice)
            objTnc.Command("CAPTURE " & Station.CaptureDevice)
            Assert.Equal("", objTnc.Command("CODEC TRUE"))
            Assert.Equal("CODEC True", objTnc.Command("CODEC"))
            ' Capture counts as failed after 3 s without sound, checked from 10 s after the start.
            Thread.Sleep(16000)
            Assert.Equal("", objTnc.Command("CODEC FALSE"))
            Assert.Equal("CODEC False", objTnc.Command("CODEC"))
            ' Logs joins every file in the Logs folder whose name holds " Exceptions ".
            Assert.DoesNotContain("capture failure", objTnc.Logs("Exceptions"))
        End Using
    End Sub

    <Fact>
    Public Sub CloseCommandSavesTheIniAndEnds()
        Using objTnc As New Station("V4 TNC", NewAir)
            ' Squelch is taken through the form, hence the pause before CLOSE.
            objTnc.Command("SQUELCH 8")
            Thread.Sleep(500)
            objTnc.Command("CLOSE")
            Assert.True(objTnc.WaitForExit(20))
            Assert.Contains("Squelch=8", objTnc.Ini)
            ' Filter was never set, so the saved file holds more settings than those changed.
            Assert.Contains("Filter=True", objTnc.Ini)
        End Using
    End Sub

End Class
