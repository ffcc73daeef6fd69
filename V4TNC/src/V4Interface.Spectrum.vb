Imports Microsoft.DirectX.DirectSound
Imports V4_TNC.V4Globals
Imports System.Xml
Imports System.Media

Partial Public Class V4Interface
    Inherits System.Windows.Forms.Form

    Public Delegate Sub V4ReceivedDataEventHandler(ByVal bytData() As Byte)
    Public Delegate Sub WMKeyEventHandler(ByVal blnPTT As Boolean)
    Public Delegate Sub WMPlaySoundEventHandler(ByVal strWaveFileName As String)
    Public Delegate Sub WMStatusEventHandler(ByVal stcStatus As V4Globals.Status)

    ' Graphic variables

    Private Sub UpdateSpectrum(ByRef dblNewSamples() As Double)
        ' The spectrum is painted on a new bitmap (bmpNewSpectrum) which is then
        ' drawn to the display panel

        ' Variables for formatting
        Static Dim dblMinReferenceLevel As Double                   ' Our minimum reference level

        Static Dim dblCurrentSample(0 To 2047) As Double            ' Array to hold our current samples
        Static Dim dblImaginarySample(0 To 2047) As Double          ' Array to hold our current imaginary samples
        Static Dim dblReal(0 To 2047) As Double                     ' Array to hold our real values (2k FFT)
        Static Dim dblImaginary(0 To 2047) As Double                ' Array to hold our imaginary values (2k FFT)
        Static Dim intPlotPoint(0 To 255) As Integer
        Static Dim intIndex As Integer = 0                          ' Our new index for the samples

        Static Dim dblFFTPoint(0 To 239) As Double                  ' Array for our reduced dataset of points to plot
        Static Dim intPreviousFFTPoint(0 To 239) As Integer         ' Array for our previously plotted points (to blank)

        ' Conduct FFT on newest window

        Dim dblMaxPower As Double
        Dim dblMinPower As Double

        ' Start at sample 0
        dblMaxPower = 0.0000000001
        dblMinPower = 10000000000.0

        Try
            ' Only every fourth sample is kept, and intIndex is Static, so a 2048-point window
            ' builds up across calls. Samples left in this batch after the window fills are
            ' dropped.
            For intSamplesAvailable = 0 To dblNewSamples.Length - 1 Step 4

                dblCurrentSample(intIndex) = dblNewSamples(intSamplesAvailable)

                intIndex += 1

                ' Have we got our full sampleset?
                If intIndex > 2047 Then
                    Exit For
                End If
            Next

            ' Do we have a full matrix of samples?
            If intIndex < 2048 Then
                ' A partly filled window is kept for the next call. Nothing is drawn until all
                ' 2048 slots are filled.
                Exit Sub
            Else
                intIndex = 0
            End If

            ' Run the FFT
            Static FFTEngine As New V4FFT

            ' dblImaginarySample is never written, so the transform always gets a purely real
            ' input.
            FFTEngine.FourierTransform(2048, dblCurrentSample, dblImaginarySample, dblReal, dblImaginary, False)

            ' Smooth the power of each point and track the range of the data
            For intCurrentPoint = 0 To dblFFTPoint.Length - 1
                ' Plots bins 140 to 379 only. Power is re² + im², smoothed as 60% new plus 40% of
                ' the previous frame.
                dblFFTPoint(intCurrentPoint) = 0.6 * (dblReal(intCurrentPoint + 140) ^ 2 + dblImaginary(intCurrentPoint + 140) ^ 2) + 0.4 * dblFFTPoint(intCurrentPoint)
                ' dblMaxPower ends as the largest smoothed power and dblMinPower as the
                ' smallest. The seeds 1e-10 and 1e10 are always overtaken.
                dblMaxPower = System.Math.Max(dblMaxPower, dblFFTPoint(intCurrentPoint))
                dblMinPower = System.Math.Min(dblMinPower, dblFFTPoint(intCurrentPoint))
            Next
            ' A spread wider than 40 dB (ratio below 1e-4) lets the reference follow the peak,
            ' falling by 10% per frame once the peak drops. Otherwise it is raised so the weakest
            ' point sits at the bottom of the 40 dB range.
            If dblMinPower / dblMaxPower < 0.0001 Then          'for non-linear relation between linear and log scale (i.e: db)
                dblMinReferenceLevel = System.Math.Max(dblMaxPower, dblMinReferenceLevel * 0.9) 'here the level tops and slowly falls down (provides AGC capability)
            Else
                dblMinReferenceLevel = System.Math.Max(10000 * dblMinPower, dblMaxPower)
            End If

            ' The image is stretched rather than autosized, so its borders can be
            ' addressed in Design View

            ' Create Instructions for Plotting Real Graph
            ' This removes the previous values on the screen
            If bmpNewSpectrum IsNot Nothing Then bmpNewSpectrum.Dispose()
            bmpNewSpectrum = New Bitmap(bmpSpectrum.Width, bmpSpectrum.Height)
            For intCurrentPoint = 0 To dblFFTPoint.Length - 1

                Dim intNewFFTPoint As Integer
                ' The reference level is never below any point, so rows run from 0 (at the
                ' reference) to Height-1 (at -40 dB). For example, with Height 101, a point 20 dB
                ' down lands on row 50.
                intNewFFTPoint = -0.25 * (bmpSpectrum.Height - 1) * System.Math.Log10(System.Math.Max(dblFFTPoint(intCurrentPoint), dblMinReferenceLevel / 10000) / dblMinReferenceLevel)

                ' Specify the colour of the plot
                Dim colGraphColour As Color = Color.Yellow

                ' If we are in the region of tuning lines, paint over them instead to maintain the graph visuals
                If intCurrentPoint = 120 Then
                    For y = 0 To bmpSpectrum.Height - 1
                        bmpNewSpectrum.SetPixel(intCurrentPoint, y, Color.Tomato)
                    Next

                ElseIf intCurrentPoint = 103 - (1 + System.Math.Round(V4CB.Tuning / 5.859375)) Or intCurrentPoint = 137 + (1 + System.Math.Round(V4CB.Tuning / 5.859375)) Then
                    For y = 0 To bmpSpectrum.Height - 1
                        bmpNewSpectrum.SetPixel(intCurrentPoint, y, Color.Chartreuse)
                    Next

                    ' Clear previous sample
                Else
                    bmpNewSpectrum.SetPixel(intCurrentPoint, intPreviousFFTPoint(intCurrentPoint), Color.Black)

                    ' The second pixel is drawn only when it still falls inside the bitmap.
                    If intPreviousFFTPoint(intCurrentPoint) < bmpSpectrum.Height - 2 Then
                        bmpNewSpectrum.SetPixel(intCurrentPoint, intPreviousFFTPoint(intCurrentPoint) + 1, Color.Black)
                    End If

                    intPreviousFFTPoint(intCurrentPoint) = intNewFFTPoint

                    bmpNewSpectrum.SetPixel(intCurrentPoint, intNewFFTPoint, Color.Yellow)

                    If intNewFFTPoint < bmpSpectrum.Height - 2 Then
                        bmpNewSpectrum.SetPixel(intCurrentPoint, intNewFFTPoint + 1, Color.Gold)
                    End If
                End If
            Next

            ' Paint New Data To Screen

            ' Dispose of old graphic object before creating new
            If Not IsNothing(graFrequency) Then
                graFrequency.Dispose()
            End If

            graFrequency = pnlWaterfall.CreateGraphics()

            graFrequency.DrawImage(bmpNewSpectrum, 0, 0)

        Catch ex As Exception
            V4Logs.Exception("[UpdateSpectrum] Err: " & ex.ToString)
        End Try
    End Sub

    Private Sub rdoSpectrum_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoSpectrum.CheckedChanged
        If Not blnWasSpectrum Then
            InititializeSpectrum(Color.Black)
        End If
        blnWasSpectrum = True
    End Sub


    Private Sub rdoWaterfall_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoWaterfall.CheckedChanged
        ' Guard to prevent unnecessary call
        If blnWasSpectrum And rdoWaterfall.Checked Then
            InititializeSpectrum(Color.Black)
        End If
        blnWasSpectrum = False
    End Sub

    Private Structure DeviceDescription
        ''' <summary>
        ''' List controls show this text for each sound device.
        ''' </summary>
        Overrides Function ToString() As String
            Return info.Description
        End Function

        Sub New(ByVal d As DeviceInformation)
            info = d
        End Sub

        Public info As DeviceInformation
    End Structure

End Class
