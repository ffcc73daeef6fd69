' Turns outbound text into interleaved two-bit symbols for transmission, and turns received symbol
' bits back into codewords. EncodeOBqueueToSymbols takes up to 16 bytes from the shared outbound
' buffer bytOB under objbytOBLock. It can pack them as 7-bit characters, then adds a CRC,
' Viterbi-encodes the result, pairs the coded bits into symbols and interleaves them.
' DecodeViterbiIQSymbols runs the reverse path, de-interleaving bit pairs before the Viterbi
' decoder. Both paths use the one Viterbi object whose metrics the constructor generates.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Math
Public Class V4EncodeDecode

    Dim objDemodulate As V4Demod 'Demodulation object
    Dim frmWMInterface As V4Interface
    Dim objVBViterbi As Viterbi 'Viterbi decoding class

    Const intMAXSUMS As Integer = 8
    Const intMATCHINGIDTHRESH As Integer = 12

    Public Event V4ReceivedData(ByVal bytData() As Byte)

    Private Structure IBPackets
        Dim PSN As Byte
        Dim Data() As Byte
    End Structure

    Public Function DecodeViterbiIQSymbols(ByRef bytIQSymbols() As Byte) As Byte()
        'Deinterleave, then decode the viterbi symbols and get the codeword back
        Dim bytViterbiSymbols() As Byte = DeInterleave(bytIQSymbols)
        Dim bytCodeWord() As Byte = objVBViterbi.DecodeFromSymbolBits(bytViterbiSymbols)

        Return bytCodeWord

    End Function

    Sub New()
        objDemodulate = New V4Demod 'The object to do all the FSK demodulation
        objVBViterbi = New Viterbi
        objVBViterbi.GenerateMetrics(100, 5, 0, 4)
    End Sub

    Public Function EncodeOBqueueToSymbols() As Byte()
        'Encodes from the outbound queue to a codeword...then encodes to I/Q symbols for transmission
        Dim bytSectorCol() As Byte
        Dim bytSymbolsCol() As Byte
        Dim bytEmpty() As Byte = {} 'The return value...in case there is no data to return
        Dim intSectorLength As Integer
        Dim bytSectorDataCol() As Byte

        ' The pending data is dequeued before the lock is taken; bytOB is then read and trimmed
        ' inside the lock, so taking and removing a frame is one step for any code using the same
        ' lock.
        DequeueOutboundPending()

        SyncLock objbytOBLock 'Critical region...lock it down

            If bytOB.Length = 0 Then
                ' An empty buffer yields a zero-length array rather than Nothing.
                Return bytEmpty
            End If

            intSectorLength = 16 'FrameLength

            ' ReDim zero-fills the array, so a frame with fewer than 16 queued bytes is padded: 5
            ' bytes leave entries 5 to 15 at 0.
            ReDim bytSectorCol(0 To intSectorLength - 1)

            ' With 20 queued bytes, the first 16 form the frame and the other 4 become the new
            ' bytOB; with 16 or fewer, the whole buffer is taken and bytOB is left empty.
            If bytOB.Length > intSectorLength Then

                Array.Copy(bytOB, 0, bytSectorCol, 0, intSectorLength)

                ReDim bytSectorDataCol(0 To bytOB.Length - intSectorLength - 1)
                Array.Copy(bytOB, intSectorLength, bytSectorDataCol, 0, bytSectorDataCol.Length)
                bytOB = bytSectorDataCol

            Else

                Array.Copy(bytOB, 0, bytSectorCol, 0, bytOB.Length)

                ReDim bytOB(0 To -1)

            End If

            Array.Copy(bytSectorCol, 0, bytOBFrameInProcess, 0, bytSectorCol.Length)
            ' bytOBFrameInProcess needs at least 17 entries, since the frame fills 0 to 15 before
            ' index 16 is written.
            bytOBFrameInProcess(intSectorLength) = 6 'EOF indicator...temporary

            'Encode now from ascii to codeword

            If V4CB.Encoding = 7 Then
                ' Packing turns 16 characters into 14 bytes, while bytOBFrameInProcess keeps the
                ' unpacked copy.
                bytSectorCol = Pack7BitASCIIToBytes(bytSectorCol)
            End If

            GenCRC8(bytSectorCol)

            ReDim Preserve bytSectorCol(0 To bytSectorCol.Length) 'Append a 0 to make it an even # of byte pairs
            bytSymbolsCol = objVBViterbi.EncodeBytesToSymbolBits(bytSectorCol, False)

            ReDim bytSectorCol(0 To bytSymbolsCol.Length \ 2 - 1)

            ' Each pair of coded bits becomes one symbol from 0 to 3, with the even-index bit
            ' worth 2 and the odd-index bit worth 1: bits 1,0 give 2 and bits 1,1 give 3.
            For i = 0 To bytSymbolsCol.Length - 1
                If bytSymbolsCol(i) = 1 Then
                    bytSectorCol(i \ 2) += 2 - i Mod 2
                End If
            Next

            If V4CB.Encoding = 7 Then
                ' Under 7-bit packing the last two symbols are cut before interleaving, so that
                ' frame is two symbols shorter.
                ReDim Preserve bytSectorCol(0 To bytSectorCol.Length - 3)
            End If

            bytSymbolsCol = Interleave(bytSectorCol)

            Return bytSymbolsCol

        End SyncLock

    End Function

    ''' <summary>
    ''' Writes symbols into a grid nine wide, column by column: the position steps by 9 and, past
    ''' the end, wraps to one past the previous column's start. For 144 symbols, symbol 1 lands at 9
    ''' and symbol 16 at 1. Lengths other than 144 or 126 come back unchanged.
    ''' </summary>
    Public Function Interleave(ByRef bytSym() As Byte) As Byte()
        Dim intIndex As Integer
        Dim intInterval As Integer = 9
        Dim bytRearranged(0 To bytSym.Length - 1) As Byte

        If Not (bytSym.Length = 144 Or bytSym.Length = 126) Then
            Return bytSym
        End If

        For i = 0 To bytSym.Length - 1
            bytRearranged(intIndex) = bytSym(i)
            intIndex += intInterval
            If intIndex >= bytRearranged.Length Then
                intIndex -= (bytRearranged.Length - 1)
            End If
        Next


        Return bytRearranged
    End Function

    ''' <summary>
    ''' Undoes Interleave on bit pairs, so the position steps by 18 and wraps by subtracting the
    ''' length minus 22; for 308 entries it reads at 0, 18, ..., 270, then 2. Only the first 288 or
    ''' 252 entries are rearranged, and the last 20 output entries stay zero.
    ''' </summary>
    Public Function DeInterleave(ByRef bytSym() As Byte) As Byte()
        Dim intIndex As Integer
        Dim intInterval As Integer = 18
        Dim bytRearranged(0 To bytSym.Length - 1) As Byte

        If Not (bytSym.Length = 308 Or bytSym.Length = 272) Then
            Return bytSym
        End If

        For i = 0 To (bytSym.Length - 20) \ 2 - 1
            bytRearranged(2 * i) = bytSym(intIndex)
            bytRearranged(2 * i + 1) = bytSym(intIndex + 1)
            intIndex += intInterval
            If intIndex >= bytSym.Length - 20 Then
                intIndex -= (bytRearranged.Length - 22)
            End If
        Next

        Return bytRearranged
    End Function

    ''' <summary>
    ''' Bits run most significant first across byte boundaries, so 'A' (41h) followed by 'B' (42h)
    ''' gives a first byte of 83h. Bits still in the accumulator when the input ends are dropped.
    ''' </summary>
    Public Function Pack7BitASCIIToBytes(ByRef bytData() As Byte) As Byte()
        'This takes an array of bytes (each a 7-bit ASCII char) and packs it into 8-bit bytes; reducing length by 12.5%
        Dim bytAccum As Byte
        Dim Outbytes() As Byte
        Dim intOffset As Integer

        ReDim Outbytes(0 To (7 * bytData.Length) \ 8 - 1)
        For i = 0 To bytData.Length - 1

            Select Case i Mod 8
                Case 0
                    bytAccum = bytData(i) << 1
                Case 1, 2, 3, 4, 5, 6
                    ' Character k of a group (1 to 6) gives its top k bits to finish the current
                    ' byte, and its low 7 minus k bits, shifted to the top, start the next byte.
                    bytAccum += bytData(i) >> (7 - i Mod 8)
                    Outbytes(intOffset) = bytAccum
                    intOffset += 1
                    bytAccum = bytData(i) << (i Mod 8 + 1)
                Case 7
                    ' The eighth character exactly fills the seven open low bits, so each group of
                    ' eight ends on a byte boundary.
                    bytAccum += bytData(i) And &H7F
                    Outbytes(intOffset) = bytAccum
                    intOffset += 1
            End Select
        Next

        Return Outbytes

    End Function

    ''' <summary>
    ''' Reverses Pack7BitASCIIToBytes, turning every seven bytes into eight characters.
    ''' </summary>
    Public Function UnPackBytesTo7BitASCII(ByRef bytData() As Byte) As Byte()
        'This takes an array of bytes where each character is packed into 7 bits, and puts each character into its own byte
        Dim bytAccum As Byte
        Dim Outbytes() As Byte
        Dim intOffset As Integer

        ReDim Outbytes(0 To (8 * bytData.Length) \ 7 - 1)

        For i = 0 To bytData.Length - 1

            Select Case i Mod 7
                Case 0
                    Outbytes(intOffset) = bytData(i) >> 1
                    ' Byte 0's lowest bit moves to bit 6 as the next character's top bit; 83h
                    ' leaves 40h.
                    bytAccum = (bytData(i) << 6) And &H7F
                    intOffset += 1
                Case 1, 2, 3, 4, 5
                    bytAccum += bytData(i) >> (1 + i Mod 7)
                    Outbytes(intOffset) = bytAccum
                    intOffset += 1
                    bytAccum = &H7F And (bytData(i) << (7 - (i Mod 7 + 1)))
                Case 6
                    bytAccum += bytData(i) >> 7
                    Outbytes(intOffset) = bytAccum
                    intOffset += 1
                    ' The seventh byte's low seven bits are a whole character, so this case emits
                    ' two characters.
                    Outbytes(intOffset) = bytData(i) And &H7F
                    intOffset += 1
            End Select

        Next

        Return Outbytes

    End Function

End Class
