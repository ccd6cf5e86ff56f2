' Stand-in for an Exchange server's EWS endpoint (https://host:port/ews/Exchange.asmx), which can't be had here.
' It serves CreateItem alone, for one account, and delivers each message as an .eml file into a pickup folder.
' Arguments: port, PKCS#12 certificate file, DOMAIN\user, password, the account's e-mail address, pickup folder.
Imports <xmlns:s="http://schemas.xmlsoap.org/soap/envelope/">
Imports <xmlns:t="http://schemas.microsoft.com/exchange/services/2006/types">
Imports <xmlns:m="http://schemas.microsoft.com/exchange/services/2006/messages">

''' <summary>
''' Serves TLS connections on loopback one after another, one HTTP request each. Basic credentials
''' are checked against the account arguments before CreateItem runs, and an exception on any
''' connection is printed before the next one is accepted.
''' </summary>
Module EwsServer
    Sub Main(args As String())
        Dim certificate As New Security.Cryptography.X509Certificates.X509Certificate2(args(1), "")
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Listening on https://localhost:" & args(0) & "/ews/Exchange.asmx")
        Do
            Using client = listener.AcceptTcpClient(), tls As New Security.SslStream(client.GetStream())
                Try
                    tls.AuthenticateAsServer(certificate)
                    Serve(tls, args)
                Catch ex As Exception
                    Console.Error.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Sub Serve(stream As Stream, args As String())
        Dim head As New StringBuilder
        Do Until head.ToString().EndsWith(vbCrLf & vbCrLf)
            head.Append(ChrW(stream.ReadByte()))
        Loop
        Dim lines = head.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim headers = lines.Skip(1).ToDictionary(Function(line) line.Split(":"c)(0), Function(line) line.Substring(line.IndexOf(":"c) + 1).Trim(), StringComparer.OrdinalIgnoreCase)
        If Not lines(0).StartsWith("POST /ews/Exchange.asmx ") Then
            Respond(stream, "404 Not Found", "", Nothing)
            Return
        End If
        If headers.ContainsKey("Expect") Then Respond(stream, "100 Continue", Nothing, Nothing)
        Dim body = New BinaryReader(stream).ReadBytes(CInt(headers("Content-Length")))
        If Not headers.ContainsKey("Authorization") OrElse
                headers("Authorization") <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(args(2) & ":" & args(3))) Then
            Respond(stream, "401 Unauthorized", "WWW-Authenticate: Basic realm=""EWS""" & vbCrLf, Nothing)
            Return
        End If
        Try
            Respond(stream, "200 OK", "", CreateItem(XDocument.Load(New MemoryStream(body)), args))
        Catch ex As Exception
            Respond(stream, "500 Internal Server Error", "",
                    <s:Envelope><s:Body><s:Fault><faultcode>s:Client</faultcode><faultstring><%= ex.Message %></faultstring></s:Fault></s:Body></s:Envelope>)
        End Try
    End Sub

    Function CreateItem(envelope As XDocument, args As String()) As XElement
        Dim messages = envelope...<m:CreateItem>.Single().<m:Items>.<t:Message>.ToList()
        ' Every message is delivered whatever MessageDisposition says, while Exchange only saves a
        ' message sent with SaveOnly.
        For Each message In messages
            Using mail As New MailMessage With {.From = New MailAddress(args(4)), .Subject = message.<t:Subject>.Value,
                                               .Body = message.<t:Body>.Value, .IsBodyHtml = True}
                For Each address In message.<t:ToRecipients>...<t:EmailAddress>
                    mail.To.Add(address.Value)
                Next
                For Each file In message.<t:Attachments>.<t:FileAttachment>
                    mail.Attachments.Add(New Attachment(New MemoryStream(Convert.FromBase64String(file.<t:Content>.Value)), file.<t:Name>.Value))
                Next
                Dim smtp As New SmtpClient With {.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = Path.GetFullPath(args(5))}
                smtp.Send(mail)
            End Using
        Next
        Console.WriteLine("CreateItem " & envelope...<t:RequestServerVersion>.@Version & " " & args(2))
        Return <s:Envelope><s:Body><m:CreateItemResponse><m:ResponseMessages><%= From message In messages Select
                   <m:CreateItemResponseMessage ResponseClass="Success"><m:ResponseCode>NoError</m:ResponseCode><m:Items/></m:CreateItemResponseMessage> %>
               </m:ResponseMessages></m:CreateItemResponse></s:Body></s:Envelope>
    End Function

    ' Writes a status line; a response with headers (Nothing for an interim one) ends and closes its connection.
    Sub Respond(stream As Stream, status As String, headers As String, content As XElement)
        Dim body = Encoding.UTF8.GetBytes(If(content?.ToString(), ""))
        Dim head = "HTTP/1.1 " & status & vbCrLf
        If headers IsNot Nothing Then
            head &= headers & "Content-Type: text/xml; charset=utf-8" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf
        End If
        Dim data = Encoding.UTF8.GetBytes(head & vbCrLf).Concat(body).ToArray()
        stream.Write(data, 0, data.Length)
    End Sub
End Module
