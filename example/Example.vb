Imports System.IO
Imports System.Text.Json
Imports DPSappNet.DPSappNet

''' <summary>
''' Usage: Example API_URL ACCOUNT PASSWORD SN RECORDFILE
''' </summary>
Module Example

    ''' <summary>
    ''' Expects five arguments (API URL, account, password, SN, record file) and indexes them
    ''' without checking, so fewer arguments end in an IndexOutOfRangeException before any request
    ''' is made.
    ''' </summary>
    Sub Main(args As String())
        Dim sn As String = args(3)
        Dim record As String = args(4)
        Dim api As New DPSapp_API()
        api.SetApiUrl(args(0))

        ' The two "0" values are the latitude and longitude that the stub server sends back
        ' unchanged in its login reply.
        Dim reply As String = api.login(args(1), args(2), sn, "0", "0")
        Console.WriteLine("login: " & reply)
        ' A failed login reply carries only status and message, so GetProperty throws here and no
        ' later call runs without a key.
        Dim mKey As String = JsonDocument.Parse(reply).RootElement.GetProperty("m_key").GetString()

        Console.WriteLine("EnableLocation: " & api.EnableLocation(mKey, sn, "1"))
        Console.WriteLine("sendWarn: " & api.sendWarn(mKey, sn, "2"))
        Console.WriteLine("sendWarnConfirm: " & api.sendWarnConfirm(mKey, sn))

        ' The stub echoes this client_time back, and its c_id is an empty string when no command
        ' is queued for the SN.
        reply = api.GetCommand(sn, mKey, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        Console.WriteLine("GetCommand: " & reply)
        Dim cId As JsonElement
        ' The empty c_id check skips executeCommand when nothing is pending.
        If JsonDocument.Parse(reply).RootElement.TryGetProperty("c_id", cId) AndAlso cId.ToString() <> "" Then
            Console.WriteLine("executeCommand: " & api.executeCommand(mKey, sn, cId.ToString(), "1"))
        End If

        api.Compress(New FileInfo(record))
        ' The CRC is taken over the unpacked record, not the .gz, because the server compares it
        ' with the CRC of what it decompresses.
        Dim crc As UInteger = api.GetCRC32(File.ReadAllBytes(record))
        Console.WriteLine("uploadRec: " & api.uploadRec(mKey, sn, record & ".gz", crc, Guid.NewGuid().ToString()))

        Console.WriteLine("GetIPaddress: " & api.GetIPaddress())
    End Sub

End Module
