' Stand-in for the EWS Managed API (Microsoft.Exchange.WebServices), which no registry here serves.
' It holds only the members that PnEmail calls; EmailMessage.Send makes one real EWS CreateItem request.
Imports <xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">
Imports <xmlns:t="http://schemas.microsoft.com/exchange/services/2006/types">
Imports <xmlns:m="http://schemas.microsoft.com/exchange/services/2006/messages">

''' <summary>
''' Send builds one SendOnly CreateItem envelope from the message and the service's version name,
''' and posts it to the service URL with its credentials; a WebException comes back as a
''' ServiceRequestException.
''' </summary>
Public Enum ExchangeVersion
    Exchange2007_SP1
    Exchange2010
    Exchange2010_SP1
    Exchange2010_SP2
    Exchange2013
End Enum

Public Class ExchangeService
    Public Property Url As Uri
    Public Property Credentials As WebCredentials
    Public ReadOnly Property RequestedServerVersion As ExchangeVersion

    Public Sub New(requestedServerVersion As ExchangeVersion)
        Me.RequestedServerVersion = requestedServerVersion
    End Sub
End Class

' The network credential that the request sends: DOMAIN\user with its password.
Public Class WebCredentials
    Inherits NetworkCredential

    Public Sub New(username As String, password As String, domain As String)
        MyBase.New(username, password, domain)
    End Sub
End Class

Public Class MessageBody
    Public Property Text As String

    Public Shared Widening Operator CType(text As String) As MessageBody
        Return New MessageBody With {.Text = text}
    End Operator
End Class

' The paths of the files to attach; each is sent under its file name with its bytes.
Public Class AttachmentCollection
    Inherits List(Of String)

    Public Sub AddFileAttachment(fileName As String)
        Add(fileName)
    End Sub
End Class

Public Class EmailMessage
    Private ReadOnly service As ExchangeService
    Public Property Subject As String
    Public Property Body As MessageBody
    Public ReadOnly Property ToRecipients As New List(Of String)
    Public ReadOnly Property Attachments As New AttachmentCollection

    Public Sub New(service As ExchangeService)
        Me.service = service
    End Sub

    Public Sub Send()
        Dim envelope = <?xml version="1.0" encoding="utf-8"?>
                       <soap:Envelope>
                           <soap:Header><t:RequestServerVersion Version=<%= service.RequestedServerVersion.ToString() %>/></soap:Header>
                           <soap:Body><m:CreateItem MessageDisposition="SendOnly"><m:Items><t:Message>
                               <t:Subject><%= Subject %></t:Subject>
                               <t:Body BodyType="HTML"><%= Body.Text %></t:Body>
                               <%= If(Attachments.Count = 0, Nothing, <t:Attachments><%= From path In Attachments Select
                                   <t:FileAttachment><t:Name><%= IO.Path.GetFileName(path) %></t:Name>
                                       <t:Content><%= Convert.ToBase64String(IO.File.ReadAllBytes(path)) %></t:Content></t:FileAttachment> %>
                                   </t:Attachments>) %>
                               <t:ToRecipients><%= From address In ToRecipients Select <t:Mailbox><t:EmailAddress><%= address %></t:EmailAddress></t:Mailbox> %></t:ToRecipients>
                           </t:Message></m:Items></m:CreateItem></soap:Body>
                       </soap:Envelope>
        Dim request = CType(WebRequest.Create(service.Url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "text/xml; charset=utf-8"
        request.Credentials = service.Credentials
        Try
            Using stream = request.GetRequestStream()
                envelope.Save(stream)
            End Using
            ' The reply is not read, so a ResponseClass of Error still counts as sent, whereas the
            ' managed API throws ServiceResponseException in that case.
            request.GetResponse().Close()
        Catch ex As WebException
            Throw New ServiceRequestException("The request failed. " & ex.Message, ex)
        End Try
    End Sub
End Class

Public Class ServiceRequestException
    Inherits Exception

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
