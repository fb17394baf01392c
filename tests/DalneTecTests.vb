Imports System.IO
Imports System.Text.RegularExpressions
Imports iTextSharp.text.pdf
Imports Xunit

Public Class DalneTecTests
    Inherits PdfTest

    ''' <summary>
    ''' The PFX path and password come from the environment. The store certificate is found by the
    ''' TEST_CERT_NAME and TEST_CERT_SERIAL variables instead.
    ''' </summary>
    Private ReadOnly Pfx As String = Environment.GetEnvironmentVariable("TEST_PFX")
    Private ReadOnly PfxPass As String = Environment.GetEnvironmentVariable("TEST_PFX_PASS")

    ''' <summary>
    ''' Only this init string unlocks the jobs. Any other makes each of them answer "Error:Invalid
    ''' Call".
    ''' </summary>
    Private Function Ready() As DalneTec.ClsMain
        Dim d As New DalneTec.ClsMain()
        d.InitData("DARETOCRACKME!")
        Return d
    End Function

    ''' <summary>
    ''' Both ways of choosing a certificate must return "OK" before signing can work.
    ''' </summary>
    Private Function WithCert(ByVal fromStore As Boolean) As DalneTec.ClsMain
        Dim d As DalneTec.ClsMain = Ready()
        If fromStore Then
            Assert.Equal("OK", d.SelectStoreCert(Environment.GetEnvironmentVariable("TEST_CERT_NAME"), Environment.GetEnvironmentVariable("TEST_CERT_SERIAL")))
        Else
            Assert.Equal("OK", d.SelectPfxCert(Pfx, PfxPass))
        End If
        Return d
    End Function

    ''' <summary>
    ''' The check must come before any file is written, because the shared output o.pdf must not
    ''' exist after all seven refused calls.
    ''' </summary>
    <Fact>
    Public Sub EveryJobRefusesAWrongInitString()
        Dim a As String = TestPdf.Make(F("a.pdf"), 300)
        Dim d As New DalneTec.ClsMain()
        d.InitData("WRONG")
        For Each job As Func(Of String) In New Func(Of String)() {
                Function() d.SelectPfxCert(Pfx, PfxPass), Function() d.SelectStoreCert("x", "1"),
                Function() d.InsertPageNos(a, F("o.pdf")), Function() d.SetPassword(a, F("o.pdf"), "p", "", True),
                Function() d.SignDocument("S", a, "", F("o.pdf"), "", "", 1), Function() d.MergeMultiplePDFs(F("o.pdf"), a),
                Function() d.MergeAndSignPDFs(a, a, F("o.pdf"), True, "", "", True, 0)}
            Assert.Equal("Error:Invalid Call", job())
        Next
        Assert.False(File.Exists(F("o.pdf")))
    End Sub

    ''' <summary>
    ''' A PFX with a bad password gives some "Error:" text. A store serial that matches nothing
    ''' gives "Error:No Certificate". Signing still fails afterwards, so a failed selection must not
    ''' leave any certificate chosen.
    ''' </summary>
    <Fact>
    Public Sub CertificateSelectionAndItsErrors()
        Dim d As DalneTec.ClsMain = Ready()
        Assert.Equal("Error:No Certificate", d.SignDocument("S", TestPdf.Make(F("a.pdf"), 300), "", F("s.pdf"), "", "", 1))
        Assert.StartsWith("Error:", d.SelectPfxCert(Pfx, "wrong"))
        Assert.Equal("Error:No Certificate", d.SelectStoreCert(Environment.GetEnvironmentVariable("TEST_CERT_NAME"), "0123"))
        Assert.Equal("Error:No Certificate", d.SignDocument("S", F("a.pdf"), "", F("s.pdf"), "", "", 1))
    End Sub

    ''' <summary>
    ''' The PFX certificate signs page 2 and the store certificate signs page 1. The first entry of
    ''' GetFieldPositions is the page of the field, and Verify checks the signed digest. Reason and
    ''' Location must come through unchanged.
    ''' </summary>
    <Theory>
    <InlineData(False, 2)>
    <InlineData(True, 1)>
    Public Sub SignDocumentMakesAValidSignatureOnTheAskedPage(ByVal fromStore As Boolean, ByVal page As Integer)
        Dim a As String = TestPdf.Make(F("a.pdf"), 300, 400, 500)
        Assert.Equal("OK", WithCert(fromStore).SignDocument("Approval", a, "", F("s.pdf"), "Approved", "Office", page))
        Dim af As AcroFields = New PdfReader(F("s.pdf")).AcroFields
        Assert.Equal(page, CInt(af.GetFieldPositions("Approval")(0)))
        Dim pk As PdfPkcs7 = af.VerifySignature("Approval")
        Assert.True(pk.Verify())
        Assert.Equal("Approved", pk.Reason)
        Assert.Equal("Office", pk.Location)
    End Sub

    ''' <summary>
    ''' The number text is checked as raw content-stream operators. The regex counts lines that are
    ''' exactly "BI", that is, inline images. After SetNewOptions(True, 1), page 1 holds one such
    ''' image and page 3 holds two.
    ''' </summary>
    <Fact>
    Public Sub InsertPageNosStampsNumbersAndPartBBoxes()
        Dim a As String = TestPdf.Make(F("a.pdf"), 600, 600, 600)
        Dim d As DalneTec.ClsMain = Ready()
        Assert.Equal("OK", d.InsertPageNos(a, F("n.pdf"), 1))
        Assert.Contains("(Page 2 of)Tj", TestPdf.Text(F("n.pdf"), 2))
        Assert.Contains("( 3)Tj", TestPdf.Text(F("n.pdf"), 2))
        Assert.Single(Regex.Matches(TestPdf.Text(F("n.pdf"), 2), "(?m)^BI$"))
        d.SetNewOptions(True, 1)
        Assert.Equal("OK", d.InsertPageNos(a, F("n2.pdf"), 1))
        Assert.Single(Regex.Matches(TestPdf.Text(F("n2.pdf"), 1), "(?m)^BI$"))
        Assert.Equal(2, Regex.Matches(TestPdf.Text(F("n2.pdf"), 3), "(?m)^BI$").Count)
    End Sub

    ''' <summary>
    ''' Opening the copy without the password throws. With "secret" both page widths read back
    ''' unchanged.
    ''' </summary>
    <Fact>
    Public Sub SetPasswordProtectsTheCopy()
        Assert.Equal("OK", Ready().SetPassword(TestPdf.Make(F("a.pdf"), 300, 400), F("e.pdf"), "secret", "", True))
        Assert.ThrowsAny(Of Exception)(Function() New PdfReader(F("e.pdf")))
        Assert.Equal(New Integer() {300, 400}, TestPdf.Widths(F("e.pdf"), "secret"))
    End Sub

    ''' <summary>
    ''' The intermediate and final files take the output's base name plus the suffixes _P, _P_E,
    ''' _P_E_S0 and _P_E_S, with an upper-case .PDF. They sit in the output folder. The last one
    ''' holds all three pages and two valid signatures, MyDigSign1 and MyDigSign2.
    ''' </summary>
    <Fact>
    Public Sub MergeAndSignNumbersProtectsAndSignsTwice()
        Dim ret As String = WithCert(False).MergeAndSignPDFs(TestPdf.Make(F("a.pdf"), 300, 400), TestPdf.Make(F("b.pdf"), 500), F("m.pdf"), True, "secret", "", True, 3)
        Assert.Equal("OK", ret)
        For Each name As String In New String() {"m_P.PDF", "m_P_E.PDF", "m_P_E_S0.PDF", "m_P_E_S.PDF"}
            Assert.True(File.Exists(F(name)), name)
        Next
        Assert.Equal(New Integer() {300, 400, 500}, TestPdf.Widths(F("m_P_E_S.PDF"), "secret"))
        Dim af As AcroFields = New PdfReader(F("m_P_E_S.PDF"), System.Text.Encoding.UTF8.GetBytes("secret")).AcroFields
        Assert.Equal(2, af.GetSignatureNames().Count)
        Assert.True(af.VerifySignature("MyDigSign1").Verify())
        Assert.True(af.VerifySignature("MyDigSign2").Verify())
    End Sub

    ''' <summary>
    ''' MergeMultiplePDFs works as a sequence of calls. An output name with no input starts the
    ''' merge, each input with an empty output appends its pages, and two empty arguments finish.
    ''' The result is read without a password.
    ''' </summary>
    <Fact>
    Public Sub MergeMultipleAddsEachFileInTurn()
        Dim d As DalneTec.ClsMain = Ready()
        Assert.Equal("OK", d.MergeMultiplePDFs(F("mm.pdf"), ""))
        Assert.Equal("OK", d.MergeMultiplePDFs("", TestPdf.Make(F("a.pdf"), 300)))
        Assert.Equal("OK", d.MergeMultiplePDFs("", TestPdf.Make(F("b.pdf"), 400, 500)))
        Assert.Equal("OK", d.MergeMultiplePDFs("", ""))
        Assert.Equal(New Integer() {300, 400, 500}, TestPdf.Widths(F("mm.pdf")))
    End Sub
End Class
