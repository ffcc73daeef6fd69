Public Class Channel

    ' Constants for Error and Log Functions
    Dim dblSQRT2 As Double = Math.Sqrt(2)
    Dim dblLog2E As Double = 1.4426950408889634 '  1/Math.Log(2)
    Dim dblLn2 As Double = Math.Log(2)
    ''' <summary>
    ''' Erf(2) takes the series path, so this initializer never reads dblErf2 before it is set.
    ''' </summary>
    Dim dblErf2 As Double = Erf(2)

    ' Calculate Error Function
    Private Function Erf(ByVal dblZ As Double) As Double

        ' Erf(Z) is the error function where Erf(-Z)=-Erf(Z)
        Dim X As Double, ZZ As Double, R As Double
        X = dblZ
        ZZ = dblZ * dblZ
        R = dblZ
        Dim F As Double = 1
        ' Beyond |Z| = 2 the value is blended linearly toward ±1; Z = 4 gives Erf(2) + 0.5 × (1 −
        ' Erf(2)).
        If dblZ > 2.0# Then
            Erf = dblErf2 + (dblZ - 2) / dblZ * (1 - dblErf2)
            Exit Function
        ElseIf dblZ < -2.0# Then
            Erf = -(dblErf2 + (dblZ + 2) / dblZ * (1 - dblErf2))
            Exit Function
        End If
        Dim I As Integer
        For I = 1 To 20
            F = F * I
            R = R * ZZ
            If I Mod 2 = 0 Then
                X = X + R / (F * (2 * I + 1))
            Else
                X = X - R / (F * (2 * I + 1))
            End If
        Next
        Erf = X * 2 / Math.Sqrt(Math.PI)
    End Function

    ' Calculate Log base 2
    Private Function Log2(ByVal dblX As Double) As Double
        ' Log2(X) is the inverse of function X = 2^Log2(X)
        Log2 = Math.Log(dblX) / dblLn2

    End Function

    ' Calculate the normal distribution
    Public Function Normal(ByVal dblX As Double) As Double
        ' Number of standard deviations
        Normal = 0.5 + 0.5 * Erf(dblX / dblSQRT2)
    End Function

    ''' <summary>
    ''' Rnd(1) − 0.5 lies in [−0.5, 0.5), so Normal − 0.5 stays within about ±0.19 and the sample
    ''' within about ±|dblPeakValue|.
    ''' </summary>
    Public Function GenNoise(ByVal dblPeakValue As Double)

        ' generate a noise sample after filter
        ' r = 1D realization of Gaussian noise
        ' Note: This formula will always generate the highest peak of the 
        ' actual peak distribution in real narrow-band active filters.
        GenNoise = 5.222 * Math.Abs(dblPeakValue) * (Normal(Rnd(1) - 0.5) - 0.5)


    End Function

End Class
