' Computes a reflected (LSB-first) table-driven CRC-32 of a stream or a byte array. The
' constructor fills the lookup table once per instance. GetCRC32 reads the stream in blocks from
' its current position, updates the register one byte at a time from an all-ones start, and
' returns the bitwise complement.
Imports System.IO

Namespace Alrevo.Tools
Public Class CRC32
    Const BUFFER_SIZE As Integer = 1024

    Public Function GetCRC32(ByRef stream As Stream) As Integer
        Dim crc32Result As Integer = &HFFFFFFFF
        Dim buffer(BUFFER_SIZE) As Byte
        Dim readSize As Integer = BUFFER_SIZE
        Dim count As Integer = stream.Read(buffer, 0, readSize)
        Dim i As Integer
        Dim iLookup As Integer
        Do While (count > 0)
            For i = 0 To count - 1
                iLookup = (crc32Result And &HFF) Xor buffer(i)
                ' Clearing the low byte makes the division exact, and the final mask strips
                ' sign-extension bits, giving an unsigned shift right by 8; for example,
                ' &HFFFFFFFF becomes &H00FFFFFF.
                crc32Result = ((crc32Result And &HFFFFFF00) \ &H100) And &HFFFFFF  ' nasty shr 8 with vb :/

                crc32Result = crc32Result Xor CRC32Table(iLookup)
            Next i
            count = stream.Read(buffer, 0, readSize)
        Loop
        Return Not (crc32Result)
    End Function

    Public Function GetCRC32(ByVal ArrBytes As Byte()) As Integer
        Dim memstr As Stream = New MemoryStream(ArrBytes)
        Return GetCRC32(memstr)
    End Function

    Private CRC32Table() As Integer

    Public Sub New()
        Dim CRC32Polynomial As Integer = &HEDB88320
        Dim dwCrc As Integer
        Dim i, j As Integer

        ReDim CRC32Table(256)
        For i = 0 To 256 - 1
            dwCrc = i
            For j = 8 To 1 Step -1
                If (dwCrc And 1) Then
                    ' Same technique for a one-bit unsigned right shift: clear bit 0, halve, then
                    ' drop the sign bit.
                    dwCrc = ((dwCrc And &HFFFFFFFE) \ 2) And &H7FFFFFFF
                    dwCrc = dwCrc Xor CRC32Polynomial
                Else
                    dwCrc = ((dwCrc And &HFFFFFFFE) \ 2) And &H7FFFFFFF
                End If
            Next j
            CRC32Table(i) = dwCrc
        Next i
    End Sub
End Class
End Namespace
