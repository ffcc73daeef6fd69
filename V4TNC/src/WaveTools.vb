''' <summary>
''' Writes mono 16-bit PCM RIFF (.wav) files.
''' </summary>
Public Class WaveTools

    ''' <summary>
    ''' Writes the samples scaled so that the largest magnitude becomes 32000, whatever their range:
    ''' ±2 noise and ±32767 audio both come out near full scale. intBitsPerSample is 16, the only
    ''' size written.
    ''' </summary>
    Public Sub WriteFloatingRIFF(ByVal strFilename As String, ByVal intSampleRate As Integer, ByVal intBitsPerSample As Integer, ByVal dblSamples() As Double)

        Dim dblPeak As Double = 0
        For Each dblSample As Double In dblSamples
            dblPeak = Math.Max(dblPeak, Math.Abs(dblSample))
        Next

        Dim shoSamples(dblSamples.Length - 1) As Short
        If dblPeak > 0 Then
            For intI As Integer = 0 To dblSamples.Length - 1
                shoSamples(intI) = CShort(32000 * dblSamples(intI) / dblPeak)
            Next
        End If

        File.WriteAllBytes(strFilename, RIFF(intSampleRate, shoSamples))

    End Sub

    ''' <summary>
    ''' The bytes of a mono 16-bit PCM RIFF file holding the samples.
    ''' </summary>
    Friend Shared Function RIFF(ByVal intSampleRate As Integer, ByVal shoSamples() As Short) As Byte()

        Dim objStream As New MemoryStream
        Dim objWriter As New BinaryWriter(objStream)

        objWriter.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
        objWriter.Write(36 + 2 * shoSamples.Length)
        objWriter.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
        objWriter.Write(16)                     ' fmt chunk size
        objWriter.Write(CShort(1))              ' PCM
        objWriter.Write(CShort(1))              ' mono
        objWriter.Write(intSampleRate)
        objWriter.Write(2 * intSampleRate)      ' bytes per second
        objWriter.Write(CShort(2))              ' bytes per sample
        objWriter.Write(CShort(16))             ' bits per sample
        objWriter.Write(Text.Encoding.ASCII.GetBytes("data"))
        objWriter.Write(2 * shoSamples.Length)
        For Each shoSample As Short In shoSamples
            objWriter.Write(shoSample)
        Next

        Return objStream.ToArray

    End Function

End Class
