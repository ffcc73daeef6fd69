''' <summary>
''' Radix-2 complex fast Fourier transform, used by the waterfall and spectrum displays.
''' </summary>
Public Class V4FFT

    ''' <summary>
    ''' Transforms intPoints (a power of 2) complex samples into the Out arrays, which must hold at
    ''' least intPoints values. The inverse transform divides by intPoints, so the two round-trip.
    ''' </summary>
    Public Sub FourierTransform(ByVal intPoints As Integer, ByVal dblRealIn() As Double, ByVal dblImagIn() As Double, ByVal dblRealOut() As Double, ByVal dblImagOut() As Double, ByVal blnInverse As Boolean)

        Dim intBits As Integer = CInt(Math.Log(intPoints, 2))

        ' Bit-reversed copy: index 1 of 8 points (001) goes to 4 (100).
        For intI As Integer = 0 To intPoints - 1
            Dim intReversed As Integer = 0
            For intB As Integer = 0 To intBits - 1
                If (intI And (1 << intB)) <> 0 Then intReversed = intReversed Or (1 << (intBits - 1 - intB))
            Next
            dblRealOut(intReversed) = dblRealIn(intI)
            dblImagOut(intReversed) = dblImagIn(intI)
        Next

        Dim dblSign As Double = If(blnInverse, 1.0, -1.0)
        Dim intSize As Integer = 2
        While intSize <= intPoints
            Dim dblAngle As Double = dblSign * 2 * Math.PI / intSize
            For intStart As Integer = 0 To intPoints - 1 Step intSize
                For intK As Integer = 0 To intSize \ 2 - 1
                    Dim dblWr As Double = Math.Cos(dblAngle * intK)
                    Dim dblWi As Double = Math.Sin(dblAngle * intK)
                    Dim intTop As Integer = intStart + intK
                    Dim intBottom As Integer = intTop + intSize \ 2
                    Dim dblTr As Double = dblWr * dblRealOut(intBottom) - dblWi * dblImagOut(intBottom)
                    Dim dblTi As Double = dblWr * dblImagOut(intBottom) + dblWi * dblRealOut(intBottom)
                    dblRealOut(intBottom) = dblRealOut(intTop) - dblTr
                    dblImagOut(intBottom) = dblImagOut(intTop) - dblTi
                    dblRealOut(intTop) += dblTr
                    dblImagOut(intTop) += dblTi
                Next
            Next
            intSize *= 2
        End While

        If blnInverse Then
            For intI As Integer = 0 To intPoints - 1
                dblRealOut(intI) /= intPoints
                dblImagOut(intI) /= intPoints
            Next
        End If

    End Sub

End Class
