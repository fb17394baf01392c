Imports System.IO
Imports Xunit

Public Class ZenvibexTests
    Private ReadOnly Dir As String = Environment.GetEnvironmentVariable("TEST_DIR")
    ''' <summary>
    ''' The test looks for delivered messages as files in Dir/smtp/new.
    ''' </summary>
    Private ReadOnly Port As Integer = CInt(Environment.GetEnvironmentVariable("TEST_SMTP_PORT"))

    ''' <summary>
    ''' ConfigureAc returns "1" when it accepts the key and "-1" when it refuses it. After a
    ''' refusal, SendMail also returns "-1".
    ''' </summary>
    Private Function Configured() As ZENVIBEX.ClsZENVIBEX
        Dim z As New ZENVIBEX.ClsZENVIBEX()
        Assert.Equal("1", z.ConfigureAc("DARETOCRACKME!V1", "Sender Name", "127.0.0.1", "user", "pass", Port, False, "sender@example.com", "reply@example.com"))
        Return z
    End Function

    <Fact>
    Public Sub WrongKeyLeavesSendMailRefused()
        Dim z As New ZENVIBEX.ClsZENVIBEX()
        Assert.Equal("-1", z.ConfigureAc("WRONG", "Sender", "127.0.0.1", "u", "p", Port, False, "sender@example.com", "reply@example.com"))
        Assert.Equal("-1", z.SendMail("s", False, "b", "", "", "a@example.com", "", "", 0, "", ""))
    End Sub

    <Fact>
    Public Sub SendMailDeliversNamesCopiesAttachmentsAndPriority()
        Dim atch As String = Path.Combine(Dir, "report.txt")
        Dim logo As String = Path.Combine(Dir, "logo.png")
        File.WriteAllText(atch, "attached text")
        File.WriteAllBytes(logo, New Byte() {137, 80, 78, 71, 1, 2, 3})
        ' The GUID makes the subject unique, so the search picks out this message among files left
        ' by earlier runs.
        Dim subject As String = "Report " & Guid.NewGuid().ToString("N")
        ' Attachments are separated by ";", and an "@CID=logo1" suffix sends that file inline
        ' under Content-ID logo1. The name "Ann" goes only to the first To address. Priority 2
        ' must give an X-Priority 1 header. The last argument is a blind copy, which must appear
        ' only in the envelope (X-RcptTo) and never as a Bcc header.
        Dim ret As String = Configured().SendMail(subject, True, "<p>Hello <img src=""cid:logo1""></p>", atch & ";" & logo & "@CID=logo1",
            "Ann", "ann@example.com;bob@example.com", "Carl", "carl@example.com", 2, "", "hidden@example.com")
        Assert.Equal("SUCCESS", ret)

        Dim msg As String = Nothing
        For Each f As String In Directory.GetFiles(Path.Combine(Dir, "smtp", "new"))
            If File.ReadAllText(f).Contains(subject) Then msg = File.ReadAllText(f)
        Next
        Assert.NotNull(msg)
        Assert.Matches("(?m)^To: ""?Ann""? <ann@example.com>, bob@example.com\r?$", msg)
        Assert.Matches("(?m)^Cc: ""?Carl""? <carl@example.com>", msg)
        Assert.Matches("(?m)^X-RcptTo: .*hidden@example.com", msg)
        Assert.DoesNotContain("Bcc:", msg)
        Assert.Matches("(?m)^X-Priority: 1", msg)
        Assert.Contains("filename=report.txt", msg)
        Assert.Contains(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("attached text")), msg)
        Assert.Matches("(?im)^Content-ID: <logo1>", msg)
    End Sub

    <Fact>
    Public Sub BadAddressComesBackAsError()
        ' A bad recipient comes back as text starting "ERROR : ", spaces included, and is not
        ' raised as an error.
        Assert.StartsWith("ERROR : ", Configured().SendMail("s", False, "b", "", "", "not an address", "", "", 0, "", ""))
    End Sub
End Class
