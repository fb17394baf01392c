Imports System.IO
Imports System.Net.NetworkInformation
Imports Xunit

Public Class CybeRiaTests
    ''' <summary>
    ''' The shared constructor writes the two messages into Dir/home/test/Maildir/new, and the
    ''' connect helper expects a count of exactly 2, so that folder must hold nothing but these two
    ''' files when the tests run.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Environment.GetEnvironmentVariable("TEST_DIR")
    ''' <summary>
    ''' The lines are joined with CRLF, and the save test compares the written file with this text
    ''' character for character, so the server must hand the message back exactly as it was stored.
    ''' The base64 part is what the GetMessage test expects to find decoded into data.csv.
    ''' </summary>
    Private Shared ReadOnly Raw1 As String = Join({"Message-ID: <m1@example.com>", "From: Ann Sender <ann@example.com>",
        "To: bob@example.com", "Subject: Report", "Date: Mon, 14 Dec 2026 10:00:00 +0000", "MIME-Version: 1.0",
        "Content-Type: multipart/mixed; boundary=b1", "", "--b1", "Content-Type: text/html", "", "<p>Hello</p>", "--b1",
        "Content-Type: text/csv", "Content-Disposition: attachment; filename=data.csv", "Content-Transfer-Encoding: base64", "",
        "YSwxCg==", "--b1--", ""}, vbCrLf)
    ''' <summary>
    ''' This message has a single text/plain part and no attachment, so it covers the plain-body
    ''' case and the empty attachment list.
    ''' </summary>
    Private Shared ReadOnly Raw2 As String = Join({"Message-ID: <m2@example.com>", "From: carl@example.com",
        "To: dora@example.com", "Subject: Note", "Date: Tue, 15 Dec 2026 10:00:00 +0000", "MIME-Version: 1.0",
        "Content-Type: multipart/mixed; boundary=b2", "", "--b2", "Content-Type: text/plain", "", "Just text", "--b2--", ""}, vbCrLf)

    ''' <summary>
    ''' The constructor runs once, before the first test of the class, and overwrites both files
    ''' under fixed names on every run.
    ''' </summary>
    Shared Sub New()
        Dim box As String = Path.Combine(Dir, "home", "test", "Maildir", "new")
        File.WriteAllText(Path.Combine(box, "1000000001.M1P1.test"), Raw1)
        File.WriteAllText(Path.Combine(box, "1000000002.M2P1.test"), Raw2)
    End Sub

    ''' <summary>
    ''' The same reader is used for a failed login and then a good one, so a failed ConnectToMB must
    ''' leave it usable. "AI" takes the IMAP port, and every other type, "OP" and "AP" included,
    ''' takes the POP3 port.
    ''' </summary>
    Private Function Connected(ByVal type As String) As CybeRia.MailReader
        Dim m As New CybeRia.MailReader()
        Dim port As String = Environment.GetEnvironmentVariable(If(type = "AI", "TEST_IMAP_PORT", "TEST_POP3_PORT"))
        Assert.StartsWith("ERROR:", m.ConnectToMB(type, "127.0.0.1", CInt(port), False, "test", "wrong"))
        Assert.Equal("TOTALMSGS:2", m.ConnectToMB(type, "127.0.0.1", CInt(port), False, "test", "secret"))
        Return m
    End Function

    ''' <summary>
    ''' GetMHI joins fields with "|". For "OP" the Message-ID loses its angle brackets, a display
    ''' name is quoted, and the To address is included. For "AP" and "AI" the brackets stay, the
    ''' name is bare and To is left out.
    ''' </summary>
    <Theory>
    <InlineData("OP", "m1@example.com|""Ann Sender"" <ann@example.com>|bob@example.com|Report|Mon, 14 Dec 2026 10:00:00 +0000", "m2@example.com|carl@example.com|dora@example.com|Note|Tue, 15 Dec 2026 10:00:00 +0000")>
    <InlineData("AP", "<m1@example.com>|Ann Sender <ann@example.com>|Report|Mon, 14 Dec 2026 10:00:00 +0000", "<m2@example.com>|carl@example.com|Note|Tue, 15 Dec 2026 10:00:00 +0000")>
    <InlineData("AI", "<m1@example.com>|Ann Sender <ann@example.com>|Report|Mon, 14 Dec 2026 10:00:00 +0000", "<m2@example.com>|carl@example.com|Note|Tue, 15 Dec 2026 10:00:00 +0000")>
    Public Sub EachClientReadsHeadersAndSavesRawMessages(ByVal type As String, ByVal header1 As String, ByVal header2 As String)
        Dim m As CybeRia.MailReader = Connected(type)
        Assert.Equal(header1, m.GetMHI(1))
        Assert.Equal(header2, m.GetMHI(2))
        ' Each theory row saves to its own saved-<type> folder, so the rows cannot overwrite one
        ' another's one.eml.
        Dim folder As String = Path.Combine(Dir, "saved-" & type)
        Assert.Equal("OK", m.SaveMA(1, folder, "one.eml"))
        Assert.Equal(Raw1, File.ReadAllText(Path.Combine(folder, "one.eml")))
        ' CloseMB returns an empty string on success. The next check fails on any established
        ' connection whose remote port matches the server port, whoever opened it.
        Assert.Equal("", m.CloseMB())
        Dim port As Integer = CInt(Environment.GetEnvironmentVariable(If(type = "AI", "TEST_IMAP_PORT", "TEST_POP3_PORT")))
        Assert.DoesNotContain(IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections(),
                              Function(c) c.RemoteEndPoint.Port = port AndAlso c.State = TcpState.Established)
    End Sub

    <Fact>
    Public Sub UnknownTypeIsRefused()
        ' An unknown type must give this exact text.
        Assert.Equal("ERROR:Invalid Parameter.", New CybeRia.MailReader().ConnectToMB("XX", "127.0.0.1", 1, False, "test", "secret"))
    End Sub

    ''' <summary>
    ''' Only the "OP" reader is tested here. GetMessage writes the HTML body to EvbeNorMsg.htm or
    ''' the plain body to EvbeNorMsg.txt. It also writes EvbeNorAttch.csv, which starts with "SAG,"
    ''' followed by the attachment names, with "RALVOLIO" in place of names when there are none, and
    ''' writes each attachment under its own file name. TrimEnd lets the list end with a line break.
    ''' </summary>
    <Fact>
    Public Sub GetMessageWritesBodyAttachmentsAndTheirList()
        Dim m As CybeRia.MailReader = Connected("OP")
        Dim html As String = Path.Combine(Dir, "html"), plain As String = Path.Combine(Dir, "plain")
        Assert.Equal("", m.GetMessage(1, html))
        Assert.Equal("<p>Hello</p>", File.ReadAllText(Path.Combine(html, "EvbeNorMsg.htm")))
        Assert.Equal("SAG,data.csv", File.ReadAllText(Path.Combine(html, "EvbeNorAttch.csv")).TrimEnd())
        Assert.Equal("a,1" & vbLf, File.ReadAllText(Path.Combine(html, "data.csv")))
        Assert.Equal("", m.GetMessage(2, plain))
        Assert.Equal("Just text", File.ReadAllText(Path.Combine(plain, "EvbeNorMsg.txt")))
        Assert.Equal("SAG,RALVOLIO", File.ReadAllText(Path.Combine(plain, "EvbeNorAttch.csv")).TrimEnd())
        m.CloseMB()
    End Sub
End Class
