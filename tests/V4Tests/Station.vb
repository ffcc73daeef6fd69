''' <summary>
''' One program started the way its user starts it, mono "V4 TNC.exe" 127.0.0.1 port (or V4 Chat,
''' or the test driver of either), from a folder of its own, under the test run's X display, with
''' its sound on the given air folder. A TNC gets a host connected to its control and data ports.
''' </summary>
Public Class Station
    Implements IDisposable

    Public Const CaptureDevice As String = "VIRTUAL AIR CAPTURE-C1"
    Public Const PlaybackDevice As String = "VIRTUAL AIR PLAYBACK-A1"

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "v4test-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Port As Integer
    Public ReadOnly IniPath As String
    Private ReadOnly strAirFolder As String
    Private ReadOnly objProcess As Process
    Private ReadOnly queAnswers As New Concurrent.BlockingCollection(Of String)
    Private objControl As TcpClient
    Private objData As TcpClient
    Private ReadOnly lstLines As New List(Of String)
    Private intRead As Integer
    Private ReadOnly lstData As New List(Of Byte)

    ''' <summary>
    ''' strProgram is "V4 TNC", "V4 TNC Driver" or "V4 Chat Driver"; strIni, when given, is written
    ''' as the program's INI file before it starts.
    ''' </summary>
    Public Sub New(ByVal strProgram As String, ByVal strAir As String, Optional ByVal strIni As String = "")
        Directory.CreateDirectory(Folder)
        strAirFolder = strAir
        For Each strFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If strFile.EndsWith(".dll") Or strFile.Contains(".exe") Then File.Copy(strFile, Path.Combine(Folder, Path.GetFileName(strFile)))
        Next
        IniPath = Path.Combine(Folder, If(strProgram.Contains("Chat"), "V4 Chat.ini", "V4 TNC.ini"))
        If strIni <> "" Then File.WriteAllText(IniPath, strIni)

        ' An even control port whose data port, the next one, is free too.
        Dim objRandom As New Random
        Do
            Port = 2 * objRandom.Next(5000, 16000)
        Loop Until PortFree(Port) And PortFree(Port + 1)

        Dim objStart As New ProcessStartInfo("mono", """" & Path.Combine(Folder, strProgram & ".exe") & """ 127.0.0.1 " & Port.ToString)
        objStart.UseShellExecute = False
        objStart.WorkingDirectory = Folder
        objStart.RedirectStandardInput = True
        objStart.RedirectStandardOutput = True
        objStart.EnvironmentVariables("MONO_IOMAP") = "all"
        objStart.EnvironmentVariables("V4_AIR") = strAir
        objProcess = Process.Start(objStart)
        AddHandler objProcess.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing AndAlso e.Data.StartsWith("=> ") Then queAnswers.Add(e.Data.Substring(3))
        objProcess.BeginOutputReadLine()
        If strProgram.Contains("TNC") Then ConnectHost()
    End Sub

    Private Shared Function PortFree(ByVal intPort As Integer) As Boolean
        Try
            Dim objListener As New TcpListener(Net.IPAddress.Loopback, intPort)
            objListener.Start()
            objListener.Stop()
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Private Sub ConnectHost()
        Dim dttGiveUp As Date = Now.AddSeconds(60)
        Do
            Try
                objControl = New TcpClient("127.0.0.1", Port)
                Exit Do
            Catch ex As SocketException
                If Now > dttGiveUp Then Throw
                Thread.Sleep(200)
            End Try
        Loop
        Read(objControl, Sub(bytChunk) AddLines(bytChunk))
        Assert.NotNull(WaitFor("CMD", 10))
        objData = New TcpClient("127.0.0.1", Port + 1)
        Read(objData, Sub(bytChunk)
                          SyncLock lstLines
                              lstData.AddRange(bytChunk)
                          End SyncLock
                      End Sub)
        Assert.NotNull(WaitFor("CMD", 10))
    End Sub

    Private Shared Sub Read(ByVal objClient As TcpClient, ByVal actChunk As Action(Of Byte()))
        Dim thrRead As New Thread(Sub()
                                      Dim bytBuffer(4095) As Byte
                                      Try
                                          Do
                                              Dim intCount As Integer = objClient.GetStream.Read(bytBuffer, 0, bytBuffer.Length)
                                              If intCount = 0 Then Exit Do
                                              actChunk(bytBuffer.Take(intCount).ToArray)
                                          Loop
                                      Catch ex As Exception
                                      End Try
                                  End Sub)
        thrRead.IsBackground = True
        thrRead.Start()
    End Sub

    Private strPartial As String = ""

    Private Sub AddLines(ByVal bytChunk() As Byte)
        SyncLock lstLines
            strPartial &= Text.Encoding.ASCII.GetString(bytChunk)
            Dim strParts() As String = strPartial.Split(ChrW(13))
            lstLines.AddRange(strParts.Take(strParts.Length - 1))
            strPartial = strParts.Last
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends a host command and returns the lines up to the "CMD" that ends its answer, joined by
    ''' "|".
    ''' </summary>
    Public Function Command(ByVal strCommand As String) As String
        Dim intFrom As Integer
        SyncLock lstLines
            intFrom = intRead
        End SyncLock
        objControl.GetStream.Write(Text.Encoding.ASCII.GetBytes(strCommand & vbCr), 0, strCommand.Length + 1)
        Assert.NotNull(WaitFor("CMD", 20))
        SyncLock lstLines
            Return String.Join("|", lstLines.Skip(intFrom).Take(intRead - 1 - intFrom).Where(Function(l) l <> "CMD"))
        End SyncLock
    End Function

    ''' <summary>
    ''' Waits for the next control line that contains strText, and returns it (Nothing after
    ''' intSeconds). Lines before it are passed over.
    ''' </summary>
    Public Function WaitFor(ByVal strText As String, ByVal intSeconds As Integer) As String
        Dim dttGiveUp As Date = Now.AddSeconds(intSeconds)
        Do
            SyncLock lstLines
                For intI As Integer = intRead To lstLines.Count - 1
                    If lstLines(intI).Contains(strText) Then
                        intRead = intI + 1
                        Return lstLines(intI)
                    End If
                Next
            End SyncLock
            If Now > dttGiveUp Then Return Nothing
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>
    ''' Counts the control lines so far that contain strText.
    ''' </summary>
    Public Function Count(ByVal strText As String) As Integer
        SyncLock lstLines
            Return lstLines.Where(Function(l) l.Contains(strText)).Count
        End SyncLock
    End Function

    Public Sub Send(ByVal strText As String)
        objData.GetStream.Write(Text.Encoding.ASCII.GetBytes(strText), 0, strText.Length)
    End Sub

    ''' <summary>
    ''' The data port delivers frames of 16 bytes and a mark: 0 for a frame received, 6 for the echo
    ''' of one sent, 21 for one received that failed its sumcheck. This is the text of the frames
    ''' with the given mark so far, without the zero padding.
    ''' </summary>
    Public Function Received(ByVal chrMark As Char) As String
        Dim sbText As New Text.StringBuilder
        SyncLock lstLines
            For intFrame As Integer = 0 To lstData.Count \ 17 - 1
                If lstData(17 * intFrame + 16) = AscW(chrMark) Then
                    sbText.Append(lstData.Skip(17 * intFrame).Take(16).Where(Function(b) b <> 0).Select(Function(b) ChrW(b)).ToArray)
                End If
            Next
        End SyncLock
        Return sbText.ToString
    End Function

    Public Function WaitForData(ByVal strText As String, ByVal chrMark As Char, ByVal intSeconds As Integer) As Boolean
        Return WaitUntil(Function() Received(chrMark).Contains(strText), intSeconds)
    End Function

    Public Shared Function WaitUntil(ByVal fncDone As Func(Of Boolean), ByVal intSeconds As Integer) As Boolean
        Dim dttGiveUp As Date = Now.AddSeconds(intSeconds)
        Do Until fncDone()
            If Now > dttGiveUp Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Plays the wave that V4 TNC's modulator made last (V4Globals.memWaveStream) on the air, as a
    ''' station outside the test would.
    ''' </summary>
    Public Shared Sub PlayOnAir(ByVal strAir As String)
        Environment.SetEnvironmentVariable("V4_AIR", strAir)
        Dim objSound As New Microsoft.DirectX.DirectSound.SecondaryBuffer(V4_TNC.V4Globals.memWaveStream, New Microsoft.DirectX.DirectSound.BufferDescription, New Microsoft.DirectX.DirectSound.Device)
        objSound.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
    End Sub

    ''' <summary>
    ''' Makes a data frame of 16 characters with V4 TNC's own encoder and modulator, each
    ''' intCorruptEvery-th symbol changed (0: none), the way a TNC with default settings would.
    ''' </summary>
    Public Shared Sub MakeFrame(ByVal strText As String, ByVal intCorruptEvery As Integer)
        V4_TNC.V4Globals.V4CB.Encoding = 7
        V4_TNC.V4Globals.intLeaderLength = V4_TNC.V4Globals.intBaseLeaderLength
        V4_TNC.V4Globals.ClearSession()
        V4_TNC.V4Globals.bytOB = V4_TNC.V4Globals.GetBytes(strText)
        Dim bytSymbols() As Byte = New V4_TNC.V4EncodeDecode().EncodeOBqueueToSymbols()
        For intI As Integer = 0 To If(intCorruptEvery = 0, -1, bytSymbols.Length - 1) Step Math.Max(1, intCorruptEvery)
            bytSymbols(intI) = CByte((bytSymbols(intI) + 2) Mod 4)
        Next
        V4_TNC.V4Globals.objV4Mod.Mod1Car4FSK47B("", bytSymbols)
    End Sub

    ''' <summary>
    ''' Sets the call sign, the stand-in sound devices and the mode, and starts the codec.
    ''' </summary>
    Public Sub Open(ByVal strCall As String, ByVal strMode As String)
        For Each strCommand As String In {"MYCALL " & strCall, "CAPTURE " & CaptureDevice, "PLAYBACK " & PlaybackDevice, "MODE " & strMode, "CODEC TRUE"}
            Assert.DoesNotContain("FAULT", Command(strCommand))
        Next
    End Sub

    ''' <summary>
    ''' A test driver's answer to one command (see tests/TncDriver/Driver.vb).
    ''' </summary>
    Public Function Drive(ByVal strCommand As String) As String
        objProcess.StandardInput.WriteLine(strCommand)
        Dim strAnswer As String = Nothing
        Assert.True(queAnswers.TryTake(strAnswer, 30000), "no answer to " & strCommand)
        Return strAnswer
    End Function

    ''' <summary>
    ''' Drives strCommand until its answer contains strText, for up to intSeconds.
    ''' </summary>
    Public Function DriveUntil(ByVal strCommand As String, ByVal strText As String, ByVal intSeconds As Integer) As String
        Dim dttGiveUp As Date = Now.AddSeconds(intSeconds)
        Do
            Dim strAnswer As String = Drive(strCommand)
            If strAnswer.Contains(strText) Or Now > dttGiveUp Then Return strAnswer
            Thread.Sleep(200)
        Loop
    End Function

    Public ReadOnly Property Ini As String
        Get
            Return If(File.Exists(IniPath), File.ReadAllText(IniPath), "")
        End Get
    End Property

    ''' <summary>
    ''' The text so far of the logs named strLog: "Debug" or "Exceptions".
    ''' </summary>
    Public Function Logs(ByVal strLog As String) As String
        Return String.Concat(Directory.GetFiles(Path.Combine(Folder, "Logs"), "* " & strLog & " *").Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' The host leaves the control port (and so the data port).
    ''' </summary>
    Public Sub Hangup()
        objControl.Close()
    End Sub

    Public Function WaitForExit(ByVal intSeconds As Integer) As Boolean
        Return objProcess.WaitForExit(1000 * intSeconds)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If objControl IsNot Nothing Then objControl.Close()
        If objData IsNot Nothing Then objData.Close()
        If Not objProcess.HasExited Then objProcess.Kill()
        objProcess.WaitForExit(5000)
        For Each strUsed As String In {Folder, strAirFolder}
            Try
                Directory.Delete(strUsed, True)
            Catch ex As IOException
            End Try
        Next
    End Sub

End Class
