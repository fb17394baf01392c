Imports System.IO
Imports Xunit

Public Class ValleRiaTests
    Inherits PdfTest

    ''' <summary>
    ''' Every job needs InitMe with this string first.
    ''' </summary>
    Private Function Ready() As ValleRia.ValleRia
        Dim v As New ValleRia.ValleRia()
        v.InitMe("INITOK")
        Return v
    End Function

    ''' <summary>
    ''' Refused jobs raise an error numbered 100 instead of returning text. The Catch also takes the
    ''' exception from Assert.Fail, so a job that raises nothing fails the test only because its
    ''' Err.Number differs from 100.
    ''' </summary>
    <Fact>
    Public Sub EveryJobRaisesError100BeforeInitMe()
        Dim a As String = TestPdf.Make(F("a.pdf"), 300)
        Dim v As New ValleRia.ValleRia()
        v.InitMe("WRONG")
        For Each job As Action In New Action() {
                Sub() v.OpenPdf(a, F("o.pdf")), Sub() v.CopyBlankPDF(a, F("o.pdf")), Sub() v.MergePDF(a, a, F("o.pdf")),
                Sub() v.DeletePages(a, F("o.pdf"), "1"), Sub() v.CopyPdfFile(a, "", F("o.pdf"), "p", "", True),
                Sub() v.MergeMultiplePDFs(F("o.pdf"), a)}
            Try
                job()
                Assert.Fail("no error raised")
            Catch ex As Exception
                Assert.Equal(100, Err.Number)
            End Try
        Next
        Assert.False(File.Exists(F("o.pdf")))
    End Sub

    ''' <summary>
    ''' The stamping calls run in this order: open, start a page, set font and alignment, add items,
    ''' close the page, close the PDF. Only page 2 may change, so the content of pages 1 and 3 must
    ''' match the source byte for byte. "\bB\s" finds the fill-and-stroke operator of the circle.
    ''' </summary>
    <Fact>
    Public Sub StampsTextAndDotOnOnePage()
        Dim a As String = TestPdf.Make(F("a.pdf"), 300, 400, 500)
        Dim v As ValleRia.ValleRia = Ready()
        v.OpenPdf(a, F("s.pdf"))
        v.StartPage(2)
        v.SetFont("Helvetica", 12)
        v.SetAlign(1)
        v.AddText(100, 700, "Stamped text")
        v.AddCircle(50, 50, 3)
        v.ClosePage()
        v.ClosePdf()
        Dim page2 As String = TestPdf.Text(F("s.pdf"), 2)
        Assert.Contains("(Stamped text)Tj", page2)
        Assert.Matches("\bB\s", page2)
        Assert.Equal(TestPdf.Text(a, 1), TestPdf.Text(F("s.pdf"), 1))
        Assert.Equal(TestPdf.Text(a, 3), TestPdf.Text(F("s.pdf"), 3))
    End Sub

    ''' <summary>
    ''' The copy keeps the page count and each size but none of the content, so "Page" must not
    ''' appear.
    ''' </summary>
    <Fact>
    Public Sub CopyBlankKeepsPageCountAndSizes()
        Ready().CopyBlankPDF(TestPdf.Make(F("a.pdf"), 300, 400), F("b.pdf"))
        Assert.Equal(New Integer() {300, 400}, TestPdf.Widths(F("b.pdf")))
        Assert.DoesNotContain("Page", TestPdf.Text(F("b.pdf"), 1))
    End Sub

    ''' <summary>
    ''' The -600 page is turned a quarter, so it reads 800 wide. In the merged file that turn sits
    ''' in the page content as the matrix 0 -1 1 0 0 600, which maps (x, y) to (y, 600 - x).
    ''' </summary>
    <Fact>
    Public Sub MergeTakesAllPagesOfBothInOrder()
        Ready().MergePDF(TestPdf.Make(F("a.pdf"), 300, 400), TestPdf.Make(F("b.pdf"), 500, -600), F("m.pdf"))
        Assert.Equal(New Integer() {300, 400, 500, 800}, TestPdf.Widths(F("m.pdf")))
        Assert.Contains("0 -1 1 0 0 600 cm", TestPdf.Text(F("m.pdf"), 4))
    End Sub

    ''' <summary>
    ''' The page list is comma-separated and counts from 1. Pages 2 and 4 of five go, and 1, 3 and 5
    ''' stay in order.
    ''' </summary>
    <Fact>
    Public Sub DeletePagesKeepsTheOthersInOrder()
        Ready().DeletePages(TestPdf.Make(F("a.pdf"), 100, 200, 300, 400, 500), F("d.pdf"), "2,4")
        Assert.Equal(New Integer() {100, 300, 500}, TestPdf.Widths(F("d.pdf")))
    End Sub

    ''' <summary>
    ''' The empty second argument and the owner password still give an AES-128 copy. Opened with the
    ''' user password "secret", the copy grants less than full permissions.
    ''' </summary>
    <Fact>
    Public Sub CopyPdfFileOpensOnlyWithThePassword()
        Ready().CopyPdfFile(TestPdf.Make(F("a.pdf"), 300, 400), "", F("e.pdf"), "secret", "", True)
        Assert.ThrowsAny(Of Exception)(Function() New iTextSharp.text.pdf.PdfReader(F("e.pdf")))
        Assert.Equal(New Integer() {300, 400}, TestPdf.Widths(F("e.pdf"), "secret"))
        Dim r As New iTextSharp.text.pdf.PdfReader(F("e.pdf"), System.Text.Encoding.UTF8.GetBytes("secret"))
        Assert.Equal(iTextSharp.text.pdf.PdfWriter.ENCRYPTION_AES_128, r.GetCryptoMode())
        Assert.False(r.IsOpenedWithFullPermissions)
        r.Close()
    End Sub

    ''' <summary>
    ''' The start, append and finish calls follow the same sequence as in the DalneTec test. Here
    ''' they return nothing, and the check is made on the result file alone.
    ''' </summary>
    <Fact>
    Public Sub MergeMultipleAddsEachFileInTurn()
        Dim v As ValleRia.ValleRia = Ready()
        v.MergeMultiplePDFs(F("mm.pdf"), "")
        v.MergeMultiplePDFs("", TestPdf.Make(F("a.pdf"), 300))
        v.MergeMultiplePDFs("", TestPdf.Make(F("b.pdf"), 400, 500))
        v.MergeMultiplePDFs("", "")
        Assert.Equal(New Integer() {300, 400, 500}, TestPdf.Widths(F("mm.pdf")))
    End Sub
End Class
