''' <summary>
''' The rate 1/2, constraint length 7 convolutional code (generators 171 and 133 octal) and its
''' soft-decision Viterbi decoder. A coded bit travels as one soft byte: 128 - amplitude for a sure
''' 0, 128 + amplitude for a sure 1.
''' </summary>
Public Class Viterbi

    Private Const intStates As Integer = 64
    Private Const intG1 As Integer = &H79 ' 171 octal
    Private Const intG2 As Integer = &H5B ' 133 octal

    ''' <summary>
    ''' Branch metric of each soft byte value for a coded 0 and a coded 1.
    ''' </summary>
    Private intMetric(1, 255) As Integer

    ''' <summary>
    ''' Log-likelihood metrics for soft bytes at 128 ± dblAmplitude under Gaussian noise at an Es/N0
    ''' of dblEsN0dB: scale × (log2(2 p(r|bit) / (p(r|0) + p(r|1))) - bias), so a sure match scores
    ''' about scale and a sure miss far below zero.
    ''' </summary>
    Public Sub GenerateMetrics(ByVal dblAmplitude As Double, ByVal dblEsN0dB As Double, ByVal dblBias As Double, ByVal intScale As Integer)
        Dim dblVariance As Double = dblAmplitude ^ 2 / (2 * 10 ^ (dblEsN0dB / 10))
        For intSoft As Integer = 0 To 255
            Dim dblLog0 As Double = -(intSoft - (128 - dblAmplitude)) ^ 2 / (2 * dblVariance)
            Dim dblLog1 As Double = -(intSoft - (128 + dblAmplitude)) ^ 2 / (2 * dblVariance)
            ' log(p0 + p1), kept finite where both are tiny.
            Dim dblLogSum As Double = Math.Max(dblLog0, dblLog1) + Math.Log(1 + Math.Exp(-Math.Abs(dblLog0 - dblLog1)))
            intMetric(0, intSoft) = CInt(intScale * ((dblLog0 - dblLogSum) / Math.Log(2) + 1 - dblBias))
            intMetric(1, intSoft) = CInt(intScale * ((dblLog1 - dblLogSum) / Math.Log(2) + 1 - dblBias))
        Next
    End Sub

    ''' <summary>
    ''' One 0/1 byte per coded bit: the G1 then the G2 output for each data bit, most significant bit
    ''' first, starting from the all-zero state. blnAddTail adds the six zero bits that return the
    ''' encoder to that state.
    ''' </summary>
    Public Function EncodeBytesToSymbolBits(ByVal bytData() As Byte, ByVal blnAddTail As Boolean) As Byte()
        Dim intDataBits As Integer = 8 * bytData.Length
        Dim intBits As Integer = intDataBits + If(blnAddTail, 6, 0)
        Dim bytCoded(2 * intBits - 1) As Byte
        Dim intRegister As Integer = 0
        For intI As Integer = 0 To intBits - 1
            Dim intBit As Integer = 0
            If intI < intDataBits Then intBit = (bytData(intI \ 8) >> (7 - intI Mod 8)) And 1
            intRegister = ((intRegister << 1) Or intBit) And &H7F
            bytCoded(2 * intI) = Parity(intRegister And intG1)
            bytCoded(2 * intI + 1) = Parity(intRegister And intG2)
        Next
        Return bytCoded
    End Function

    ''' <summary>
    ''' Decodes L soft bytes (L / 2 data bits, the last six the zero tail that ends in state 0) and
    ''' returns the first (L / 2 - 6) \ 8 bytes: 272 soft bytes give 16.
    ''' </summary>
    Public Function DecodeFromSymbolBits(ByVal bytSoft() As Byte) As Byte()
        Dim intSteps As Integer = bytSoft.Length \ 2
        Dim intPath(intStates - 1) As Integer
        Dim intNewPath(intStates - 1) As Integer
        ' The oldest register bit of the surviving path into each state, at each step.
        Dim bytOldest(intSteps - 1, intStates - 1) As Byte

        For intState As Integer = 1 To intStates - 1
            intPath(intState) = Integer.MinValue \ 2
        Next

        For intStep As Integer = 0 To intSteps - 1
            For intState As Integer = 0 To intStates - 1
                intNewPath(intState) = Integer.MinValue
                ' The register is the previous state's six bits, then the new bit (intState's
                ' lowest); the previous state is the register without its newest bit.
                For intOldest As Integer = 0 To 1
                    Dim intRegister As Integer = intState Or (intOldest << 6)
                    Dim intCandidate As Integer = intPath(intRegister >> 1) +
                        intMetric(Parity(intRegister And intG1), bytSoft(2 * intStep)) +
                        intMetric(Parity(intRegister And intG2), bytSoft(2 * intStep + 1))
                    If intCandidate > intNewPath(intState) Then
                        intNewPath(intState) = intCandidate
                        bytOldest(intStep, intState) = CByte(intOldest)
                    End If
                Next
            Next
            Dim intSwap() As Integer = intPath
            intPath = intNewPath
            intNewPath = intSwap
        Next

        ' Trace back from state 0 and pack the data bits, most significant first.
        Dim bytDecoded((intSteps - 6) \ 8 - 1) As Byte
        Dim intTrace As Integer = 0
        For intStep As Integer = intSteps - 1 To 0 Step -1
            If intStep < 8 * bytDecoded.Length And (intTrace And 1) = 1 Then
                bytDecoded(intStep \ 8) = bytDecoded(intStep \ 8) Or CByte(1 << (7 - intStep Mod 8))
            End If
            intTrace = (intTrace Or (CInt(bytOldest(intStep, intTrace)) << 6)) >> 1
        Next
        Return bytDecoded
    End Function

    Private Shared Function Parity(ByVal intValue As Integer) As Byte
        Dim intParity As Integer = 0
        While intValue <> 0
            intParity = intParity Xor (intValue And 1)
            intValue >>= 1
        End While
        Return CByte(intParity)
    End Function

End Class
