Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Json
Imports DPSappNet.DPSappNet
Imports Xunit

''' <summary>
''' Each call goes through DPSapp_API to the stand-in of stubs/ApiServer, started once on a free port.
''' </summary>
Public Class ApiTests

    ''' <summary>
    ''' Shared, so one stub server is started on first use of the class and serves every test.
    ''' </summary>
    Private Shared ReadOnly port As Integer = StartServer()
    Private ReadOnly api As New DPSapp_API()

    Private Shared Function StartServer() As Integer
        ' Binding port 0 lets the system pick an unused port, which is read and released so the
        ' stub can listen on it.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim freePort = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim server As New ApiServer.ApiServer(freePort)
        ' Queued before Start so GetCommand_FindsTheQueuedCommandUntilExecuteCommand finds
        ' "reboot" for SN-CMD.
        server.QueueCommand("SN-CMD", "reboot")
        server.Start()
        Return freePort
    End Function

    ''' <summary>
    ''' Each test gets a new instance and so a fresh API URL with a trailing slash, which the stub
    ''' routes on its last segment.
    ''' </summary>
    Public Sub New()
        api.SetApiUrl("http://127.0.0.1:" & port & "/api/")
    End Sub

    ''' <summary>
    ''' ToString returns numbers as text as well, so a numeric count such as confirmed compares
    ''' equal to "1".
    ''' </summary>
    Private Shared Function Field(reply As String, name As String) As String
        Return JsonDocument.Parse(reply).RootElement.GetProperty(name).ToString()
    End Function

    Private Function Login(sn As String) As String
        Return Field(api.login("account", "password", sn, "0", "0"), "m_key")
    End Function

    <Fact>
    Public Sub Login_SendsBase64WithPlusAndNeedsAPassword()
        ' "~~~" in UTF-8 encodes to Base64 containing a +, which the stub reads without
        ' URL-decoding, so the account only comes back intact if the + is sent as is.
        Dim reply = api.login("~~~", "password", "SN-LOGIN", "25.03", "121.56")
        Assert.Equal("success", Field(reply, "status"))
        Assert.Equal("~~~", Field(reply, "account"))
        Assert.Equal("121.56", Field(reply, "long"))
        Assert.NotEmpty(Field(reply, "m_key"))
        ' An empty password makes the stub reply with fail instead of a key.
        Assert.Equal("fail", Field(api.login("~~~", "", "SN-LOGIN", "0", "0"), "status"))
    End Sub

    <Fact>
    Public Sub EnableLocation_IsWhatGetLocationGivesBack()
        Dim key = Login("SN-MAP")
        For Each onMap In {"1", "0"}
            Assert.Equal("success", Field(api.EnableLocation(key, "SN-MAP", onMap), "status"))
            Assert.Equal(onMap, Field(api.GetLocation(key, "SN-MAP"), "on_map"))
        Next
    End Sub

    <Fact>
    Public Sub SendWarn_IsConfirmedBySendWarnConfirmButNotWithAnUnknownKey()
        Dim key = Login("SN-WARN")
        Assert.Equal("success", Field(api.sendWarn(key, "SN-WARN", "2"), "status"))
        ' confirmed counts warnings published for the SN since the last confirm, here the single
        ' sendWarn just above.
        Assert.Equal("1", Field(api.sendWarnConfirm(key, "SN-WARN"), "confirmed"))
        Assert.Equal("fail", Field(api.sendWarn("no-such-key", "SN-WARN", "2"), "status"))
    End Sub

    <Fact>
    Public Sub GetCommand_FindsTheQueuedCommandUntilExecuteCommand()
        Dim key = Login("SN-CMD")
        Dim reply = api.GetCommand("SN-CMD", key, "2026-12-16 10:00:00")
        Assert.Equal("reboot", Field(reply, "command"))
        ' "7" is sent as s_id and echoed back; executing removes the command, so the next
        ' GetCommand gives an empty c_id.
        Assert.Equal("success", Field(api.executeCommand(key, "SN-CMD", Field(reply, "c_id"), "7"), "status"))
        Assert.Equal("", Field(api.GetCommand("SN-CMD", key, "2026-12-16 10:00:01"), "c_id"))
    End Sub

    <Fact>
    Public Sub UploadRec_SendsTheGzipWithTheRecordsCrc32()
        Dim key = Login("SN-REC")
        Dim record = Path.Combine(Directory.CreateTempSubdirectory().FullName, "record.csv")
        File.WriteAllText(record, "time,volt,amp" & vbLf & "1,220,1.5" & vbLf)
        api.Compress(New FileInfo(record))
        Dim crc = api.GetCRC32(File.ReadAllBytes(record))
        Assert.Equal("success", Field(api.uploadRec(key, "SN-REC", record & ".gz", crc, "file-1"), "status"))
        ' Adding 1 to the CRC makes the stub's check against the unpacked record fail.
        Assert.Equal("fail", Field(api.uploadRec(key, "SN-REC", record & ".gz", crc + 1UI, "file-2"), "status"))
    End Sub

    <Fact>
    Public Sub GetIPaddress_AsksTheLookupServiceThroughTheProxy()
        Dim proxy = WebRequest.DefaultWebProxy
        ' The IP lookup is routed through the stub as proxy, and it answers with the client
        ' address; the old proxy is restored in Finally.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
        Try
            Assert.Equal("127.0.0.1", Field(api.GetIPaddress(), "query"))
        Finally
            WebRequest.DefaultWebProxy = proxy
        End Try
    End Sub

    <Fact>
    Public Sub ErrorStatus_ThrowsFromLoginButIsReturnedByUploadRec()
        ' Without the trailing slash the endpoint name joins onto "api", so the stub answers 404
        ' with the message checked below.
        api.SetApiUrl("http://127.0.0.1:" & port & "/api")
        Assert.Throws(Of WebException)(Function() api.login("account", "password", "SN-404", "0", "0"))
        Dim record = Path.GetTempFileName()
        ' An empty temp file is enough, since the 404 comes before any check of the key, gzip or
        ' CRC.
        Dim reply = api.uploadRec("key", "SN-404", record, 0, "file-3")
        Assert.Equal("no endpoint named apidpsClientUploadRecord", Field(reply, "message"))
        File.Delete(record)
    End Sub

End Class
