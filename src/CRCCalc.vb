''' <summary>
''' Computes a table-free reflected CRC-32 of a string, defaulting to polynomial EDB88320 and start
''' FFFFFFFF; GetCrc32 runs AddCrc32 from the start value and inverts the bits.
''' </summary>
Public Class CRCCalc
    Private Polynomial As UInteger
    Private StartValue As Integer

    Public Sub New()
        InitCrc32(&HEDB88320, &HFFFFFFFF)
    End Sub

    Public Sub InitCrc32(ByVal pPolynomial As Integer, ByVal pStart As Integer)
        Polynomial = CUInt(pPolynomial And &HFFFFFFFFL)
        StartValue = pStart
    End Sub

    Public Function AddCrc32(ByVal Item As String, ByVal Crc As Long) As Integer
        Dim R As UInteger = CUInt(Crc And &HFFFFFFFFL)
        Dim I As Integer
        For Each C As Char In Item
            ' Only the low byte of each UTF-16 char is used, so U+0641 and U+0041 add the same
            ' byte.
            R = R Xor CUInt(AscW(C) And &HFF)
            For I = 1 To 8
                If (R And 1UI) = 1UI Then
                    R = (R >> 1) Xor Polynomial
                Else
                    R = R >> 1
                End If
            Next I
        Next
        Return BitConverter.ToInt32(BitConverter.GetBytes(R), 0)
    End Function

    Public Function GetCrc32(ByVal Item As String) As Integer
        Return Not AddCrc32(Item, StartValue)
    End Function
End Class
