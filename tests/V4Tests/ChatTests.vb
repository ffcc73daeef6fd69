''' <summary>
''' V4 Chat's setup dialog, used through the test driver.
''' </summary>
Public Class ChatTests

    <Fact>
    Public Sub SetupSavesEveryFieldAndShowsThemAtTheNextStart()
        Dim strIni As String
        ' No INI is given, so the program starts on its defaults; a driver gets no host and is
        ' worked only through Drive, over its standard input.
        Using objChat As New Station("V4 Chat Driver", HostTests.NewAir)
            ' DriveUntil returns its last answer without failing once its time runs out, so the
            ' asserts that follow are what catch a window that never came.
            objChat.DriveUntil("forms", "V4ChatSetup", 20)
            ' Mono may show the window a moment before its Load has filled it.
            Assert.EndsWith("Items=Virtual Air Capture-c1", objChat.DriveUntil("get V4ChatSetup.cmbCapture", "Capture-c1", 10))
            Assert.EndsWith("Items=Virtual Air Playback-a1", objChat.Drive("get V4ChatSetup.cmbPlayback"))
            Assert.Contains("Text=8511", objChat.Drive("get V4ChatSetup.txtDataPort"))
            For Each strSet As String In {"txtCall k1abc", "txtGridSquare fn42", "cmbCapture Virtual Air Capture-c1", "cmbPlayback Virtual Air Playback-a1",
                                          "nudCommandPort 8600", "nudDriveLevel 80", "nudTuning 150", "chkMorseCodeId True", "chkDebugLog True"}
                objChat.Drive("set V4ChatSetup." & strSet)
            Next
            ' Update saves the INI and ends the program, so Ini is read only after the exit.
            objChat.Drive("click V4ChatSetup.btnUpdate")
            Assert.True(objChat.WaitForExit(20))
            strIni = objChat.Ini
        End Using
        ' Call sign and grid square were typed in lower case and are saved in upper case;
        ' TNCAddress and CharacterSet were never set, so their defaults are saved too.
        For Each strKey As String In {"MorseID=True", "CaptureDevice=Virtual Air Capture-c1", "PlaybackDevice=Virtual Air Playback-a1", "CommandPort=8600",
                                      "DriveLevel=80", "TNCAddress=127.0.0.1", "CharacterSet=ASCII 7 bit", "MyCallSign=K1ABC", "MyGridSquare=FN42", "Tuning=150", "EnableDebugLogs=True"}
            Assert.Contains(strKey, strIni)
        Next
        Using objChat As New Station("V4 Chat Driver", HostTests.NewAir, strIni)
            objChat.DriveUntil("forms", "V4ChatSetup", 20)
            Assert.Contains("Text=K1ABC", objChat.DriveUntil("get V4ChatSetup.txtCall", "K1ABC", 10))
            Assert.Contains("Value=8600", objChat.Drive("get V4ChatSetup.nudCommandPort"))
            ' The data port follows the command port: 8600 shows 8601.
            Assert.Contains("Text=8601", objChat.Drive("get V4ChatSetup.txtDataPort"))
            Assert.Contains("Text=Virtual Air Playback-a1", objChat.Drive("get V4ChatSetup.cmbPlayback"))
            Assert.Contains("Checked=True", objChat.Drive("get V4ChatSetup.chkMorseCodeId"))
            ' Cancel writes nothing.
            objChat.Drive("set V4ChatSetup.txtCall w2xyz")
            objChat.Drive("click V4ChatSetup.btnCancel")
            Assert.True(objChat.WaitForExit(20))
            ' Comparing the whole file shows that the edited call sign never reached it.
            Assert.Equal(strIni, objChat.Ini)
        End Using
    End Sub

    <Fact>
    Public Sub RadioSetupOpensItsDialog()
        Using objChat As New Station("V4 Chat Driver", HostTests.NewAir)
            objChat.DriveUntil("forms", "V4ChatSetup", 20)
            objChat.Drive("click V4ChatSetup.btnRadio")
            Assert.Contains("Radio:Radio Setup", objChat.DriveUntil("forms", "Radio", 10))
            objChat.Drive("click Radio.btnOK")
            ' Removing both names of the setup window from the list leaves "Radio" only if the
            ' radio dialog is still open.
            Assert.DoesNotContain("Radio", objChat.DriveUntil("forms", "V4ChatSetup:V4 Chat Setup", 10).Replace("Radio Setup", "").Replace("V4ChatSetup", ""))
        End Using
    End Sub

End Class
