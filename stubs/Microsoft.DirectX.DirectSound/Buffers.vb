' STAND-IN: part of the virtual sound card (see Devices.vb): the playback buffer, which puts a wave
' on the air, and the capture buffer, which fills its ring in real time with what is on the air.

Public Class BufferDescription
    Public Flags As BufferDescriptionFlags
End Class

Public Structure BufferStatus
    Public Playing As Boolean
End Structure

Public Structure WaveFormat
    Public FormatTag As WaveFormatTag
    Public Channels As Short
    Public SamplesPerSecond As Integer
    Public AverageBytesPerSecond As Integer
    Public BlockAlign As Short
    Public BitsPerSample As Short
End Structure

Public Class CaptureBufferDescription
    Public BufferBytes As Integer
    Public Format As WaveFormat
End Class

Public Structure BufferPositionNotify
    ''' <summary>
    ''' The byte offset in the capture ring whose passing sets the event.
    ''' </summary>
    Public Offset As Integer
    Public EventNotifyHandle As IntPtr
End Structure

''' <summary>
''' A sound to play: a RIFF wave of 16-bit mono PCM at any rate, converted to the air's 48 kHz.
''' </summary>
Public Class SecondaryBuffer

    ''' <summary>
    ''' Attenuation in hundredths of a dB: 0 is full level, -2000 is a tenth of the amplitude.
    ''' </summary>
    Public Volume As Integer
    Private ReadOnly dblSamples() As Double
    Private lngEnd As Long

    Public Sub New(ByVal objStream As Stream, ByVal objDescription As BufferDescription, ByVal objDevice As Device)
        Dim objReader As New BinaryReader(objStream)
        Dim intRate As Integer = Air.SampleRate
        Dim shoWave() As Short = {}
        objReader.ReadBytes(12) ' "RIFF", size, "WAVE"
        Do While objStream.Position + 8 <= objStream.Length
            Dim strChunk As String = Text.Encoding.ASCII.GetString(objReader.ReadBytes(4))
            Dim intSize As Integer = objReader.ReadInt32
            Dim bytChunk() As Byte = objReader.ReadBytes(intSize)
            If strChunk = "fmt " Then
                intRate = BitConverter.ToInt32(bytChunk, 4)
            ElseIf strChunk = "data" Then
                ReDim shoWave(bytChunk.Length \ 2 - 1)
                Buffer.BlockCopy(bytChunk, 0, shoWave, 0, 2 * shoWave.Length)
            End If
        Loop
        ' Linear interpolation to the air's rate.
        ReDim dblSamples(CInt(CLng(shoWave.Length) * Air.SampleRate \ intRate) - 1)
        For intI As Integer = 0 To dblSamples.Length - 1
            Dim dblPosition As Double = CDbl(intI) * intRate / Air.SampleRate
            Dim intBefore As Integer = CInt(Math.Floor(dblPosition))
            Dim intAfter As Integer = Math.Min(intBefore + 1, shoWave.Length - 1)
            dblSamples(intI) = shoWave(intBefore) + (dblPosition - intBefore) * (CInt(shoWave(intAfter)) - shoWave(intBefore))
        Next
    End Sub

    Public Sub Play(ByVal intPriority As Integer, ByVal enmFlags As BufferPlayFlags)
        Dim dblGain As Double = Math.Pow(10, Volume / 2000.0)
        Dim shoAir(dblSamples.Length - 1) As Short
        For intI As Integer = 0 To shoAir.Length - 1
            shoAir(intI) = CShort(Math.Max(-32768, Math.Min(32767, dblGain * dblSamples(intI))))
        Next
        Dim lngStart As Long = Air.Clock
        Air.Put(lngStart, shoAir)
        lngEnd = lngStart + shoAir.Length
    End Sub

    ''' <summary>
    ''' Playing lasts the sound's real duration from Play.
    ''' </summary>
    Public ReadOnly Property Status As BufferStatus
        Get
            Return New BufferStatus With {.Playing = Air.Clock < lngEnd}
        End Get
    End Property
End Class

''' <summary>
''' A ring of 48 kHz 16-bit mono samples, filled in real time by its own thread with what is on the
''' air plus a low noise floor.
''' </summary>
Public Class CaptureBuffer
    Implements IDisposable

    Private ReadOnly bytRing() As Byte
    Private intWritePosition As Integer
    Private blnRunning As Boolean
    Private thrFill As Thread
    Private ReadOnly objRandom As New Random
    Private objPositions() As BufferPositionNotify = {}
    Private objEvents() As EventWaitHandle = {}

    Public Sub New(ByVal objDescription As CaptureBufferDescription, ByVal objCapture As Capture)
        ReDim bytRing(objDescription.BufferBytes - 1)
    End Sub

    ''' <summary>
    ''' The ring always loops, whatever blnLooping says.
    ''' </summary>
    Public Sub Start(ByVal blnLooping As Boolean)
        If blnRunning Then Exit Sub
        blnRunning = True
        thrFill = New Thread(AddressOf Fill)
        thrFill.IsBackground = True
        thrFill.Start()
    End Sub

    Public Sub [Stop]()
        blnRunning = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        blnRunning = False
    End Sub

    ''' <summary>
    ''' Both positions are where the next sample will be written: everything before it is ready.
    ''' </summary>
    Public Sub GetCurrentPosition(ByRef intCapturePosition As Integer, ByRef intReadPosition As Integer)
        SyncLock bytRing
            intCapturePosition = intWritePosition
            intReadPosition = intWritePosition
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns intCount bytes from intOffset, wrapping at the end of the ring.
    ''' </summary>
    Public Function Read(ByVal intOffset As Integer, ByVal objType As Type, ByVal enmFlags As LockFlag, ByVal intCount As Integer) As Array
        Dim bytData(intCount - 1) As Byte
        SyncLock bytRing
            For intI As Integer = 0 To intCount - 1
                bytData(intI) = bytRing((intOffset + intI) Mod bytRing.Length)
            Next
        End SyncLock
        Return bytData
    End Function

    Friend Sub SetPositions(ByVal objNewPositions() As BufferPositionNotify, ByVal intCount As Integer)
        Dim objNewEvents(intCount - 1) As EventWaitHandle
        For intI As Integer = 0 To intCount - 1
            objNewEvents(intI) = New EventWaitHandle(False, EventResetMode.AutoReset)
            objNewEvents(intI).SafeWaitHandle = New SafeWaitHandle(objNewPositions(intI).EventNotifyHandle, False)
        Next
        SyncLock bytRing
            objPositions = objNewPositions
            objEvents = objNewEvents
        End SyncLock
    End Sub

    Private Sub Fill()
        Dim lngNext As Long = Air.Clock - Air.Lag
        Do While blnRunning
            Thread.Sleep(10)
            Dim lngTarget As Long = Air.Clock - Air.Lag
            ' After a stall, what the ring cannot hold is skipped.
            lngNext = Math.Max(lngNext, lngTarget - bytRing.Length \ 2)
            If lngTarget > lngNext Then
                Dim intMix(CInt(lngTarget - lngNext) - 1) As Integer
                Air.Mix(lngNext, intMix)
                SyncLock bytRing
                    Dim intFrom As Integer = intWritePosition
                    For intI As Integer = 0 To intMix.Length - 1
                        ' Gaussian noise with a standard deviation of 30 (-61 dB of full scale).
                        Dim dblNoise As Double = 30 * Math.Sqrt(-2 * Math.Log(1 - objRandom.NextDouble)) * Math.Cos(2 * Math.PI * objRandom.NextDouble)
                        Dim shoSample As Short = CShort(Math.Max(-32768, Math.Min(32767, intMix(intI) + dblNoise)))
                        bytRing(intWritePosition) = CByte(shoSample And &HFF)
                        bytRing(intWritePosition + 1) = CByte((shoSample >> 8) And &HFF)
                        intWritePosition = (intWritePosition + 2) Mod bytRing.Length
                    Next
                    For intI As Integer = 0 To objEvents.Length - 1
                        If Passed(intFrom, 2 * intMix.Length, objPositions(intI).Offset) Then objEvents(intI).Set()
                    Next
                End SyncLock
                lngNext = lngTarget
            End If
        Loop
    End Sub

    ''' <summary>
    ''' True when writing intLength bytes from intFrom went over intOffset.
    ''' </summary>
    Private Function Passed(ByVal intFrom As Integer, ByVal intLength As Integer, ByVal intOffset As Integer) As Boolean
        Return (intOffset - intFrom + bytRing.Length) Mod bytRing.Length < intLength
    End Function
End Class

''' <summary>
''' Sets events as the capture buffer's write position passes given offsets.
''' </summary>
Public Class Notify
    Private ReadOnly objBuffer As CaptureBuffer

    Public Sub New(ByVal objCaptureBuffer As CaptureBuffer)
        objBuffer = objCaptureBuffer
    End Sub

    Public Sub SetNotificationPositions(ByVal objPositions() As BufferPositionNotify, ByVal intCount As Integer)
        objBuffer.SetPositions(objPositions, intCount)
    End Sub
End Class
