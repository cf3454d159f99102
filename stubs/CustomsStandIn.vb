' STAND-IN for the customs web service, which cannot be reached from here: not the real service.
' It listens on localhost over TLS with its own server certificate (server.pfx, trusted through
' server.pem), requires a client certificate, and answers each POST with a short XML reply made
' from the request: the client certificate's subject, the posted document's root element name and
' its byte count. A body that is not well-formed XML gets HTTP 500 with the parser's message.
' Usage: mono CustomsStandIn.exe PORT
Module CustomsStandIn

    Sub Main(args As String())
        Dim port As Integer = Integer.Parse(args(0))
        Dim certificate As New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.pfx"), "standin")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Listening on https://localhost:" & port & "/")
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Serve(client.GetStream(), certificate)
                Catch ex As Exception
                    Console.WriteLine("Connection failed: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Serve(connection As Stream, certificate As X509Certificate2)
        ' Any client certificate is accepted, but one must be presented.
        Using tls As New SslStream(connection, False, Function(sender, clientCertificate, chain, errors) clientCertificate IsNot Nothing)
            tls.AuthenticateAsServer(certificate, True, SslProtocols.Tls12, False)
            Dim head As String() = ReadHead(tls).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim length As Integer = 0
            Dim expectContinue As Boolean = False
            For Each line As String In head.Skip(1)
                Dim colon As Integer = line.IndexOf(":"c)
                Dim name As String = line.Substring(0, colon).Trim().ToLowerInvariant()
                Dim value As String = line.Substring(colon + 1).Trim()
                If name = "content-length" Then length = Integer.Parse(value)
                If name = "expect" Then expectContinue = value.ToLowerInvariant() = "100-continue"
            Next
            If Not head(0).StartsWith("POST ") Then
                Send(tls, "405 Method Not Allowed", "text/plain; charset=utf-8", "Only POST is served.")
                Return
            End If
            If expectContinue Then Send(tls, "100 Continue", Nothing, Nothing)
            Dim body(length - 1) As Byte
            Dim received As Integer = 0
            While received < length
                Dim count As Integer = tls.Read(body, received, length - received)
                If count = 0 Then Throw New EndOfStreamException("The body is shorter than its Content-Length.")
                received += count
            End While
            Dim document As New XmlDocument()
            Try
                document.Load(New MemoryStream(body))
            Catch ex As XmlException
                Send(tls, "500 Internal Server Error", "text/plain; charset=utf-8", ex.Message)
                Return
            End Try
            Dim reply As XElement = <Respuesta>
                                        <Certificado><%= New X509Certificate2(tls.RemoteCertificate).Subject %></Certificado>
                                        <Documento><%= document.DocumentElement.Name %></Documento>
                                        <Bytes><%= length %></Bytes>
                                    </Respuesta>
            Send(tls, "200 OK", "text/xml; charset=utf-8", reply.ToString())
        End Using
    End Sub

    ' Reads the request line and headers, up to and including the empty line that ends them.
    Private Function ReadHead(tls As Stream) As String
        Dim head As New StringBuilder()
        Do
            Dim value As Integer = tls.ReadByte()
            If value < 0 Then Throw New EndOfStreamException("The connection closed inside the request head.")
            head.Append(ChrW(value))
        Loop Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
        Return head.ToString()
    End Function

    ' An interim status (100 Continue) is sent with no content type and no body.
    Private Sub Send(tls As Stream, status As String, contentType As String, text As String)
        Dim response As String = "HTTP/1.1 " & status & vbCrLf
        Dim body As Byte() = New UTF8Encoding(False).GetBytes(If(text, ""))
        If contentType IsNot Nothing Then
            response &= "Content-Type: " & contentType & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf
        End If
        Dim head As Byte() = Encoding.ASCII.GetBytes(response & vbCrLf)
        tls.Write(head, 0, head.Length)
        tls.Write(body, 0, body.Length)
        tls.Flush()
    End Sub

End Module
