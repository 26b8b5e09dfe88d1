''' <summary>
''' The KNX 2-byte float of DPT 9: value = 0.01 x mantissa x 2^exponent, with a 4-bit exponent and a
''' 12-bit two's-complement mantissa whose sign is the top bit. The most significant byte comes first.
''' </summary>
Module EncodeDecode

    Public Function KNXMantissaEncode(value As Double) As Byte()
        Dim exponent As Integer = 0
        Dim mantissa As Integer = CInt(Math.Round(value * 100))
        While (mantissa < -2048 OrElse mantissa > 2047) AndAlso exponent < 15
            exponent += 1
            mantissa = CInt(Math.Round(value * 100 / (2 ^ exponent)))
        End While
        Dim bits As Integer = mantissa And &HFFF
        Return New Byte() {CByte(((bits >> 11) << 7) Or (exponent << 3) Or ((bits >> 8) And 7)), CByte(bits And &HFF)}
    End Function

    Public Function KNXMantissaDecode(msb As Byte, lsb As Byte) As Double
        Dim exponent As Integer = (msb >> 3) And 15
        Dim mantissa As Integer = ((msb And 7) << 8) Or lsb
        If (msb And &H80) <> 0 Then mantissa -= 2048
        Return 0.01 * mantissa * (2 ^ exponent)
    End Function

End Module
