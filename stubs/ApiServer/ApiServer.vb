' Stand-in for the web API server that DPSapp_API calls and for the IP lookup service behind its
' IPUrl. It is not the real server: it keeps keys, map settings, warnings and commands in memory
' and answers each endpoint with a plain JSON reply, so that the library can be tried and tested.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class ApiServer

    Private ReadOnly listener As New HttpListener()
    Private ReadOnly keys As New HashSet(Of String)
    Private ReadOnly onMap As New Dictionary(Of String, String)
    Private ReadOnly warnings As New Dictionary(Of String, Integer)
    Private ReadOnly commands As New List(Of (Sn As String, Id As String, Text As String))
    Private lastCommandId As Integer

    ''' <summary>
    ''' Usage: ApiServer PORT [SN=COMMAND ...]
    ''' </summary>
    Public Shared Sub Main(args As String())
        Dim server As New ApiServer(Integer.Parse(args(0)))
        For Each arg In args.Skip(1)
            Dim at = arg.IndexOf("="c)
            server.QueueCommand(arg.Substring(0, at), arg.Substring(at + 1))
        Next
        server.Start()
        Console.WriteLine("Listening on http://*:{0}/", args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' The wildcard host also takes the IP lookup, which arrives through a proxy under the lookup
    ''' service's host name.
    ''' </summary>
    Public Sub New(port As Integer)
        listener.Prefixes.Add("http://*:" & port & "/")
    End Sub

    Public Sub QueueCommand(sn As String, command As String)
        SyncLock commands
            lastCommandId += 1
            commands.Add((sn, lastCommandId.ToString(), command))
        End SyncLock
    End Sub

    Public Sub Start()
        listener.Start()
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Private Sub Serve()
        Do
            Dim context = listener.GetContext()
            Dim body As New MemoryStream()
            context.Request.InputStream.CopyTo(body)
            ' Requests are routed on the last segment of the path, so any API URL ending in / works.
            Dim name = context.Request.Url.Segments.Last().TrimEnd("/"c)
            Dim reply As Dictionary(Of String, Object)
            Try
                SyncLock commands
                    reply = Answer(name, ReadFields(body.ToArray(), context.Request.ContentType), context.Request.RemoteEndPoint.Address)
                End SyncLock
            Catch ex As Exception
                reply = Fail(ex.Message)
            End Try
            If reply Is Nothing Then
                context.Response.StatusCode = 404
                reply = Fail("no endpoint named " & name)
            End If
            Dim bytes = JsonSerializer.SerializeToUtf8Bytes(reply)
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' Reads a form body of name=Base64 pairs joined with &amp;, or a multipart body. Values are not
    ''' URL-decoded: a + in Base64 stays a +. The file part dps_record is kept as its raw bytes in a
    ''' Latin-1 string; every other value is decoded from Base64 as UTF-8.
    ''' </summary>
    Private Shared Function ReadFields(body As Byte(), contentType As String) As Dictionary(Of String, String)
        Dim text = Encoding.Latin1.GetString(body)
        Dim fields As New Dictionary(Of String, String)
        If contentType IsNot Nothing AndAlso contentType.StartsWith("multipart/form-data") Then
            ' Lines end as the client wrote them, LF or CRLF; each part starts and ends with one.
            For Each part In text.Split("--" & contentType.Substring(contentType.IndexOf("boundary=") + 9))
                Dim eol = If(part.StartsWith(vbCrLf), vbCrLf, vbLf)
                Dim headEnd = part.IndexOf(eol & eol)
                If Not part.StartsWith(eol) OrElse Not part.EndsWith(eol) OrElse headEnd < 0 Then Continue For
                Dim valueStart = headEnd + 2 * eol.Length
                Dim partName = Regex.Match(part.Substring(0, headEnd), "name=""([^""]*)""").Groups(1).Value
                fields(partName) = part.Substring(valueStart, part.Length - eol.Length - valueStart)
            Next
        Else
            For Each pair In text.Split("&"c, StringSplitOptions.RemoveEmptyEntries)
                Dim at = pair.IndexOf("="c)
                fields(pair.Substring(0, at)) = pair.Substring(at + 1)
            Next
        End If
        For Each fieldName In fields.Keys.Where(Function(k) k <> "dps_record").ToList()
            fields(fieldName) = Encoding.UTF8.GetString(Convert.FromBase64String(fields(fieldName)))
        Next
        Return fields
    End Function

    ''' <summary>
    ''' Returns the reply to the named endpoint, or Nothing when there is no such endpoint.
    ''' </summary>
    Private Function Answer(name As String, form As Dictionary(Of String, String), client As IPAddress) As Dictionary(Of String, Object)
        Select Case name
            Case "json"
                Return Success("query", client.ToString())
            Case "dpsClientLogin"
                If String.IsNullOrEmpty(form("account")) OrElse String.IsNullOrEmpty(form("password")) Then Return Fail("account and password are required")
                Dim key = Guid.NewGuid().ToString("N")
                keys.Add(key)
                Return Success("m_key", key, "account", form("account"), "sn", form("sn"), "lat", form("lat"), "long", form("long"))
            Case "dpsClientSetDisplayOnMap", "dpsClientGetDisplayOnMap", "dpsClientPublishWarning", "powerStatusConfirm", "getCommand", "executeCommand", "dpsClientUploadRecord"
            Case Else
                Return Nothing
        End Select

        If Not keys.Contains(If(form.GetValueOrDefault("m_key"), form.GetValueOrDefault("mkey"))) Then Return Fail("unknown key")
        Dim sn = form("sn")
        Select Case name
            Case "dpsClientSetDisplayOnMap"
                If form("on_map") <> "1" AndAlso form("on_map") <> "0" Then Return Fail("on_map must be 1 or 0")
                onMap(sn) = form("on_map")
                Return Success("sn", sn, "on_map", form("on_map"))
            Case "dpsClientGetDisplayOnMap"
                Return Success("sn", sn, "on_map", onMap.GetValueOrDefault(sn, "0"))
            Case "dpsClientPublishWarning"
                Dim type As Integer
                If Not Integer.TryParse(form("w_type"), type) OrElse type < 1 OrElse type > 7 Then Return Fail("w_type must be 1 to 7")
                warnings(sn) = warnings.GetValueOrDefault(sn) + 1
                Return Success("sn", sn, "w_type", form("w_type"))
            Case "powerStatusConfirm"
                Dim confirmed = warnings.GetValueOrDefault(sn)
                warnings.Remove(sn)
                Return Success("sn", sn, "confirmed", confirmed)
            Case "getCommand"
                Dim pending = commands.FirstOrDefault(Function(c) c.Sn = sn)
                Return Success("sn", sn, "c_id", If(pending.Id, ""), "command", If(pending.Text, ""), "client_time", form("client_time"))
            Case "executeCommand"
                Dim index = commands.FindIndex(Function(c) c.Sn = sn AndAlso c.Id = form("c_id"))
                If index < 0 Then Return Fail("no pending command " & form("c_id"))
                commands.RemoveAt(index)
                Return Success("sn", sn, "c_id", form("c_id"), "s_id", form("s_id"))
            Case Else
                ' dpsClientUploadRecord: the record comes as gzip, and crc32_code is the decimal CRC-32 of
                ' the unpacked record.
                Dim record As New MemoryStream()
                Try
                    Using zip As New GZipStream(New MemoryStream(Encoding.Latin1.GetBytes(form("dps_record"))), CompressionMode.Decompress)
                        zip.CopyTo(record)
                    End Using
                Catch ex As InvalidDataException
                    Return Fail("dps_record is not gzip")
                End Try
                Dim crc As New System.IO.Hashing.Crc32()
                crc.Append(record.ToArray())
                If crc.GetCurrentHashAsUInt32().ToString() <> form("crc32_code") Then Return Fail("crc32_code does not match the record")
                Return Success("file_id", form("file_id"), "sn", sn, "size", record.Length)
        End Select
    End Function

    ''' <summary>
    ''' A success reply with the given names and values, in turn.
    ''' </summary>
    Private Shared Function Success(ParamArray namesAndValues As Object()) As Dictionary(Of String, Object)
        Dim reply As New Dictionary(Of String, Object) From {{"status", "success"}}
        For i = 0 To namesAndValues.Length - 1 Step 2
            reply(CStr(namesAndValues(i))) = namesAndValues(i + 1)
        Next
        Return reply
    End Function

    Private Shared Function Fail(message As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"status", "fail"}, {"message", message}}
    End Function

End Class
