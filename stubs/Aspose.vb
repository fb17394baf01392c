' Stand-in for Aspose.Network (a paid library, not to be had here): the POP3 and IMAP clients that
' MailReader calls, handing on to MailKit. Message numbers start at 1, as in POP3 and IMAP.
Imports System.Collections.Specialized
Imports System.IO
Imports MailKit
Imports MailKit.Security
Imports MimeKit

Namespace Aspose.Network
    Public Enum ConnectionState
        Disconnect
        Connect
    End Enum

    ' What both clients share: the account given when made, logged in to by Connect.
    Public MustInherit Class MailClient
        Protected ReadOnly Client As MailService
        Private ReadOnly Host As String, Port As Integer, User As String, Password As String

        Protected Sub New(ByVal client As MailService, ByVal host As String, ByVal port As Integer, ByVal user As String, ByVal password As String)
            Me.Client = client
            Me.Host = host
            Me.Port = port
            Me.User = user
            Me.Password = password
        End Sub

        Public Property EnableSsl As Boolean
        ' In milliseconds.
        Public Property Timeout As Integer = 100000

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Client.IsConnected, ConnectionState.Connect, ConnectionState.Disconnect)
            End Get
        End Property

        Public Sub Connect()
            Client.Timeout = Timeout
            Client.Connect(Host, Port, If(EnableSsl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
            Client.Authenticate(User, Password)
        End Sub

        Public Sub Disconnect()
            Client.Disconnect(True)
        End Sub

        ' Writes the message as the server sends it.
        Public Sub SaveMessage(ByVal sequenceNumber As Integer, ByVal fileName As String)
            Using raw As Stream = GetStream(sequenceNumber - 1), target As FileStream = File.Create(fileName)
                raw.CopyTo(target)
            End Using
        End Sub

        Protected MustOverride Function GetStream(ByVal index As Integer) As Stream

        Protected Shared Function ToCollection(ByVal headers As HeaderList) As NameValueCollection
            Dim all As New NameValueCollection()
            For Each h As Header In headers
                all.Add(h.Field, h.Value)
            Next
            Return all
        End Function
    End Class

    Public Class MessageInfo
        Public Sub New(ByVal headers As NameValueCollection)
            Me.Headers = headers
        End Sub

        Public ReadOnly Property Headers As NameValueCollection
    End Class
End Namespace

Namespace Aspose.Network.Pop3
    Public Class Pop3Client
        Inherits MailClient

        Public Sub New(ByVal host As String, ByVal port As Integer, ByVal user As String, ByVal password As String)
            MyBase.New(New MailKit.Net.Pop3.Pop3Client(), host, port, user, password)
        End Sub

        Private ReadOnly Property Pop3 As MailKit.Net.Pop3.Pop3Client
            Get
                Return CType(Client, MailKit.Net.Pop3.Pop3Client)
            End Get
        End Property

        Public Function ListMessages() As List(Of Pop3MessageInfo)
            Return Enumerable.Range(1, Pop3.Count).Select(Function(n) ListMessage(n)).ToList()
        End Function

        Public Function ListMessage(ByVal sequenceNumber As Integer) As Pop3MessageInfo
            Return New Pop3MessageInfo(ToCollection(Pop3.GetMessageHeaders(sequenceNumber - 1)))
        End Function

        Protected Overrides Function GetStream(ByVal index As Integer) As Stream
            Return Pop3.GetStream(index)
        End Function
    End Class

    Public Class Pop3MessageInfo
        Inherits MessageInfo

        Public Sub New(ByVal headers As NameValueCollection)
            MyBase.New(headers)
        End Sub
    End Class
End Namespace

Namespace Aspose.Network.Imap
    Public Class ImapClient
        Inherits MailClient

        Private Folder As IMailFolder

        Public Sub New(ByVal host As String, ByVal port As Integer, ByVal user As String, ByVal password As String)
            MyBase.New(New MailKit.Net.Imap.ImapClient(), host, port, user, password)
        End Sub

        Public Property FolderPath As String = "INBOX"

        Public Sub SelectFolder(ByVal path As String)
            Folder = CType(Client, MailKit.Net.Imap.ImapClient).GetFolder(path)
            Folder.Open(FolderAccess.ReadOnly)
            FolderPath = path
        End Sub

        Public Function ListMessages() As List(Of ImapMessageInfo)
            Return Enumerable.Range(1, Folder.Count).Select(Function(n) ListMessage(n)).ToList()
        End Function

        Public Function ListMessage(ByVal sequenceNumber As Integer) As ImapMessageInfo
            Return New ImapMessageInfo(ToCollection(Folder.GetHeaders(sequenceNumber - 1)))
        End Function

        Protected Overrides Function GetStream(ByVal index As Integer) As Stream
            Return Folder.GetStream(index)
        End Function
    End Class

    Public Class ImapMessageInfo
        Inherits MessageInfo

        Public Sub New(ByVal headers As NameValueCollection)
            MyBase.New(headers)
        End Sub
    End Class
End Namespace
