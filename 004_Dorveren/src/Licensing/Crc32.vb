Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text

Namespace Licensing

''' <summary>
''' CRC-32 (IEEE 802.3, reflected polynomial &amp;HEDB88320) as a HashAlgorithm. The hash is the
''' four little-endian bytes of the checksum, so BitConverter.ToInt32(hash, 0) reads it back.
''' </summary>
Friend NotInheritable Class Crc32
    Inherits HashAlgorithm

    Private Shared ReadOnly Table As UInteger() = BuildTable()
    Private crc As UInteger

    Public Sub New()
        HashSizeValue = 32
        Initialize()
    End Sub

    Private Shared Function BuildTable() As UInteger()
        Dim t(255) As UInteger
        For n = 0UI To 255UI
            Dim c = n
            For k = 0 To 7
                c = If((c And 1UI) <> 0, &HEDB88320UI Xor (c >> 1), c >> 1)
            Next
            t(CInt(n)) = c
        Next
        Return t
    End Function

    Public Overrides Sub Initialize()
        crc = &HFFFFFFFFUI
    End Sub

    Protected Overrides Sub HashCore(array() As Byte, ibStart As Integer, cbSize As Integer)
        For i = ibStart To ibStart + cbSize - 1
            crc = Table(CInt((crc Xor array(i)) And &HFFUI)) Xor (crc >> 8)
        Next
    End Sub

    Protected Overrides Function HashFinal() As Byte()
        Return BitConverter.GetBytes(Not crc)
    End Function

    ''' <summary>
    ''' The checksum of a text's Windows-1252 bytes as eight hex digits.
    ''' </summary>
    Friend Shared Function Compute(text As String) As String
        Using c = New Crc32
            Return BitConverter.ToUInt32(c.ComputeHash(text.From1252ToByteArray()), 0).ToString("X8")
        End Using
    End Function

End Class

Friend Module LicenseExtensions

    ''' <summary>
    ''' One byte per character in code page 1252, the byte form the hardware and key hashes use.
    ''' </summary>
    <Extension>
    Friend Function From1252ToByteArray(value As String) As Byte()
        Return Encoding.GetEncoding(1252).GetBytes(value)
    End Function

End Module

End Namespace
