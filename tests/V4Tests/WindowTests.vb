''' <summary>
''' V4 TNC's window, menus and dialogs, used through the test driver as a person at the screen
''' would, while a host is connected.
''' </summary>
Public Class WindowTests

    ''' <summary>
    ''' Ini for stations that must decode: a callsign, debug logging (read back later as the Debug
    ''' log) and the capture and playback devices taken from Station.
    ''' </summary>
    Private Const strCodecIni As String = "[V4 TNC Form]" & vbCrLf & "MyCall=K1ABC" & vbCrLf & "DebugLog=True" & vbCrLf &
        "CaptureDevice=" & Station.CaptureDevice & vbCrLf & "PlaybackDevice=" & Station.PlaybackDevice & vbCrLf

    <Fact>
    Public Sub StartShowsTheWindowAndAnUnregisteredReminder()
        Using objTnc As New Station("V4 TNC Driver", HostTests.NewAir)
            ' Waiting for the reminder by name means the forms list is read after it appears; each
            ' entry pairs a form name with its caption.
            Dim strForms As String = objTnc.DriveUntil("forms", "frmRegistration", 10)
            Assert.Contains("V4Interface:V4 Sound Card TNC  1.0.0", strForms)
            Assert.Contains("frmRegistration:Registration Reminder!", strForms)
            ' A fresh start is expected in ARQ mode and disconnected.
            Assert.Contains("Text=V4 Mode: ARQ (Disconnected)", objTnc.Drive("get V4Interface.lblMode"))
        End Using
    End Sub

    <Fact>
    Public Sub FecLoopbackMenuDecodesItsOwnFramesAndLogsItsStats()
        Using objTnc As New Station("V4 TNC Driver", HostTests.NewAir, strCodecIni)
            objTnc.Drive("click V4Interface.FECLoopBackToolStripMenuItem")
            ' The test returns to ARQ half a second after its last frame, which a busy machine may not
            ' have decoded by then; the frames before it are decoded.
            Assert.True(objTnc.WaitForData("K1ABC: The quick brown fox jumped over the lazy ", ChrW(0), 60))
            ' The stats line is looked for in the Debug log, which strCodecIni turns on with
            ' DebugLog=True.
            Assert.True(Station.WaitUntil(Function() objTnc.Logs("Debug").Contains("Loop back Test Stats"), 20))
            ' DriveUntil polls the label for up to 10 seconds, since the switch back to ARQ
            ' follows the last frame.
            Assert.Contains("Text=V4 Mode: ARQ", objTnc.DriveUntil("get V4Interface.lblMode", "ARQ", 10))
        End Using
    End Sub

    <Fact>
    Public Sub SendCwidMenuPlaysTheId()
        Using objTnc As New Station("V4 TNC Driver", HostTests.NewAir, strCodecIni)
            objTnc.Drive("click V4Interface.mnuSendCWID")
            Assert.NotNull(objTnc.WaitFor("PTT True", 5))
            ' While the ID plays the menu item is disabled; DriveUntil then allows for the
            ' re-enable lagging behind the PTT report.
            Assert.Contains("Enabled=False", objTnc.Drive("get V4Interface.mnuSendCWID"))
            Assert.NotNull(objTnc.WaitFor("PTT False", 20))
            Assert.Contains("Enabled=True", objTnc.DriveUntil("get V4Interface.mnuSendCWID", "Enabled=True", 5))
        End Using
    End Sub

    <Fact>
    Public Sub PlayWhiteNoiseMenuWritesNoiseWav()
        Using objTnc As New Station("V4 TNC Driver", HostTests.NewAir)
            objTnc.Drive("click V4Interface.PlayWhiteNoiseToolStripMenuItem")
            Dim strNoise As String = Path.Combine(objTnc.Folder, "Wav", "Noise.wav")
            Assert.True(Station.WaitUntil(Function() File.Exists(strNoise), 10))
            ' 44-byte WAV header plus 2 × 1025 = 2050 bytes of data, 2094 bytes in all.
            Assert.Equal(44 + 2 * 1025, New FileInfo(strNoise).Length)
        End Using
    End Sub

    <Fact>
    Public Sub DisplaysShowTheSignalHeard()
        Dim strAir As String = HostTests.NewAir
        Using objTnc As New Station("V4 TNC Driver", strAir, strCodecIni)
            objTnc.DriveUntil("forms", "frmRegistration", 10)
            ' The reminder is dismissed with Continue before any signal is played.
            objTnc.Drive("click frmRegistration.btnContinue")
            ' One frame is built and played on this test's air, which the station captures from.
            Station.MakeFrame("SIGNAL ON SCREEN", 0)
            Station.PlayOnAir(strAir)
            ' The control's properties come back separated by '|'; the entry starting Value= is
            ' cut after its six characters, parsed, and must exceed 100 within 10 seconds.
            Assert.True(Station.WaitUntil(Function() CInt(objTnc.Drive("get V4Interface.prgReceiveLevel").Split("|"c).First(Function(s) s.StartsWith("Value=")).Substring(6)) > 100, 10))
            ' Orange, khaki or magenta: the waterfall's colours for strong bins.
            Assert.True(Station.WaitUntil(Function() Text.RegularExpressions.Regex.IsMatch(objTnc.Drive("pixels V4Interface.pnlWaterfall"), "FFA500|F0E68C|FF00FF"), 10))
            Assert.True(objTnc.WaitForData("SIGNAL ON SCREEN", ChrW(0), 20))
            ' Pixel replies list each colour in hex followed by "="; after decoding, the
            ' constellation must show yellow.
            Assert.True(Station.WaitUntil(Function() objTnc.Drive("pixels V4Interface.pnlConstellation").Contains("FFFF00="), 5))
            ' In spectrum view the same panel is redrawn, so the frame is played again and yellow
            ' is required there too, which the waterfall check above did not need.
            objTnc.Drive("click V4Interface.rdoSpectrum")
            Station.PlayOnAir(strAir)
            Assert.Contains("FFFF00=", objTnc.DriveUntil("pixels V4Interface.pnlWaterfall", "FFFF00=", 10))
        End Using
    End Sub

    <Fact>
    Public Sub SquelchFilterAndClickToTuneReachTheIniAndTheHost()
        Using objTnc As New Station("V4 TNC Driver", HostTests.NewAir)
            ' Setting the squelch control writes Squelch=7 into the ini, and the host's SQUELCH
            ' query reads back the same value.
            objTnc.Drive("set V4Interface.nudSquelch 7")
            Assert.Contains("Squelch=7", objTnc.Ini)
            Assert.Equal("SQUELCH 7", objTnc.Command("SQUELCH"))
            objTnc.Drive("click V4Interface.mnuFilter")
            ' Clicking Filter changes the caption to Filter Out; the ini checked after exit then
            ' holds Filter=False.
            Assert.Contains("Text=Filter Out", objTnc.DriveUntil("get V4Interface.mnuFilter", "Filter Out", 5))
            ' A click at x 184, y 20 on the waterfall must send TUNE 375 to the host within 5
            ' seconds.
            objTnc.Drive("mouse V4Interface.pnlWaterfall 184 20")
            Assert.NotNull(objTnc.WaitFor("TUNE 375", 5))
            objTnc.Command("CLOSE")
            ' The ini is read only after the process has exited.
            Assert.True(objTnc.WaitForExit(20))
            Assert.Contains("Filter=False", objTnc.Ini)
        End Using
    End Sub

    <Fact>
    Public Sub HideMenuAndShowCommandMinimizeAndRestore()
        Using objTnc As New Station("V4 TNC Driver", HostTests.NewAir)
            objTnc.Drive("click V4Interface.HideToolStripMenuItem")
            Assert.Contains("WindowState=Minimized", objTnc.DriveUntil("get V4Interface", "Minimized", 5))
            objTnc.Command("SHOW FALSE")
            ' SHOW FALSE is read back with the value written as False.
            Assert.Equal("SHOW False", objTnc.Command("SHOW"))
            objTnc.Command("SHOW TRUE")
            Assert.Contains("WindowState=Normal", objTnc.DriveUntil("get V4Interface", "Normal", 5))
        End Using
    End Sub

    <Fact>
    Public Sub ForceCloseMenuAsksThenSavesTheIni()
        Using objTnc As New Station("V4 TNC Driver", HostTests.NewAir)
            objTnc.Drive("set V4Interface.nudSquelch 3")
            ' The close menu asks first with a message box; only after Yes does the process exit
            ' and the ini hold the squelch set just before, along with Waterfall=True.
            objTnc.Drive("click V4Interface.CloseToolStripMenuItem1")
            objTnc.DriveUntil("forms", "MessageBoxForm", 10)
            objTnc.Drive("click MessageBoxForm.Yes")
            Assert.True(objTnc.WaitForExit(20))
            Assert.Contains("Squelch=3", objTnc.Ini)
            Assert.Contains("Waterfall=True", objTnc.Ini)
        End Using
    End Sub

    <Fact>
    Public Sub BasicSetupListsTheDevicesAndSavesToTheIni()
        Using objTnc As New Station("V4 TNC Driver", HostTests.NewAir)
            objTnc.Drive("click V4Interface.BasicSetupToolStripMenuItem1")
            objTnc.DriveUntil("forms", "V4BasicSetup", 10)
            ' Items are joined with ';', and both the primary driver and the virtual air capture
            ' must be offered.
            Assert.Contains("Items=Primary Sound Capture Driver-00;Virtual Air Capture-c1", objTnc.Drive("get V4BasicSetup.cmbCapture"))
            objTnc.Drive("set V4BasicSetup.cmbCapture Virtual Air Capture-c1")
            objTnc.Drive("set V4BasicSetup.cmbPlayback Virtual Air Playback-a1")
            ' The callsign is typed in lower case, yet the ini and MYCALL both hold K1ABC, so it
            ' is stored upper-cased.
            objTnc.Drive("set V4BasicSetup.txtMyCall k1abc")
            objTnc.Drive("click V4BasicSetup.OK_Button")
            ' CODEC is polled until it reports True before the ini is read.
            Assert.True(Station.WaitUntil(Function() objTnc.Command("CODEC").Contains("CODEC True"), 10))
            Assert.Contains("CaptureDevice=Virtual Air Capture-c1", objTnc.Ini)
            Assert.Contains("MyCall=K1ABC", objTnc.Ini)
            Assert.Contains("MYCALL K1ABC", objTnc.Command("MYCALL"))
        End Using
    End Sub

    <Fact>
    Public Sub RegistrationRefusesAWrongKey()
        ' The ini sets a callsign but has no debug log, devices or Registration entry, so the
        ' reminder is shown.
        Using objTnc As New Station("V4 TNC Driver", HostTests.NewAir, "[V4 TNC Form]" & vbCrLf & "MyCall=K1ABC" & vbCrLf)
            objTnc.DriveUntil("forms", "frmRegistration", 10)
            objTnc.Drive("set frmRegistration.txtRegKey 0123456789ABCDEF0123456789ABCDEF")
            objTnc.Drive("click frmRegistration.btnRegister")
            objTnc.DriveUntil("forms", "MessageBoxForm", 10)
            objTnc.Drive("click MessageBoxForm.OK")
            ' After OK on the error box the reminder is still listed once the main window is; the
            ' ini gains no Registration= entry and REGKEY replies with nothing after the space.
            Assert.Contains("frmRegistration", objTnc.DriveUntil("forms", "V4Interface", 5))
            Assert.DoesNotContain("Registration=", objTnc.Ini)
            Assert.Equal("REGKEY ", objTnc.Command("REGKEY"))
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTheProductAndVersion()
        Using objTnc As New Station("V4 TNC Driver", HostTests.NewAir)
            objTnc.Drive("click V4Interface.AboutToolStripMenuItem")
            Assert.Contains("About:About V4 TNC", objTnc.DriveUntil("forms", "About", 10))
            ' The About form must show version 1.0.0 on its version label.
            Assert.Contains("Text=Version: 1.0.0", objTnc.Drive("get About.lblVersion"))
        End Using
    End Sub

End Class
