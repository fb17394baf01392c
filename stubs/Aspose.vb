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

    ' What both clients share: the account given when made, logged in to by Connect, and the
    ' messages of the mailbox (or of the selected IMAP folder), each read as TInfo.
    Public MustInherit Class MailClient(Of TInfo As {MessageInfo, New})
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

        Public Function ListMessages() As List(Of TInfo)
            Return Enumerable.Range(1, Count).Select(Function(n) ListMessage(n)).ToList()
        End Function

        Public Function ListMessage(ByVal sequenceNumber As Integer) As TInfo
            Dim info As New TInfo()
            For Each h As Header In GetHeaders(sequenceNumber - 1)
                info.Headers.Add(h.Field, h.Value)
            Next
            Return info
        End Function

        ' Writes the message as the server sends it.
        Public Sub SaveMessage(ByVal sequenceNumber As Integer, ByVal fileName As String)
            Using raw As Stream = GetStream(sequenceNumber - 1), target As FileStream = File.Create(fileName)
                raw.CopyTo(target)
            End Using
        End Sub

        ' Indexes here count from 0, as in MailKit.
        Protected MustOverride ReadOnly Property Count As Integer
        Protected MustOverride Function GetHeaders(ByVal index As Integer) As HeaderList
        Protected MustOverride Function GetStream(ByVal index As Integer) As Stream
    End Class

    Public Class MessageInfo
        Public ReadOnly Property Headers As New NameValueCollection()
    End Class
End Namespace

Namespace Aspose.Network.Pop3
    Public Class Pop3Client
        Inherits MailClient(Of Pop3MessageInfo)

        Public Sub New(ByVal host As String, ByVal port As Integer, ByVal user As String, ByVal password As String)
            MyBase.New(New MailKit.Net.Pop3.Pop3Client(), host, port, user, password)
        End Sub

        Private ReadOnly Property Pop3 As MailKit.Net.Pop3.Pop3Client
            Get
                Return CType(Client, MailKit.Net.Pop3.Pop3Client)
            End Get
        End Property

        Protected Overrides ReadOnly Property Count As Integer
            Get
                Return Pop3.Count
            End Get
        End Property

        Protected Overrides Function GetHeaders(ByVal index As Integer) As HeaderList
            Return Pop3.GetMessageHeaders(index)
        End Function

        Protected Overrides Function GetStream(ByVal index As Integer) As Stream
            Return Pop3.GetStream(index)
        End Function
    End Class

    Public Class Pop3MessageInfo
        Inherits MessageInfo
    End Class
End Namespace

Namespace Aspose.Network.Imap
    Public Class ImapClient
        Inherits MailClient(Of ImapMessageInfo)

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

        Protected Overrides ReadOnly Property Count As Integer
            Get
                Return Folder.Count
            End Get
        End Property

        Protected Overrides Function GetHeaders(ByVal index As Integer) As HeaderList
            Return Folder.GetHeaders(index)
        End Function

        Protected Overrides Function GetStream(ByVal index As Integer) As Stream
            Return Folder.GetStream(index)
        End Function
    End Class

    Public Class ImapMessageInfo
        Inherits MessageInfo
    End Class
End Namespace
