' Stand-in for OpenPop.NET (not served by any registry here): the POP3 client and message classes
' that MailReader calls, handing on to MailKit. Message numbers start at 1, as in POP3.
Imports System.IO
Imports MailKit.Security
Imports MimeKit

Namespace OpenPop.Pop3
    Public Class Pop3Client
        Private ReadOnly Client As New MailKit.Net.Pop3.Pop3Client()

        Public ReadOnly Property Connected As Boolean
            Get
                Return Client.IsConnected
            End Get
        End Property

        Public Sub Connect(ByVal host As String, ByVal port As Integer, ByVal useSsl As Boolean)
            Client.Connect(host, port, If(useSsl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
        End Sub

        Public Sub Authenticate(ByVal user As String, ByVal password As String)
            Client.Authenticate(user, password)
        End Sub

        Public Function GetMessageCount() As Integer
            Return Client.GetMessageCount()
        End Function

        Public Sub Disconnect()
            Client.Disconnect(True)
        End Sub

        Public Function GetMessageHeaders(ByVal messageNumber As Integer) As OpenPop.Mime.Header.MessageHeader
            Return New OpenPop.Mime.Header.MessageHeader(MimeMessage.Load(Client.GetStream(messageNumber - 1, True)))
        End Function

        Public Function GetMessage(ByVal messageNumber As Integer) As OpenPop.Mime.Message
            Return New OpenPop.Mime.Message(Client.GetMessage(messageNumber - 1))
        End Function

        ' The message as the server sends it.
        Public Function GetMessageAsBytes(ByVal messageNumber As Integer) As Byte()
            Using raw As New MemoryStream()
                Client.GetStream(messageNumber - 1).CopyTo(raw)
                Return raw.ToArray()
            End Using
        End Function
    End Class
End Namespace

Namespace OpenPop.Mime
    Public Class Message
        Private ReadOnly Mime As MimeMessage

        Public Sub New(ByVal mime As MimeMessage)
            Me.Mime = mime
            ' For a multipart message this root part gets neither a body nor its child parts,
            ' unlike OpenPop, whose root MessagePart lists them in MessageParts; here the parts
            ' are reached only through the Find methods.
            MessagePart = New MessagePart(If(TypeOf mime.Body Is MimePart, mime.Body, Nothing))
        End Sub

        ' The whole message; its Body is Nothing when the message is multipart.
        Public ReadOnly Property MessagePart As MessagePart

        Public Function FindFirstHtmlVersion() As MessagePart
            Return FindFirst(Function(p) p.IsHtml)
        End Function

        Public Function FindFirstPlainTextVersion() As MessagePart
            Return FindFirst(Function(p) p.IsPlain)
        End Function

        Public Function FindAllAttachments() As List(Of MessagePart)
            Return Mime.Attachments.Select(Function(p) New MessagePart(p)).ToList()
        End Function

        Private Function FindFirst(ByVal match As Func(Of TextPart, Boolean)) As MessagePart
            Dim part As TextPart = Mime.BodyParts.OfType(Of TextPart)().FirstOrDefault(Function(p) Not p.IsAttachment AndAlso match(p))
            Return If(part Is Nothing, Nothing, New MessagePart(part))
        End Function
    End Class

    Public Class MessagePart
        Public Sub New(ByVal entity As MimeEntity)
            Dim part As MimePart = TryCast(entity, MimePart)
            If part Is Nothing Then Return
            FileName = part.FileName
            Using decoded As New MemoryStream()
                part.Content.DecodeTo(decoded)
                Body = decoded.ToArray()
            End Using
        End Sub

        Public ReadOnly Property FileName As String
        ' The decoded content.
        Public ReadOnly Property Body As Byte()
    End Class
End Namespace

Namespace OpenPop.Mime.Header
    Public Class MessageHeader
        Public Sub New(ByVal mime As MimeMessage)
            MessageId = mime.MessageId
            From = New RfcMailAddress(mime.From.Mailboxes.FirstOrDefault())
            [To] = mime.To.Mailboxes.Select(Function(m) New RfcMailAddress(m)).ToList()
            Subject = mime.Subject
            [Date] = mime.Headers(HeaderId.Date)
        End Sub

        Public ReadOnly Property MessageId As String
        Public ReadOnly Property From As RfcMailAddress
        Public ReadOnly Property [To] As List(Of RfcMailAddress)
        Public ReadOnly Property Subject As String
        ' The Date header's text.
        Public ReadOnly Property [Date] As String
    End Class

    Public Class RfcMailAddress
        Private ReadOnly Mailbox As MailboxAddress

        Public Sub New(ByVal mailbox As MailboxAddress)
            Me.Mailbox = mailbox
        End Sub

        Public ReadOnly Property Address As String
            Get
                Return Mailbox.Address
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(Mailbox Is Nothing, "", Mailbox.ToString())
        End Function
    End Class
End Namespace
