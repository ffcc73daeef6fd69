' STAND-IN: part of the virtual sound card (see Devices.vb). The "air" is one folder shared by every
' process on this machine: the V4_AIR environment variable, else v4-air under the temp folder. A
' played sound is a file of 48 kHz 16-bit mono samples named after the sample clock tick at which
' it starts; a capture hears, at each tick, the sum of every file's sample due then.

Friend Module Air

    Public Const SampleRate As Integer = 48000
    ''' <summary>
    ''' Captures stay this many samples (0.1 s) behind the clock, so a sound played "now" is on the
    ''' air before anyone hears that moment.
    ''' </summary>
    Public Const Lag As Integer = 4800

    Private ReadOnly dicLoaded As New Dictionary(Of String, Short())
    Private intPutCount As Integer

    Public ReadOnly Property Folder As String
        Get
            Dim strFolder As String = Environment.GetEnvironmentVariable("V4_AIR")
            If String.IsNullOrEmpty(strFolder) Then strFolder = Path.Combine(Path.GetTempPath, "v4-air")
            Directory.CreateDirectory(strFolder)
            Return strFolder
        End Get
    End Property

    ''' <summary>
    ''' The sample clock shared by every process: samples since 0001-01-01 UTC.
    ''' </summary>
    Public Function Clock() As Long
        Return CLng(DateTime.UtcNow.Ticks * (SampleRate / TimeSpan.TicksPerSecond))
    End Function

    ''' <summary>
    ''' Puts the samples on the air from the given tick. The file is written under a temporary name
    ''' and then renamed, so no capture reads it half written.
    ''' </summary>
    Public Sub Put(ByVal lngStart As Long, ByVal shoSamples() As Short)
        Dim bytData(2 * shoSamples.Length - 1) As Byte
        Buffer.BlockCopy(shoSamples, 0, bytData, 0, bytData.Length)
        Dim strName As String = lngStart.ToString & "_" & shoSamples.Length.ToString & "_" &
            Process.GetCurrentProcess.Id.ToString & "_" & Interlocked.Increment(intPutCount).ToString
        Dim strTemp As String = Path.Combine(Folder, strName & ".tmp")
        File.WriteAllBytes(strTemp, bytData)
        File.Move(strTemp, Path.Combine(Folder, strName & ".pcm"))
    End Sub

    ''' <summary>
    ''' Adds to intMix(i) every air sample due at tick lngStart + i, and removes files that ended
    ''' more than 10 seconds before lngStart.
    ''' </summary>
    Public Sub Mix(ByVal lngStart As Long, ByVal intMix() As Integer)
        For Each strFile As String In Directory.GetFiles(Folder, "*.pcm")
            Dim strName As String = Path.GetFileNameWithoutExtension(strFile)
            Dim strParts() As String = strName.Split("_"c)
            Dim lngFileStart As Long = CLng(strParts(0))
            Dim lngFileEnd As Long = lngFileStart + CLng(strParts(1))
            If lngFileEnd < lngStart - 10 * SampleRate Then
                Try
                    File.Delete(strFile)
                Catch ex As IOException
                End Try
            End If
            If lngFileEnd > lngStart And lngFileStart < lngStart + intMix.Length Then
                Dim shoSamples() As Short = Load(strName, strFile)
                Dim lngFirst As Long = Math.Max(lngStart, lngFileStart)
                Dim lngLast As Long = Math.Min(lngStart + intMix.Length, lngFileEnd) - 1
                For lngTick As Long = lngFirst To lngLast
                    intMix(CInt(lngTick - lngStart)) += shoSamples(CInt(lngTick - lngFileStart))
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads a file once and keeps it while it is on the air. A file deleted meanwhile is silence.
    ''' </summary>
    Private Function Load(ByVal strName As String, ByVal strFile As String) As Short()
        SyncLock dicLoaded
            Dim shoSamples() As Short = Nothing
            If Not dicLoaded.TryGetValue(strName, shoSamples) Then
                Dim bytData() As Byte
                Try
                    bytData = File.ReadAllBytes(strFile)
                Catch ex As IOException
                    bytData = New Byte(2 * CInt(strName.Split("_"c)(1)) - 1) {}
                End Try
                ReDim shoSamples(bytData.Length \ 2 - 1)
                Buffer.BlockCopy(bytData, 0, shoSamples, 0, bytData.Length)
                If dicLoaded.Count > 50 Then dicLoaded.Clear()
                dicLoaded.Add(strName, shoSamples)
            End If
            Return shoSamples
        End SyncLock
    End Function

End Module
