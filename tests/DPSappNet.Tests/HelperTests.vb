Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports DPSappNet.DPSappNet
Imports Xunit

Public Class HelperTests

    ''' <summary>
    ''' Decompresses the whole gzip stream into memory and disposes it.
    ''' </summary>
    Private Shared Function Unpack(gzip As Stream) As Byte()
        Using zip As New GZipStream(gzip, CompressionMode.Decompress), unpacked As New MemoryStream()
            zip.CopyTo(unpacked)
            Return unpacked.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub GetCRC32_GivesTheCheckValueAndZeroForNoBytes()
        Dim api As New DPSapp_API()
        ' CBF43926 is the standard CRC-32 check value for the ASCII digits 1 to 9.
        Assert.Equal(&HCBF43926UI, api.GetCRC32(Encoding.ASCII.GetBytes("123456789")))
        ' No bytes give 0 because the initial and final XOR cancel.
        Assert.Equal(0UI, api.GetCRC32(New Byte() {}))
    End Sub

    <Fact>
    Public Sub Zip_HoldsTheLengthThenGzipOfTheInput()
        ' 1000 repeats of "a" plus "record" make 1006 bytes, enough for gzip to shrink them.
        Dim input As Byte() = Encoding.UTF8.GetBytes(New String("a"c, 1000) & "record")
        Dim packed As Byte() = Convert.FromBase64String(DPSapp_API.Zip(input))
        ' The first four bytes are the input length in BitConverter's byte order.
        Assert.Equal(BitConverter.GetBytes(input.Length), packed.Take(4).ToArray())
        Assert.Equal(input, Unpack(New MemoryStream(packed, 4, packed.Length - 4)))
    End Sub

    <Fact>
    Public Sub Compress_WritesNameGzBesideTheFileButNotForGz()
        Dim folder As String = Directory.CreateTempSubdirectory().FullName
        Dim record As String = Path.Combine(folder, "data.csv")
        File.WriteAllText(record, "time,volt" & vbLf & "1,220" & vbLf)
        Dim api As New DPSapp_API()
        api.Compress(New FileInfo(record))
        Assert.Equal(File.ReadAllBytes(record), Unpack(File.OpenRead(record & ".gz")))

        ' Compress leaves a file already ending in .gz alone, so no .gz.gz appears.
        api.Compress(New FileInfo(record & ".gz"))
        Assert.False(File.Exists(record & ".gz.gz"))
        Directory.Delete(folder, True)
    End Sub

End Class
