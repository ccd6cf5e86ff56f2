' Sends one email through an Exchange Web Services server using settings taken from positional
' command-line arguments. Main copies each argument into a module-level string field, stops
' silently if a required one is empty, and builds an ExchangeService for the chosen version. It
' then sends a message with an optional file attachment. Results and errors go to the console only
' when the last argument is "Yes". ValidateCertificate is installed as the process-wide TLS
' callback before sending.
Imports System.Net.Mail
Imports Microsoft.Exchange
Imports Microsoft.Exchange.WebServices
Imports Microsoft.Exchange.WebServices.Data
Module Module1
    ''' <summary>
    ''' Main fills these fields by argument position. Any the caller omits stay Nothing, which VB's
    ''' = treats as equal to "".
    ''' </summary>
    Dim SmtpServer$
    Dim Account$
    Dim Password$
    Dim ToEmail$
    Dim Subject$
    Dim Body$
    Dim AttachmentPath$
    Dim AttachmentName$
    Dim ThrowMsg$
    Dim ExchangeVersion$
    Dim Domain$
    Sub Main()


        Dim ArgIndex As Integer


        ' Index 0 of GetCommandLineArgs is the program path, so ArgIndex starts at 0 to skip it and
        ' Case 1 takes the first real argument. With no arguments nothing runs.
        If (Environment.GetCommandLineArgs.Count <> 1) Then
            For Each Item As String In Environment.GetCommandLineArgs
                Select Case ArgIndex
                    Case 1
                        SmtpServer = Item
                    Case 2
                        Account = Item
                    Case 3
                        Password = Item
                    Case 4
                        ExchangeVersion = Item
                    Case 5
                        Domain = Item
                    Case 6
                        ToEmail = Item
                    Case 7
                        Subject = Item
                    Case 8
                        Body = Item
                    Case 9
                        AttachmentPath = Item
                    Case 10
                        AttachmentName = Item
                    Case 11
                        ThrowMsg = Item
                End Select
                ArgIndex = ArgIndex + 1
            Next


            ' The first eight arguments are required and any empty one ends the program without
            ' output. AttachmentPath, AttachmentName and ThrowMsg are optional. Arguments past the
            ' eleventh are ignored.
            If ExchangeVersion = "" Then Exit Sub
            If Domain = "" Then Exit Sub
            If SmtpServer = "" Then Exit Sub
            If Account = "" Then Exit Sub
            If Password = "" Then Exit Sub
            If ToEmail = "" Then Exit Sub
            If Subject = "" Then Exit Sub
            If Body = "" Then Exit Sub


            Try
                Dim EService As ExchangeService
                ' The version argument is a digit from "0" to "4", mapped in order from
                ' Exchange2007_SP1 to Exchange2013. For example, "2" selects Exchange2010_SP1. Any
                ' other value exits without a message.
                Select Case ExchangeVersion
                    Case "0"
                        EService = New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2007_SP1)
                    Case "1"
                        EService = New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010)
                    Case "2"
                        EService = New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010_SP1)
                    Case "3"
                        EService = New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010_SP2)
                    Case "4"
                        EService = New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2013)
                    Case Else
                        Exit Sub
                End Select
                EService.Url = New Uri("https://" & SmtpServer & "/ews/Exchange.asmx")
                EService.Credentials = New WebCredentials(Account, Password, Domain)
                ' This callback applies to every HTTPS connection in the process, so it must be
                ' set before msg.Send contacts the server.
                System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate
                If Not Console.IsOutputRedirected Then Console.Clear()


                Try
                    Dim msg As New EmailMessage(EService)
                    msg.Subject = Subject
                    msg.Body = Body
                    msg.ToRecipients.Add(ToEmail)

                    If AttachmentPath <> "" Then
                        If IO.File.Exists(AttachmentPath) Then
                            Dim MyFile As New IO.FileInfo(AttachmentPath)
                            ' The attachment is sent under AttachmentName by first copying it into
                            ' the working directory. CopyTo does not overwrite, so an existing
                            ' file of that name throws here and the outer Catch reports it.
                            MyFile.CopyTo(System.Environment.CurrentDirectory & "\" & AttachmentName)

                            If IO.File.Exists(System.Environment.CurrentDirectory & "\" & AttachmentName) Then
                                msg.Attachments.AddFileAttachment(System.Environment.CurrentDirectory & "\" & AttachmentName)
                                ' The Finally removes the temporary copy whether Send succeeds or
                                ' throws.
                                Try
                                    msg.Send()
                                Finally
                                    IO.File.Delete(System.Environment.CurrentDirectory & "\" & AttachmentName)
                                End Try
                            Else
                                msg.Send()
                            End If
                        Else
                            ' A missing attachment file does not stop the send; the message simply
                            ' goes out without it.
                            msg.Send()
                        End If

                    Else
                        msg.Send()
                    End If


                    ' The comparison is case-sensitive, and Console.Read keeps the window open
                    ' until input arrives.
                    If ThrowMsg = "Yes" Then
                        Console.WriteLine("Email erfolgreich verschickt")
                        Console.Read()
                    End If


                Catch ex As ServiceRequestException
                    If ThrowMsg = "Yes" Then
                        Console.WriteLine("Error: " + ex.Message)
                        Console.Read()
                    End If
                Catch ex As System.Net.WebException
                    If ThrowMsg = "Yes" Then
                        Console.WriteLine("Error: " + ex.Message)
                        Console.Read()
                    End If
                End Try

            Catch ex As Exception
                If ThrowMsg = "Yes" Then Console.WriteLine("Fehler: " + ex.Message)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Accepts the server certificate only when the TLS handshake reported no policy errors.
    ''' </summary>
    Private Function ValidateCertificate(ByVal sender As Object, ByVal certificate As Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = Net.Security.SslPolicyErrors.None
    End Function
End Module
