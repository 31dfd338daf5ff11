' Converts a .NET Guid into the 22-character compressed IFC identifier. The bytes are put back
' into big-endian order and read as one non-negative 128-bit integer. That integer is then written
' out as 22 six-bit digits from the IFC alphabet, most significant digit first.
Imports System.Numerics
Imports System.Runtime.CompilerServices

Public Class IfcGuidEncoder
    ' Caracteres oficiais do IFC (total: 64)
    Private Shared ReadOnly Base64Chars As Char() =
        "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_$".ToCharArray()

    Public Shared Function ToIfcGuid(ByVal g As Guid) As String
        Dim bytes As Byte() = g.ToByteArray()

        ' Reorganiza os bytes
        Dim reorderIndexes As Integer() = {3, 2, 1, 0, 5, 4, 7, 6, 8, 9, 10, 11, 12, 13, 14, 15}
        Dim reordered(15) As Byte

        For i As Integer = 0 To 15
            reordered(i) = bytes(reorderIndexes(i))
        Next

        Return EncodeToIfcBase64(reordered)
    End Function

    Private Shared Function EncodeToIfcBase64(ByVal reordered As Byte()) As String
        ' BigInteger requer buffer com um byte a mais para preservar o valor
        Dim buffer(16) As Byte
        ' BigInteger reads bytes little-endian, so the big-endian bytes are reversed into the
        ' buffer.
        For i As Integer = 0 To 15
            buffer(i) = reordered(15 - i)
        Next
        buffer(16) = 0 ' Garante valor não-negativo

        Dim num As BigInteger = New BigInteger(buffer)
        Dim chars(21) As Char

        ' 22 digits of 6 bits cover 132 bits, which is enough for 128, so the leading digit is
        ' always at most 3.
        For i As Integer = 0 To 21
            Dim r As Integer = CInt(num And 63)
            chars(21 - i) = Base64Chars(r)
            num >>= 6
        Next

        Return New String(chars)
    End Function
End Class
