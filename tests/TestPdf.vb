Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf

' Makes the PDFs the tests read: one page per width, 800 high, each page showing "Page n".
' A width below zero makes that page turned a quarter (/Rotate 90).
Public Module TestPdf
    Public Function Make(ByVal file As String, ByVal ParamArray widths() As Integer) As String
        Dim doc As New Document()
        Dim writer As PdfWriter = PdfWriter.GetInstance(doc, New FileStream(file, FileMode.Create))
        For i As Integer = 0 To widths.Length - 1
            Dim size As New Rectangle(Math.Abs(widths(i)), 800)
            doc.SetPageSize(If(widths(i) < 0, size.Rotate(), size))
            If i = 0 Then doc.Open() Else doc.NewPage()
            doc.Add(New Paragraph("Page " & (i + 1)))
        Next
        doc.Close()
        Return file
    End Function

    ' Page widths as the reader sees them, rotation included.
    Public Function Widths(ByVal file As String, Optional ByVal password As String = Nothing) As Integer()
        Dim r As New PdfReader(file, If(password Is Nothing, Nothing, System.Text.Encoding.UTF8.GetBytes(password)))
        Dim w(r.NumberOfPages - 1) As Integer
        For i As Integer = 1 To r.NumberOfPages
            w(i - 1) = CInt(r.GetPageSizeWithRotation(i).Width)
        Next
        r.Close()
        Return w
    End Function

    Public Function Text(ByVal file As String, ByVal page As Integer) As String
        Dim r As New PdfReader(file)
        Dim s As String = System.Text.Encoding.ASCII.GetString(r.GetPageContent(page))
        r.Close()
        Return s
    End Function
End Module

' A new folder for each test, for the PDFs it makes and reads.
Public MustInherit Class PdfTest
    Protected ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "pdf-" & Guid.NewGuid().ToString("N"))).FullName

    Protected Function F(ByVal name As String) As String
        Return Path.Combine(Dir, name)
    End Function
End Class
