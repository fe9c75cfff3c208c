Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json

''' <summary>
''' A phone's side of the remote server's WebSocket on 127.0.0.1: the upgrade request, masked
''' frames out and plain frames in. Receiving lets the forms run while it waits.
''' </summary>
Public Class Phone
    Implements IDisposable

    ''' <summary>
    ''' Default handshake key; the tests check the accept header that the server derives from it.
    ''' </summary>
    Public Const SampleKey As String = "dGhlIHNhbXBsZSBub25jZQ=="
    Public ReadOnly Response As String
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream

    Public Sub New(port As Integer, target As String, Optional key As String = SampleKey)
        ' The 5000 ms receive timeout bounds each blocking read; a read that times out throws
        ' IOException, which Receive reports as opcode -1.
        _client = New TcpClient("127.0.0.1", port) With {.ReceiveTimeout = 5000}
        _stream = _client.GetStream()
        Dim request As String = $"GET {target} HTTP/1.1{vbCrLf}Host: 127.0.0.1{vbCrLf}Upgrade: websocket{vbCrLf}Connection: Upgrade{vbCrLf}" &
                                If(key Is Nothing, "", $"Sec-WebSocket-Key: {key}{vbCrLf}") & vbCrLf
        _stream.Write(Encoding.ASCII.GetBytes(request), 0, request.Length)
        Dim reply As New StringBuilder()
        ' Reading byte by byte stops exactly after the blank line that ends the headers, so the
        ' first frame stays unread in the stream; the loop also stops if the server closes first.
        Do
            Dim b As Integer = _stream.ReadByte()
            If b < 0 Then Exit Do
            reply.Append(ChrW(b))
        Loop Until reply.ToString().EndsWith(vbCrLf & vbCrLf)
        Response = reply.ToString()
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port, which is released at once, so it is only known
        ' to be free as of this call.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Public Sub Send(opcode As Integer, text As String)
        Dim payload As Byte() = Encoding.UTF8.GetBytes(text)
        Dim mask As Byte() = {17, 34, 51, 68}
        ' There is one length byte with the mask bit set, so the payload must be under 126 bytes;
        ' opcode 9 with "beat" gives &H89, &H84.
        Dim frame As New List(Of Byte) From {CByte(&H80 Or opcode), CByte(&H80 Or payload.Length)}
        frame.AddRange(mask)
        frame.AddRange(payload.Select(Function(b, i) CByte(b Xor mask(i Mod 4))))
        _stream.Write(frame.ToArray(), 0, frame.Count)
    End Sub

    Public Sub Command(json As String)
        Send(1, json)
    End Sub

    ''' <summary>The next frame's opcode and text; opcode -1 once the server has closed.</summary>
    Public Function Receive() As (Opcode As Integer, Text As String)
        Try
            ' Pumps the forms until data or a close is pending; if neither comes, the read below
            ' times out.
            WaitFor(Function() _client.Available > 0 OrElse _client.Client.Poll(0, SelectMode.SelectRead))
            Dim head As Integer = _stream.ReadByte()
            Dim length As Long = _stream.ReadByte() And &H7F
            If head < 0 Then Return (-1, "")
            ' A length of 126 or 127 means the real length follows in 2 or 8 big-endian bytes;
            ' e.g. 126 followed by 1, 0 gives 256.
            Dim extra As Integer = If(length = 126, 2, If(length = 127, 8, 0))
            If extra > 0 Then length = 0
            For i As Integer = 1 To extra
                length = (length << 8) Or _stream.ReadByte()
            Next
            Dim payload(CInt(length) - 1) As Byte
            Dim read As Integer = 0
            While read < length
                read += _stream.Read(payload, read, CInt(length) - read)
            End While
            ' The low four bits of the first byte are the opcode; the FIN bit is dropped.
            Return (head And &HF, Encoding.UTF8.GetString(payload))
        Catch ex As IO.IOException
            Return (-1, "")
        End Try
    End Function

    ''' <summary>The next JSON message of the given type, skipping others.</summary>
    Public Function Message(type As String) As JsonElement
        Do
            Dim frame = Receive()
            If frame.Opcode < 0 Then Throw New IO.EndOfStreamException(type)
            Dim root As JsonElement = JsonDocument.Parse(frame.Text).RootElement
            ' Frames of other types are dropped; a frame that isn't JSON or has no "type" throws.
            If root.GetProperty("type").GetString() = type Then Return root
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _client.Close()
    End Sub
End Class
