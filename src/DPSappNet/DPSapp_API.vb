' Wraps a remote HTTP API for a device client. Each public call Base64-encodes its arguments as
' UTF-8, builds a form body, posts it to apiUrl plus an endpoint name and returns the raw reply
' text for the caller to parse. Form calls go through PostData_Get_Cookie, while uploadRec goes
' through HttpUploadFile, which streams a file as multipart form data. apiUrl is the only state
' shared between calls, so SetApiUrl must run before the calls it should redirect. GetCRC32
' delegates to the shared Crc32 table, and the gzip helpers stand alone.
Option Explicit On

Imports System.Net
Imports System.IO.Compression
Imports System.Text
Imports System.Collections.Specialized
Imports System.IO


Imports Microsoft.VisualBasic

Namespace DPSappNet
Public Class DPSapp_API
    Implements IDPSapp_API

    ''' <summary>
    ''' Every endpoint name is appended to this by plain concatenation, so a replacement given to
    ''' SetApiUrl needs its trailing slash.
    ''' </summary>
    Dim apiUrl As String = "https://dps.valtetor.com/api/"
    ''' <summary>
    ''' Used as-is by GetIPaddress with an empty body; SetApiUrl does not change it.
    ''' </summary>
    Dim IPUrl As String = "http://ip-api.com/json/"

    ''' <summary>
    ''' Stores the value without validation and returns True in every case; only later calls see the
    ''' new base.
    ''' </summary>
    Public Function SetApiUrl(ByVal url As String) As Boolean Implements IDPSapp_API.SetApiUrl
        apiUrl = url
        Return True
    End Function

    ''' <summary>
    ''' Each value is Base64 of its UTF-8 bytes, which keeps the body within ASCII for
    ''' PostData_Get_Cookie; any '+', '/' or '=' in the Base64 is placed in the body as it is. The
    ''' log argument goes out under the field name long.
    ''' </summary>
    Public Function login(ByVal account As String, ByVal password As String, ByVal sn As String, ByVal lat As String, ByVal log As String) As String Implements IDPSapp_API.login
        Dim re As String
        Dim post_data As String = ""
        post_data += "account=" & CreateBase64(account) & "&"
        post_data += "password=" & CreateBase64(password) & "&"
        post_data += "sn=" & CreateBase64(sn) & "&"
        post_data += "lat=" & CreateBase64(lat) & "&"
        post_data += "long=" & CreateBase64(log)
        re = PostData_Get_Cookie(apiUrl & "dpsClientLogin", post_data)
        Return re
    End Function


#Region "Warning"

    ''' <summary>
    ''' For example "ab" gives the bytes 61 62 and the string YWI=. A Nothing argument makes
    ''' GetBytes throw.
    ''' </summary>
    Private Function CreateBase64(ByRef str As String) As String
        Dim bytes As Byte()
        Dim re As String

        bytes = System.Text.Encoding.UTF8.GetBytes(str)
        re = Convert.ToBase64String(bytes)
        Return re
    End Function

    ''' <summary>
    ''' Returns the reflected CRC-32 from the shared table: it starts from all ones and inverts the
    ''' result.
    ''' </summary>
    Public Function GetCRC32(ByVal byRec As Byte()) As UInt32 Implements IDPSapp_API.GetCRC32
        Dim checksum As UInteger = Crc32.ComputeChecksum(byRec)
        Return checksum
    End Function

    ''' <summary>
    ''' Sends four text fields plus the file at zipPath as the part named dps_record. csvCRC32 is
    ''' converted to its decimal text before encoding, so 305419896 is sent as the Base64 of
    ''' "305419896".
    ''' </summary>
    Public Function uploadRec(ByVal mKey As String, ByVal sn As String, ByVal zipPath As String, ByVal csvCRC32 As UInteger, ByVal file_id As String) As String Implements IDPSapp_API.uploadRec
        Dim re As String = ""
        Dim post_data As New System.Collections.Specialized.NameValueCollection
        post_data.Add("m_key", CreateBase64(mKey))
        post_data.Add("sn", CreateBase64(sn))
        post_data.Add("crc32_code", CreateBase64(csvCRC32))
        post_data.Add("file_id", CreateBase64(file_id))

        re = HttpUploadFile(apiUrl & "dpsClientUploadRecord", zipPath, "dps_record", "application/octet-stream", post_data)
        Return re
    End Function
    ''' <summary>
    ''' Returns Base64 of a 4-byte uncompressed-length prefix followed by the gzip bytes. True keeps
    ''' the MemoryStream open after the GZipStream is disposed. Disposing writes the final gzip
    ''' block, so the read-back must come after End Using.
    ''' </summary>
    Public Shared Function Zip(ByVal buffer() As Byte) As String

        Dim ms As New MemoryStream()
        Using zip1 As New GZipStream(ms, CompressionMode.Compress, True)
            zip1.Write(buffer, 0, buffer.Length)
        End Using

        ' Rewinds so the read starts at the first compressed byte; ms.Length is final by now.
        ms.Position = 0
        Dim compressed(ms.Length - 1) As Byte
        ms.Read(compressed, 0, compressed.Length)

        ' An upper bound of Length+3 allocates Length+4 bytes. The original length goes into bytes
        ' 0 to 3 in machine byte order, so on a little-endian machine a 1000-byte input starts E8
        ' 03 00 00.
        Dim gzBuffer(compressed.Length + 3) As Byte
        System.Buffer.BlockCopy(compressed, 0, gzBuffer, 4, compressed.Length)
        System.Buffer.BlockCopy(BitConverter.GetBytes(buffer.Length), 0, gzBuffer, 0, 4)

        Return Convert.ToBase64String(gzBuffer)

    End Function

    ''' <summary>
    ''' w_type is sent as the caller's text, encoded like every other field.
    ''' </summary>
    Public Function sendWarn(ByVal mKey As String, ByVal sn As String, ByVal w_type As String) As String Implements IDPSapp_API.sendWarn
        Dim re As String
        Dim post_data As String = ""
        post_data += "m_key=" & CreateBase64(mKey) & "&"
        post_data += "sn=" & CreateBase64(sn) & "&"
        post_data += "w_type=" & CreateBase64(w_type)
        re = PostData_Get_Cookie(apiUrl & "dpsClientPublishWarning", post_data)
        Return re
    End Function

    ''' <summary>
    ''' This call names the key field mkey, where sendWarn uses m_key.
    ''' </summary>
    Public Function sendWarnConfirm(ByVal mKey As String, ByVal sn As String) As String Implements IDPSapp_API.sendWarnConfirm
        Dim re As String
        Dim post_data As String = ""
        post_data += "mkey=" & CreateBase64(mKey) & "&"
        post_data += "sn=" & CreateBase64(sn)
        re = PostData_Get_Cookie(apiUrl & "powerStatusConfirm", post_data)
        Return re
    End Function

#End Region
#Region "APP_Behavior"
    ''' <summary>
    ''' on_map is sent as given; nothing here restricts it to 1 or 0.
    ''' </summary>
    Public Function EnableLocation(ByVal mKey As String, ByVal sn As String, ByVal on_map As String) As String Implements IDPSapp_API.EnableLocation
        Dim re As String
        Dim post_data As String = ""
        post_data += "m_key=" & CreateBase64(mKey) & "&"
        post_data += "sn=" & CreateBase64(sn) & "&"
        post_data += "on_map=" & CreateBase64(on_map)
        re = PostData_Get_Cookie(apiUrl & "dpsClientSetDisplayOnMap", post_data)
        Return re
    End Function

    ''' <summary>
    ''' Sends the same key and serial fields as EnableLocation, without on_map.
    ''' </summary>
    Public Function GetLocation(ByVal mKey As String, ByVal sn As String) As String Implements IDPSapp_API.GetLocation
        Dim re As String
        Dim post_data As String = ""
        post_data += "m_key=" & CreateBase64(mKey) & "&"
        post_data += "sn=" & CreateBase64(sn) & "&"
        re = PostData_Get_Cookie(apiUrl & "dpsClientGetDisplayOnMap", post_data)
        Return re
    End Function

    ''' <summary>
    ''' clientTime is sent in whatever format the caller wrote it.
    ''' </summary>
    Public Function GetCommand(ByVal sn As String, ByVal mkey As String, ByVal clientTime As String) As String Implements IDPSapp_API.GetCommand
        Dim re As String
        Dim post_data As String = ""
        post_data += "sn=" & CreateBase64(sn) & "&"
        post_data += "mkey=" & CreateBase64(mkey) & "&"
        post_data += "client_time=" & CreateBase64(clientTime)
        re = PostData_Get_Cookie(apiUrl & "getCommand", post_data)
        Return re
    End Function

    ''' <summary>
    ''' Posts cId and sId as c_id and s_id, together with the key and serial.
    ''' </summary>
    Public Function executeCommand(ByVal mkey As String, ByVal sn As String, ByVal cId As String, ByVal sId As String) As String Implements IDPSapp_API.executeCommand
        Dim re As String
        Dim post_data As String = ""

        post_data += "mkey=" & CreateBase64(mkey) & "&"
        post_data += "sn=" & CreateBase64(sn) & "&"
        post_data += "c_id=" & CreateBase64(cId) & "&"
        post_data += "s_id=" & CreateBase64(sId)
        re = PostData_Get_Cookie(apiUrl & "executeCommand", post_data)
        Return re
    End Function

    ''' <summary>
    ''' With an empty body, ContentLength is 0; the reply comes back as unparsed text.
    ''' </summary>
    Public Function GetIPaddress() As String Implements IDPSapp_API.GetIPaddress
        Dim re As String
        Dim post_data As String = ""
        re = PostData_Get_Cookie(IPUrl, post_data)
        Return re
    End Function
#End Region
#Region "HTTP_method"
    ''' <summary>
    ''' Sends the POST synchronously and returns the whole reply. A new CookieContainer on each call
    ''' means cookies from one reply are not sent with the next. Error statuses and timeouts reach
    ''' the caller as WebException, since nothing here catches them.
    ''' </summary>
    Private Function PostData_Get_Cookie(ByRef URL As String, ByRef POST As String) As String
        Dim cookieContainer = New CookieContainer()
        Dim newRe As String

        Dim request = CType(Net.WebRequest.Create(URL), HttpWebRequest)
        Dim response As HttpWebResponse

        request.Method = "POST"
        request.KeepAlive = True
        ' The 12000 ms limit covers both GetRequestStream and GetResponse.
        request.Timeout = 12000
        request.ContentType = "application/x-www-form-urlencoded"
        request.Referer = URL
        request.CookieContainer = cookieContainer
        ' Stops the client from sending Expect: 100-continue and waiting before it writes the
        ' body.
        request.ServicePoint.Expect100Continue = False

        ' ContentLength must be set before the request stream opens and must equal the bytes
        ' written.
        Dim byteArray As Byte() = Encoding.ASCII.GetBytes(POST)
        request.ContentLength = byteArray.Length
        Using dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
        End Using


        response = CType(request.GetResponse(), HttpWebResponse)
        ' The reply is decoded as UTF-8.
        Dim reader = New StreamReader(response.GetResponseStream, System.Text.Encoding.UTF8)
        newRe = reader.ReadToEnd()

        ' Closing the response also closes the stream the reader wraps.
        response.Close()

        Return newRe
    End Function

    ''' <summary>
    ''' Writes name.gz beside the file only when the file is neither hidden nor already .gz;
    ''' otherwise it just opens and closes the source. File.Create overwrites an existing .gz of
    ''' that name.
    ''' </summary>
    Public Sub Compress(ByVal fileToCompress As System.IO.FileInfo)
        Using originalFileStream As FileStream = fileToCompress.OpenRead
            If (File.GetAttributes(fileToCompress.FullName) And FileAttributes.Hidden) <> FileAttributes.Hidden And fileToCompress.Extension <> ".gz" Then
                Using compressedFileStream As FileStream = File.Create(fileToCompress.FullName & ".gz")
                    Using compressionStream As GZipStream = New GZipStream(compressedFileStream, CompressionMode.Compress)
                        originalFileStream.CopyTo(compressionStream)
                    End Using
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The last extension is removed to form the output name, so data.csv.gz becomes data.csv. That
    ''' file is overwritten, and the input name is logged to the console.
    ''' </summary>
    Private Sub Decompress(ByVal fileToDecompress As System.IO.FileInfo)
        Using originalFileStream As FileStream = fileToDecompress.OpenRead()
            Dim currentFileName As String = fileToDecompress.FullName
            Dim newFileName As String = currentFileName.Remove(currentFileName.Length - fileToDecompress.Extension.Length)

            Using decompressedFileStream As FileStream = File.Create(newFileName)
                Using decompressionStream As GZipStream = New GZipStream(originalFileStream, CompressionMode.Decompress)
                    decompressionStream.CopyTo(decompressedFileStream)
                    Console.WriteLine("Decompressed: {0}", fileToDecompress.Name)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes, in order: a boundary before each text field, the file part header, the file bytes,
    ''' and a closing boundary. Error statuses are caught and their reply body is returned. If no
    ''' response arrived at all, the result is an empty string.
    ''' </summary>
    Private Function HttpUploadFile(ByVal uri As String, ByVal filePath As String, ByVal fileParameterName As String, ByVal contentType As String, ByVal otherParameters As NameValueCollection) As String
        Dim brRet As String = ""
        Dim boundary As String = "---------------------------" & DateTime.Now.Ticks.ToString("x")
        Dim newLine As String = System.Environment.NewLine
        ' The leading newline also comes before the first boundary; multipart parsers treat it as
        ' preamble.
        Dim boundaryBytes As Byte() = Encoding.ASCII.GetBytes(newLine & "--" & boundary & newLine)

        ' Create a HttpWebRequest
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(uri), HttpWebRequest)
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.Method = "POST"
        request.KeepAlive = True
        request.Credentials = System.Net.CredentialCache.DefaultCredentials
        request.ServicePoint.Expect100Continue = False

        ' Create the request
        Using requestStream As Stream = request.GetRequestStream()
            ' Repeating {1} leaves the blank line that separates a part header from its value.
            Dim formDataTemplate As String = "Content-Disposition: form-data; name=""{0}""{1}{1}{2}"

            ' map all other parameters into the request
            For Each key As String In otherParameters.Keys
                requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)
                Dim formItem As String = String.Format(formDataTemplate, key, newLine, otherParameters(key))
                Dim formItemBytes As Byte() = Encoding.UTF8.GetBytes(formItem)
                requestStream.Write(formItemBytes, 0, formItemBytes.Length)
            Next

            ' Add the file
            requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)
            Dim headerTemplate As String = "Content-Disposition: form-data; name=""{0}""; filename=""{1}""{2}Content-Type: {3}{2}{2}"
            ' The full filePath, not just the file name, goes into filename.
            Dim header As String = String.Format(headerTemplate, fileParameterName, filePath, newLine, contentType)
            Dim headerBytes As Byte() = Encoding.UTF8.GetBytes(header)
            requestStream.Write(headerBytes, 0, headerBytes.Length)

            Using fileStream As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                ' A VB upper bound of 4096 gives 4097 bytes; each write sends only the bytesRead
                ' bytes.
                Dim buffer(4096) As Byte
                Dim bytesRead As Integer = fileStream.Read(buffer, 0, buffer.Length)
                Do While bytesRead > 0
                    requestStream.Write(buffer, 0, bytesRead)
                    bytesRead = fileStream.Read(buffer, 0, buffer.Length)
                Loop
            End Using


            ' Add the end of the request.  Start with a newline
            Dim footer As Byte() = Encoding.ASCII.GetBytes(newLine & "--" & boundary & "--" & newLine)
            ' The trailing -- ends the multipart body. End Using then closes the request stream,
            ' which must happen before GetResponse.
            requestStream.Write(footer, 0, footer.Length)
        End Using

        Dim requestResponse As WebResponse = Nothing
        Try
            requestResponse = request.GetResponse()
            Using responseStream As Stream = requestResponse.GetResponseStream()
                Using sr As StreamReader = New StreamReader(responseStream)
                    brRet = sr.ReadToEnd
                End Using
            End Using

        Catch webExcp As WebException
            ' An error status still carries a response, and its body becomes the return value.
            requestResponse = webExcp.Response
            If Not requestResponse Is Nothing Then
                Using s As StreamReader = New StreamReader(requestResponse.GetResponseStream())
                    brRet = s.ReadToEnd()
                End Using
                requestResponse.Close()
            End If
        Finally
            request = Nothing
        End Try
        Return brRet
    End Function

#End Region

End Class
End Namespace
