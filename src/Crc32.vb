Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic

''' <summary>
''' Table-driven CRC-32 with the reflected polynomial. An empty array returns 0, and the text
''' 123456789 returns CBF43926.
''' </summary>
Public Class Crc32

    '/// <summary>
    '/// CRC32 Lookup Table array.
    '/// Lookup Table is nothing more than precomputed calculations for every
    '/// possible byte value that the CRC32 function needs. Once the Lookup Table
    '/// is calculated, there is no need to do all the computations again, as the
    '/// remainder can just be looked up in the array, saving an incredible
    '/// amount of time.
    '/// </summary>

    Private Shared table As UInteger()

    '/// <summary>
    '/// Static constructor to initialise CRC32 Table
    '/// </summary>

    Shared Sub New()
        ' This is the official polynomial used by CRC32 in PKZip.
        ' Often the polynomial is shown reversed (04C11DB7).

        Dim dwPolynomial As UInteger = &Hedb88320UI

        Dim i, j As Integer

        ' ReDim with upper bound 255 gives 256 entries, one for every possible byte value.
        ReDim table(255)
        Dim dwCrc As UInteger = 0

        For i = 0 To table.Length - 1
            dwCrc = CType(i, UInteger)
            ' Eight shifts per entry, lowest bit first, because the polynomial is in reflected
            ' form.
            For j = 8 To 1 Step -1
                If (dwCrc And 1) = 1 Then
                    dwCrc = (dwCrc >> 1) Xor dwPolynomial
                Else
                    dwCrc >>= 1
                End If
            Next
            table(i) = dwCrc
        Next
    End Sub

    '/// <summary>
    '/// Calculates the checksum for a byte aray
    '/// </summary>
    '/// <param name="bytes">Byte array to calculate a CRC32 value for</param>
    '/// <returns>CRC32 Checksum value</returns>
    Public Shared Function ComputeChecksum(bytes As Byte()) As UInteger
        ' The CRC starts with all bits set and is inverted on return.
        Dim crc As UInteger = &HFFFFFFFFUI
        Dim byIndex As Byte

        For i As Integer = 0 To bytes.Length - 1
            ' The low byte of the CRC XOR the input byte is at most 255, so it always fits a Byte
            ' index.
            byIndex = CType((crc And &HFF) Xor bytes(i), Byte)
            crc = (crc >> 8) Xor table(byIndex)
        Next
        Return Not crc
    End Function


End Class
