' Runs a small HTTP and WebSocket server on one TCP port so a phone can drive the presenter. Start
' binds a TcpListener, AcceptLoop hands each connection to HandleClient on its own task, and
' HandleClient reads one request header and routes it to the mobile page, the QR PNG or the
' WebSocket handler. Upgraded clients are kept in _clients under _clientsLock so Broadcast can
' push text to all of them, while each client's own loop turns incoming text frames into
' CommandReceived events through HandleCommand. All three routes check the query-string token
' first, and StopServer clears the running flag, stops the listener and closes every client so the
' worker tasks end.
Imports DigiPresenterPro.ModUtilities
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Text.Json
Imports System.Security.Cryptography
Imports QRCoder
Public Module ModRemoteServer

    ' ===============================
    ' Remote presenter server.
    ' - HTTP (port 8181): serves the mobile web page and the QR PNG.
    ' - WebSocket (/ws on the same port): bidirectional JSON messages.
    '   * Phone -> Laptop : {"cmd":"...", "slide":n, "value":"..."}
    '   * Laptop -> Phone: {"type":"hello"}, pong frames, or plain text broadcast.
    ' Protected by the Token (empty token = open access, query-param auth).
    ' ===============================

    Public Event CommandReceived(ByVal cmd As String, ByVal slide As Integer, ByVal value As String)

    ''' <summary>
    ''' Replaced on each successful Start and set to Nothing by StopServer; AcceptLoop reads it from
    ''' a worker task.
    ''' </summary>
    Private _listener As TcpListener = Nothing
    Private _cancel As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Holds only connections that finished the WebSocket handshake; every read or change goes
    ''' through _clientsLock because accept tasks, Broadcast and StopServer touch it from different
    ''' threads.
    ''' </summary>
    Private _clients As New List(Of RemoteClient)
    Private _clientsLock As New Object()
    Private _port As Integer = 8181
    Private _token As String = ""
    ''' <summary>
    ''' Set true only after the listener has started and set false first thing in StopServer, so the
    ''' accept loop and every frame loop see it and exit.
    ''' </summary>
    Private _running As Boolean = False
    Private _mobileHtml As String = Nothing

    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return _running
        End Get
    End Property

    ''' <summary>
    ''' Counts only upgraded WebSocket connections, not page or QR requests, since only
    ''' HandleWebSocket adds to the list.
    ''' </summary>
    Public ReadOnly Property ClientCount() As Integer
        Get
            SyncLock _clientsLock
                Return _clients.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Pairs the socket with its stream so StopServer can close both and Broadcast can write frames
    ''' to it.
    ''' </summary>
    Private Class RemoteClient
        Public Client As TcpClient
        Public Stream As NetworkStream
    End Class

    Private Class RequestInfo
        Public Path As String
        Public Query As String
        ''' <summary>
        ''' Built by ParseRequest with a case-insensitive comparer, so header lookups ignore the
        ''' case the browser used.
        ''' </summary>
        Public Headers As Dictionary(Of String, String)
    End Class

    Public Sub LoadSettings(ByRef enable As Boolean, ByRef port As Integer, ByRef token As String)
        Dim ini As New IniFile(Path.Combine(AppPath, "config.ini"))
        ' Enable is on only when the stored text is exactly "1"; Token defaults to empty, which
        ' Authorized treats as open access.
        enable = ini.Read("Remote", "Enable", "0") = "1"
        ' A value that is not a number keeps the default port.
        If Not Integer.TryParse(ini.Read("Remote", "Port", "8181"), port) Then port = 8181
        token = ini.Read("Remote", "Token", "")
    End Sub

    Public Sub SaveSettings(ByVal enable As Boolean, ByVal port As Integer, ByVal token As String)
        Dim ini As New IniFile(Path.Combine(AppPath, "config.ini"))
        ini.Write("Remote", "Enable", If(enable, "1", "0"))
        ini.Write("Remote", "Port", port.ToString())
        ' A Nothing token is written as an empty string, so reloading gives open access instead of
        ' failing.
        ini.Write("Remote", "Token", If(token Is Nothing, "", token))
        ini.Save()
    End Sub

    Public Function TryStartFromConfig() As Boolean
        ' Returns True at once when already running, without rereading the config, and False when
        ' the config leaves the server disabled or Start returns an error message.
        If _running Then Return True
        Dim enable As Boolean = False
        Dim port As Integer = 8181
        Dim token As String = ""
        LoadSettings(enable, port, token)
        If Not enable Then Return False
        Dim err As String = Start(port, token)
        Return (err.Length = 0)
    End Function

    ''' <summary>
    ''' Returns the first IPv4 address of this host that is not loopback, in the order name
    ''' resolution lists them; with none, or if the lookup throws, it falls back to the loopback
    ''' text so a URL can still be built.
    ''' </summary>
    Public Function GetLocalIp() As String
        Try
            Dim host As String = Dns.GetHostName()
            For Each IP As IPAddress In Dns.GetHostEntry(host).AddressList
                If IP.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(IP) Then
                    Return IP.ToString()
                End If
            Next
        Catch
        End Try
        Return "127.0.0.1"
    End Function

    Public Function BuildUrl(ByVal port As Integer, ByVal token As String) As String
        Dim url As String = "http://" & GetLocalIp() & ":" & port.ToString() & "/"
        If Not String.IsNullOrEmpty(token) Then
            url &= "?token=" & Uri.EscapeDataString(token)
        End If
        Return url
    End Function

    ' QR generated with the QRCoder library (higher error correction).
    Public Function GenerateQr(ByVal port As Integer, ByVal token As String) As Image
        Dim png As Byte() = BuildQrPng(BuildUrl(port, token))
        ' A Nothing PNG means QR generation failed, and the caller receives a Nothing image.
        If png Is Nothing Then Return Nothing
        ' The bitmap reads from its stream for as long as it lives, so the stream stays open.
        Return New Bitmap(New MemoryStream(png))
    End Function

    ''' <summary>
    ''' Any exception inside QRCoder turns into Nothing, which both GenerateQr and ServeQr check
    ''' for; the PNG is drawn at 10 pixels per module.
    ''' </summary>
    Private Function BuildQrPng(ByVal content As String) As Byte()
        Try
            Using gen As New QRCodeGenerator()
                Using data As QRCodeData = gen.CreateQrCode(content, QRCodeGenerator.ECCLevel.Q, False)
                    Using code As New PngByteQRCode(data)
                        Return code.GetGraphic(10, True)
                    End Using
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ' ===============================
    ' Server lifecycle
    ' ===============================

    Public Function Start(ByVal port As Integer, ByVal token As String) As String
        Dim tok As String = If(token Is Nothing, "", token)
        If _running Then
            ' A second Start with the same port and token does nothing and reports success; any
            ' change restarts the server, dropping every connected phone.
            If port = _port AndAlso tok = _token Then Return ""
            StopServer()
        End If

        ' Binds all network interfaces so phones on the local network can reach it; if the port
        ' can't be opened, the exception message is returned and nothing is assigned to the module
        ' fields.
        Dim listener As New TcpListener(IPAddress.Any, port)
        Try
            listener.Start()
        Catch ex As Exception
            Return ex.Message
        End Try

        ' State is assigned only after the bind succeeds, and _running is set before AcceptLoop
        ' starts so its loop does not exit at once.
        _listener = listener
        _port = port
        _token = tok
        _cancel = New CancellationTokenSource()
        _running = True
        Task.Run(Sub() AcceptLoop())
        Return ""
    End Function

    Public Sub StopServer()
        If Not _running Then Exit Sub
        ' Order matters: clearing _running makes loops stop at their next check, stopping the
        ' listener makes the blocked AcceptTcpClient throw, and closing each client's stream makes
        ' its blocked frame read fail, so every worker task ends.
        _running = False
        Try
            If _cancel IsNot Nothing Then _cancel.Cancel()
        Catch
        End Try
        Try
            If _listener IsNot Nothing Then _listener.Stop()
        Catch
        End Try
        Dim clients As RemoteClient()
        SyncLock _clientsLock
            ' The list is copied and cleared under the lock but the sockets are closed outside it,
            ' so HandleWebSocket's Finally block, which takes the same lock, is not held up while
            ' sockets close.
            clients = _clients.ToArray()
            _clients.Clear()
        End SyncLock
        For Each rc As RemoteClient In clients
            Try
                rc.Stream.Close()
            Catch
            End Try
            Try
                rc.Client.Close()
            Catch
            End Try
        Next
        _listener = Nothing
        _cancel = Nothing
    End Sub

    ' ===============================
    ' Broadcast (plain text) to all connected phones
    ' ===============================

    Public Sub Broadcast(ByVal text As String)
        If Not _running Then Exit Sub
        Dim clients As RemoteClient()
        SyncLock _clientsLock
            ' Copying under the lock keeps a slow send from holding it; a failure on one phone is
            ' swallowed and the others still receive the text.
            clients = _clients.ToArray()
        End SyncLock
        For Each rc As RemoteClient In clients
            Try
                SendText(rc.Stream, text)
            Catch
            End Try
        Next
    End Sub

    ' ===============================
    ' Accept loop
    ' ===============================

    Private Sub AcceptLoop()
        While _running
            Try
                ' Blocks until a connection arrives; each one runs on its own task so a long-lived
                ' WebSocket does not hold up further accepts. Once StopServer stops the listener
                ' this call throws and the loop ends.
                Dim c As TcpClient = _listener.AcceptTcpClient()
                Task.Run(Sub() HandleClient(c))
            Catch
                Exit While
            End Try
        End While
    End Sub

    Private Sub HandleClient(ByVal client As TcpClient)
        Try
            Using client
                ' A read that waits more than 30 seconds throws, which ends the request or the
                ' WebSocket loop and closes the socket; each send may take at most 5 seconds.
                client.ReceiveTimeout = 30000
                client.SendTimeout = 5000
                Dim stream As NetworkStream = client.GetStream()

                ' Only one request is served per connection; the Using block disposes the client
                ' after whichever handler returns, including a finished WebSocket.
                Dim raw As String = ReadHttpRequest(stream)
                If raw Is Nothing Then Exit Sub

                Dim req As RequestInfo = ParseRequest(raw)

                ' Routing looks only at the path, not the method; any other path gets the mobile
                ' page.
                If req.Path = "/ws" OrElse req.Path = "/ws/" Then
                    HandleWebSocket(client, stream, req)
                ElseIf req.Path = "/qr.png" Then
                    ServeQr(stream, req)
                Else
                    ServeHtml(stream, req)
                End If
            End Using
        Catch
        End Try
    End Sub

    ' ===============================
    ' HTTP request parsing
    ' ===============================

    Private Function ReadHttpRequest(ByVal stream As NetworkStream) As String
        ' Reads one byte at a time so nothing past the blank line ending the headers is taken from
        ' the stream; a WebSocket frame that follows stays unread for ReadWebSocketFrame.
        Dim buf As New List(Of Byte)
        Dim one As Byte() = New Byte(0) {}
        Do
            If stream.Read(one, 0, 1) <= 0 Then Return Nothing
            buf.Add(one(0))
            If buf.Count >= 4 Then
                Dim n As Integer = buf.Count
                ' CR LF CR LF (13 10 13 10) marks the end of the headers.
                If buf(n - 4) = 13 AndAlso buf(n - 3) = 10 AndAlso buf(n - 2) = 13 AndAlso buf(n - 1) = 10 Then
                    Return Encoding.ASCII.GetString(buf.ToArray())
                End If
            End If
        Loop While buf.Count <= 16384
        ' After about 16 KB without that marker, or if the peer closes first, Nothing is returned
        ' and HandleClient drops the connection.
        Return Nothing
    End Function

    Private Function ParseRequest(ByVal raw As String) As RequestInfo
        Dim lines() As String = raw.Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim requestLine As String = lines(0)
        Dim parts() As String = requestLine.Split(" "c)
        ' Example: "GET /ws?token=x HTTP/1.1" splits into path "/ws" and query "token=x"; a
        ' request line with no second part defaults to "/".
        Dim target As String = If(parts.Length > 1, parts(1), "/")
        Dim path As String = target
        Dim query As String = ""
        Dim q As Integer = target.IndexOf("?"c)
        If q >= 0 Then
            path = target.Substring(0, q)
            query = target.Substring(q + 1)
        End If
        Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 1 To lines.Length - 1
            Dim line As String = lines(i)
            If line.Length = 0 Then Continue For
            Dim idx As Integer = line.IndexOf(":"c)
            If idx > 0 Then
                ' A repeated header keeps its last value; lines with no colon, or starting with
                ' one, are skipped.
                headers(line.Substring(0, idx).Trim()) = line.Substring(idx + 1).Trim()
            End If
        Next
        Return New RequestInfo With {.Path = path, .Query = query, .Headers = headers}
    End Function

    Private Function GetQueryParam(ByVal query As String, ByVal key As String) As String
        Dim pairs() As String = query.Split("&"c)
        For Each p As String In pairs
            Dim idx As Integer = p.IndexOf("="c)
            ' Keys compare case-sensitively and the first match wins, so "token=a&token=b" yields
            ' "a"; a missing key, or a pair with nothing before "=", gives an empty string.
            If idx > 0 AndAlso p.Substring(0, idx) = key Then
                Return Uri.UnescapeDataString(p.Substring(idx + 1))
            End If
        Next
        Return ""
    End Function

    Private Function Authorized(ByVal req As RequestInfo) As Boolean
        ' An empty token admits every request; otherwise the query's token must equal the stored
        ' one byte for byte in UTF-8, compared with FixedTimeEquals. A missing parameter yields an
        ' empty value, which cannot match a non-empty token.
        If String.IsNullOrEmpty(_token) Then Return True
        Dim given As Byte() = Encoding.UTF8.GetBytes(GetQueryParam(req.Query, "token"))
        Dim expected As Byte() = Encoding.UTF8.GetBytes(_token)
        Return CryptographicOperations.FixedTimeEquals(given, expected)
    End Function

    ' ===============================
    ' HTTP responses
    ' ===============================

    Private Sub ServeHtml(ByVal stream As NetworkStream, ByVal req As RequestInfo)
        If Not Authorized(req) Then
            SendHttp(stream, 401, "Unauthorized", "text/plain", "Unauthorized")
            Return
        End If
        SendHttp(stream, 200, "OK", "text/html; charset=utf-8", BuildMobileHtml())
    End Sub

    Private Sub ServeQr(ByVal stream As NetworkStream, ByVal req As RequestInfo)
        If Not Authorized(req) Then
            SendHttp(stream, 401, "Unauthorized", "text/plain", "Unauthorized")
            Return
        End If
        ' The QR encodes the URL for the running port and token, so scanning it opens the mobile
        ' page with the token already in the query.
        Dim png As Byte() = BuildQrPng(BuildUrl(_port, _token))
        If png Is Nothing Then
            SendHttp(stream, 500, "Error", "text/plain", "QR generation failed")
            Return
        End If
        SendHttpBinary(stream, 200, "OK", "image/png", png)
    End Sub

    Private Sub SendHttp(ByVal stream As NetworkStream, ByVal code As Integer, ByVal reason As String, ByVal contentType As String, ByVal body As String)
        SendHttpBinary(stream, code, reason, contentType, Encoding.UTF8.GetBytes(body))
    End Sub

    Private Sub SendHttpBinary(ByVal stream As NetworkStream, ByVal code As Integer, ByVal reason As String, ByVal contentType As String, ByVal body As Byte())
        ' Connection: close matches HandleClient serving one request per connection; no-store
        ' keeps the browser from reusing an old page or QR.
        Dim header As String = "HTTP/1.1 " & code & " " & reason & vbCrLf &
                               "Content-Type: " & contentType & vbCrLf &
                               "Content-Length: " & body.Length & vbCrLf &
                               "Connection: close" & vbCrLf &
                               "Cache-Control: no-store" & vbCrLf & vbCrLf
        Dim headerBytes As Byte() = Encoding.ASCII.GetBytes(header)
        Try
            ' Locking the stream keeps header and body together if another thread writes to it;
            ' write errors are ignored since the connection is closed after the response anyway.
            SyncLock stream
                stream.Write(headerBytes, 0, headerBytes.Length)
                stream.Write(body, 0, body.Length)
                stream.Flush()
            End SyncLock
        Catch
        End Try
    End Sub

    ' ===============================
    ' WebSocket transport (RFC 6455, text frames only)
    ' ===============================

    Private Sub HandleWebSocket(ByVal client As TcpClient, ByVal stream As NetworkStream, ByVal req As RequestInfo)
        ' A failed token check or a missing key answers with a plain HTTP error and returns, so
        ' the connection closes without joining _clients.
        If Not Authorized(req) Then
            SendHttp(stream, 401, "Unauthorized", "text/plain", "Unauthorized")
            Return
        End If

        Dim clientKey As String = ""
        If req.Headers.ContainsKey("Sec-WebSocket-Key") Then clientKey = req.Headers("Sec-WebSocket-Key")
        If clientKey.Length = 0 Then
            SendHttp(stream, 400, "Bad Request", "text/plain", "Missing Sec-WebSocket-Key")
            Return
        End If

        Dim accept As String = ComputeAcceptKey(clientKey)
        Dim handshake As String = "HTTP/1.1 101 Switching Protocols" & vbCrLf &
                                  "Upgrade: websocket" & vbCrLf &
                                  "Connection: Upgrade" & vbCrLf &
                                  "Sec-WebSocket-Accept: " & accept & vbCrLf & vbCrLf
        Dim handshakeBytes As Byte() = Encoding.ASCII.GetBytes(handshake)
        Try
            SyncLock stream
                stream.Write(handshakeBytes, 0, handshakeBytes.Length)
                stream.Flush()
            End SyncLock
        Catch
            Exit Sub
        End Try

        ' Registration happens only after the 101 response is written, so Broadcast never sends
        ' frames to a connection still speaking HTTP.
        Dim rc As New RemoteClient With {.Client = client, .Stream = stream}
        SyncLock _clientsLock
            _clients.Add(rc)
        End SyncLock

        Try
            SendText(stream, "{""type"":""hello""}")

            While _running
                Dim opcode As Byte = 0
                Dim payload As String = ""
                If Not ReadWebSocketFrame(stream, opcode, payload) Then Exit While
                ' Pong, binary and continuation frames, and empty text frames, are read and
                ' ignored.
                If opcode = &H8 Then Exit While ' Close frame
                If opcode = &H9 Then
                    ' Ping -> answer with Pong carrying the same payload
                    SendPong(stream, payload)
                ElseIf opcode = &H1 AndAlso payload.Length > 0 Then
                    HandleCommand(payload)
                End If
            End While
        Catch
        Finally
            ' Runs even when a read throws, such as on timeout or after StopServer closes the
            ' stream; removing a client StopServer already cleared does nothing.
            SyncLock _clientsLock
                _clients.Remove(rc)
            End SyncLock
        End Try
    End Sub

    Private Function ComputeAcceptKey(ByVal key As String) As String
        Using sha As SHA1 = SHA1.Create()
            ' The accept value is the Base64 SHA-1 hash of the client key joined with the fixed
            ' GUID from the WebSocket standard; the browser recomputes it and refuses the upgrade
            ' if it differs.
            Dim hash As Byte() = sha.ComputeHash(Encoding.ASCII.GetBytes(key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"))
            Return Convert.ToBase64String(hash)
        End Using
    End Function

    ''' <summary>
    ''' Stream.Read may return fewer bytes than asked, so it loops until count bytes arrive; False
    ''' means the peer closed first.
    ''' </summary>
    Private Function ReadExactly(ByVal stream As NetworkStream, ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Boolean
        Dim total As Integer = 0
        While total < count
            Dim n As Integer = stream.Read(buffer, offset + total, count - total)
            If n <= 0 Then Return False
            total += n
        End While
        Return True
    End Function

    Private Function ReadWebSocketFrame(ByVal stream As NetworkStream, ByRef opcode As Byte, ByRef text As String) As Boolean
        Dim header As Byte() = New Byte(1) {}
        If Not ReadExactly(stream, header, 0, 2) Then
            opcode = &H8
            Return False
        End If

        ' Only the low four bits of the first byte are kept; FIN and the reserved bits are not
        ' looked at, so each frame is handled on its own.
        opcode = CByte(header(0) And &HF)
        Dim masked As Boolean = (header(1) And &H80) <> 0
        Dim length As Long = header(1) And &H7F
        ' Example: bytes 0x81 0xFE 0x01 0x2C give opcode 1, masked, length code 126, so the next
        ' two bytes give the length 0x012C = 300; code 127 instead reads an eight-byte big-endian
        ' length.
        If length = 126 Then
            Dim ext As Byte() = New Byte(1) {}
            If Not ReadExactly(stream, ext, 0, 2) Then Return False
            length = (CInt(ext(0)) << 8) Or ext(1)
        ElseIf length = 127 Then
            Dim ext As Byte() = New Byte(7) {}
            If Not ReadExactly(stream, ext, 0, 8) Then Return False
            length = 0
            For i As Integer = 0 To 7
                length = (length << 8) Or ext(i)
            Next
        End If

        Dim mask As Byte() = New Byte(3) {}
        If masked AndAlso Not ReadExactly(stream, mask, 0, 4) Then Return False

        ' Frames over 1 MiB end the connection instead of being allocated, which also keeps the
        ' CInt conversions below in range.
        If length > 1048576 Then Return False ' guard against huge frames

        Dim payload As Byte() = New Byte(-1) {}
        If length > 0 Then
            ReDim payload(CInt(length) - 1)
            If Not ReadExactly(stream, payload, 0, CInt(length)) Then Return False
        End If
        If masked Then
            ' Phone frames carry a four-byte mask; byte i is XORed with mask(i Mod 4) to recover
            ' the text.
            For i As Integer = 0 To payload.Length - 1
                payload(i) = CByte(payload(i) Xor mask(i Mod 4))
            Next
        End If

        text = Encoding.UTF8.GetString(payload)
        Return True
    End Function

    ' Server messages to the phones are never masked.
    Private Sub SendFrame(ByVal stream As NetworkStream, ByVal opcode As Byte, ByVal payload As Byte())
        Dim buffer As New List(Of Byte)
        ' Each message goes out as one final frame. Example: a 300-byte payload gives 0x81, 126,
        ' 0x01, 0x2C, then the data; under 126 bytes the length fits in the second byte, and above
        ' 65535 an eight-byte length follows 127.
        buffer.Add(CByte(&H80 Or opcode)) ' FIN + opcode
        Dim n As Integer = If(payload Is Nothing, 0, payload.Length)
        If n < 126 Then
            buffer.Add(CByte(n))
        ElseIf n <= 65535 Then
            buffer.Add(126)
            buffer.Add(CByte((n >> 8) And 255))
            buffer.Add(CByte(n And 255))
        Else
            buffer.Add(127)
            Dim len As Long = n
            For i As Integer = 7 To 0 Step -1
                buffer.Add(CByte((len >> (i * 8)) And 255))
            Next
        End If
        ' Locking the stream keeps Broadcast from another thread and this connection's own hello
        ' and pong frames from interleaving their bytes.
        SyncLock stream
            stream.Write(buffer.ToArray(), 0, buffer.Count)
            If n > 0 Then stream.Write(payload, 0, n)
            stream.Flush()
        End SyncLock
    End Sub

    Private Sub SendText(ByVal stream As NetworkStream, ByVal text As String)
        SendFrame(stream, 1, Encoding.UTF8.GetBytes(text))
    End Sub

    Private Sub SendPong(ByVal stream As NetworkStream, ByVal payload As String)
        ' Opcode 10 is pong, echoing the ping's payload as the standard requires.
        SendFrame(stream, 10, Encoding.UTF8.GetBytes(payload))
    End Sub

    ' ===============================
    ' Command handling (JSON -> event)
    ' ===============================

    Private Sub HandleCommand(ByVal json As String)
        Dim cmd As String = ""
        Dim slide As Integer = 0
        Dim value As String = ""

        Try
            Using doc As JsonDocument = JsonDocument.Parse(json)
                Dim root As JsonElement = doc.RootElement

                Dim p As JsonElement
                ' A missing or non-string cmd leaves cmd empty, and then no event is raised.
                If root.TryGetProperty("cmd", p) AndAlso p.ValueKind = JsonValueKind.String Then
                    cmd = p.GetString()
                End If

                Dim s As JsonElement
                ' A slide that is not a number stays 0; a number outside Int32, such as 2.5, makes
                ' GetInt32 throw and the whole message is dropped.
                If root.TryGetProperty("slide", s) AndAlso s.ValueKind = JsonValueKind.Number Then
                    slide = s.GetInt32()
                End If

                Dim v As JsonElement
                If root.TryGetProperty("value", v) Then
                    ' Strings pass as they are, booleans become "true" or "false", and numbers
                    ' keep their JSON text, so 1.50 stays "1.50"; null, objects and arrays leave
                    ' value empty.
                    Select Case v.ValueKind
                        Case JsonValueKind.String
                            value = v.GetString()
                        Case JsonValueKind.True
                            value = "true"
                        Case JsonValueKind.False
                            value = "false"
                        Case JsonValueKind.Number
                            value = v.GetRawText()
                    End Select
                End If
            End Using
        Catch
            ' Malformed JSON is dropped without raising the event.
            Exit Sub
        End Try

        ' Raised on the connection's worker task, not the UI thread, so handlers that touch
        ' controls must marshal to it.
        If Not String.IsNullOrEmpty(cmd) Then RaiseEvent CommandReceived(cmd, slide, value)
    End Sub

    ' ===============================
    ' Mobile page
    ' ===============================

    Private Function BuildMobileHtml() As String
        ' Read from www\remote.html once and cached for the life of the process, across StopServer
        ' and Start; if reading fails the fallback page is cached instead, so a file added later
        ' is not picked up until restart.
        If _mobileHtml Is Nothing Then
            Try
                _mobileHtml = File.ReadAllText(Path.Combine(AppPath, "www\remote.html"))
            Catch
                _mobileHtml = "<html><body><h2>Remote page missing.</h2></body></html>"
            End Try
        End If
        Return _mobileHtml
    End Function

End Module
