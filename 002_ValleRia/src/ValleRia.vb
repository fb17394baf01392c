' Wraps iTextSharp PDF operations in a COM-visible class: whole-file methods that blank-copy,
' merge, trim or encrypt PDFs, a stamping session that writes text and filled circles onto an
' existing PDF, and an incremental merger. OpenPdf and the whole-file methods raise error 100
' unless InitMe was first called with "INITOK". The stamping session shares PR, PS, PCB and Alg
' across calls and needs the order OpenPdf, StartPage, SetFont and SetAlign, AddText or AddCircle,
' ClosePage, ClosePdf. The incremental merger keeps MergeDoc and MergeWriter open between calls
' until a call passes both arguments empty.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO
<ComClass("0ba91776-03bb-4f24-960a-8c8ce739cd94", "2fd9d81d-7899-4e0e-907c-46dfebafc069", "f4a33d9f-0c42-44ae-9ca8-7e58b2fef3df")> _
Public Class ValleRia
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "0ba91776-03bb-4f24-960a-8c8ce739cd94"
    Public Const InterfaceId As String = "2fd9d81d-7899-4e0e-907c-46dfebafc069"
    Public Const EventsId As String = "f4a33d9f-0c42-44ae-9ca8-7e58b2fef3df"
#End Region
    ''' <summary>
    ''' State held between MergeMultiplePDFs calls; set by a call with a destination path and
    ''' released by the closing call.
    ''' </summary>
    Private MergeDoc As Document
    Private MergeWriter As PdfCopy
    ''' <summary>
    ''' Stamping session state: OpenPdf sets PR and PS, StartPage sets PCB, and ClosePdf closes PS
    ''' then PR.
    ''' </summary>
    Private PR As PdfReader, PS As PdfStamper, PCB As PdfContentByte
    ''' <summary>
    ''' Alignment handed to ShowTextAligned; until SetAlign is called it stays 0, which is iText's
    ''' left alignment.
    ''' </summary>
    Private Alg As Integer
    Private vInitMe As String
    Public Sub InitMe(ByVal vNewVal As String)
        vInitMe = vNewVal
    End Sub

    'for edit pdf file
    Public Sub OpenPdf(ByVal sFile As String, ByVal dFile As String)
        ' The same guard opens every whole-file method, so InitMe must run before any of them.
        If vInitMe <> "INITOK" Then
            Err.Raise(100, , "Initialization Failed.")
            Exit Sub
        End If
        Dim Reader As New PdfReader(sFile)
        ' FileMode.Create overwrites an existing dFile; the stamped output is completed only when
        ' ClosePdf closes the stamper.
        Dim Stamper As New PdfStamper(Reader, New FileStream(dFile, FileMode.Create))
        PR = Reader
        PS = Stamper
    End Sub
    Public Sub CopyBlankPDF(ByVal sFile As String, ByVal dFile As String)
        Dim document As Document
        Dim page As Integer, n As Integer
        Dim reader As PdfReader, writer As PdfWriter
        If vInitMe <> "INITOK" Then
            Err.Raise(100, , "Initialization Failed.")
            Exit Sub
        End If
        document = New Document
        ' FileMode.CreateNew throws an IOException if dFile already exists, so the caller must
        ' remove old output first.
        writer = PdfWriter.GetInstance(document, New FileStream(dFile, FileMode.CreateNew))
        document.Open()
        reader = New PdfReader(sFile)
        n = reader.NumberOfPages
        For page = 1 To n
            ' SetPageSize affects the page started by the next NewPage, so it must come first;
            ' each page gets an empty chunk and no source content.
            document.SetPageSize(reader.GetPageSizeWithRotation(page))
            document.NewPage()
            document.Add(New Chunk(""))
        Next
        reader.Close()
        document.Close()
        writer.Close()

    End Sub
    Public Sub MergePDF(ByVal sFile1 As String, ByVal sFile2 As String, ByVal dFile As String)
        Dim cb As PdfContentByte
        Dim document As Document
        Dim page As Integer, n As Integer
        Dim reader As PdfReader
        Dim writer As PdfWriter
        Dim pageImport As PdfImportedPage
        Dim rotation As Integer

        If vInitMe <> "INITOK" Then
            Err.Raise(100, , "Initialization Failed.")
            Exit Sub
        End If

        document = New Document
        writer = PdfWriter.GetInstance(document, New FileStream(dFile, FileMode.CreateNew))
        document.Open()

        ' DirectContent lets each imported page be placed with an explicit transform instead of
        ' flowing through the document.
        cb = writer.DirectContent
        reader = New PdfReader(sFile1)
        n = reader.NumberOfPages
        For page = 1 To n
            document.SetPageSize(reader.GetPageSizeWithRotation(page))
            document.NewPage()
            pageImport = writer.GetImportedPage(reader, page)
            rotation = reader.GetPageRotation(page)
            ' For a 612x792 page with rotation 90, the rotated size is 792x612, so h is 612 and
            ' the matrix maps (x, y) to (y, 612 - x), fitting the page into the 792-wide landscape
            ' box.
            If rotation = 90 Or rotation = 270 Then
                cb.AddTemplate(pageImport, 0, -1, 1, 0, 0, reader.GetPageSizeWithRotation(page).Height)
            Else
                cb.AddTemplate(pageImport, 1, 0, 0, 1, 0, 0)
            End If
        Next
        reader.Close()
        ' Pages of the second file follow those of the first in the same output, with the same
        ' per-page placement.
        reader = New PdfReader(sFile2)
        n = reader.NumberOfPages
        For page = 1 To n
            document.SetPageSize(reader.GetPageSizeWithRotation(page))
            document.NewPage()
            pageImport = writer.GetImportedPage(reader, page)
            rotation = reader.GetPageRotation(page)
            If rotation = 90 Or rotation = 270 Then
                cb.AddTemplate(pageImport, 0, -1, 1, 0, 0, reader.GetPageSizeWithRotation(page).Height)
            Else
                cb.AddTemplate(pageImport, 1, 0, 0, 1, 0, 0)
            End If
        Next
        reader.Close()
        document.Close()
        writer.Close()

    End Sub

    Public Sub DeletePages(ByVal sFile As String, ByVal dFile As String, ByVal Pages As String)
        Dim cb As PdfContentByte
        Dim document As Document
        Dim page As Integer, n As Integer
        Dim reader As PdfReader
        Dim writer As PdfWriter
        Dim pageImport As PdfImportedPage
        Dim rotation As Integer

        If vInitMe <> "INITOK" Then
            Err.Raise(100, , "Initialization Failed.")
            Exit Sub
        End If

        document = New Document
        writer = PdfWriter.GetInstance(document, New FileStream(dFile, FileMode.CreateNew))
        document.Open()

        cb = writer.DirectContent
        reader = New PdfReader(sFile)
        n = reader.NumberOfPages
        For page = 1 To n
            ' Pages is wrapped in commas so that only whole numbers match: with "2,5" page 2 finds
            ' ",2," and is dropped, while page 12 finds no ",12," and is kept; entries must hold
            ' no spaces.
            If InStr("," & Pages & ",", "," & page & ",") <= 0 Then
                document.SetPageSize(reader.GetPageSizeWithRotation(page))
                document.NewPage()
                pageImport = writer.GetImportedPage(reader, page)
                rotation = reader.GetPageRotation(page)
                If rotation = 90 Or rotation = 270 Then
                    cb.AddTemplate(pageImport, 0, -1, 1, 0, 0, reader.GetPageSizeWithRotation(page).Height)
                Else
                    cb.AddTemplate(pageImport, 1, 0, 0, 1, 0, 0)
                End If
            End If
        Next
        reader.Close()
        document.Close()
        writer.Close()
    End Sub
    Public Sub StartPage(ByVal Pg As Integer)
        ' Pg is 1-based, and the over content draws above the page's existing content; BeginText
        ' opens the text block that AddText writes into.
        PCB = PS.GetOverContent(Pg)
        PCB.BeginText()
    End Sub
    Public Sub SetFont(ByVal fnt As String, ByVal fnts As Single)
        Dim bf As BaseFont
        ' A font must be set through this call before AddText shows any text.
        bf = BaseFont.CreateFont(fnt, System.Text.Encoding.ASCII.EncodingName, BaseFont.NOT_EMBEDDED)
        PCB.SetFontAndSize(bf, fnts)
    End Sub
    Public Sub SetAlign(ByVal TxtAlg As Integer)
        Alg = TxtAlg
    End Sub
    Public Sub AddText(ByVal X As Single, ByVal Y As Single, ByVal Txt As String)
        ' X and Y are in PDF points from the lower-left corner, and Alg decides whether the point
        ' is the left end, centre or right end of the text.
        PCB.ShowTextAligned(Alg, Txt, X, Y, 0)
    End Sub
    Public Sub AddCircle(ByVal x As Single, ByVal y As Single, ByVal r As Single)
        ' Path drawing is not allowed inside a text block, so the block is closed, the black
        ' circle filled and stroked, and a new text block opened for later AddText calls.
        PCB.EndText()
        PCB.SetColorStroke(BaseColor.BLACK)
        PCB.SetColorFill(BaseColor.BLACK)
        PCB.Circle(x, y, r)
        PCB.FillStroke()
        PCB.BeginText()
    End Sub
    Public Sub ClosePage()
        ' Ends the text block opened by StartPage or the last AddCircle; StartPage can then begin
        ' another page.
        PCB.EndText()
    End Sub
    Public Sub ClosePdf()
        ' The stamper is closed first so the output is written while the reader is still open.
        PS.Close()
        PR.Close()
    End Sub

    'for encrypt pdf file
    Public Sub CopyPdfFile(ByVal SrcFilePath As String, _
                           ByVal SrcFilePass As String, _
                           ByVal DestFilePath As String, _
                           ByVal DestFilePass As String, _
                           ByVal DestFilePassA As String, _
                           ByVal DestFilePrintFlag As Boolean)
        If vInitMe <> "INITOK" Then
            Err.Raise(100, , "Initialization Failed.")
            Exit Sub
        End If

        ' The source password is passed as UTF-8 bytes so that an encrypted source can be opened.
        Dim pdfRd As PdfReader = New PdfReader(SrcFilePath, System.Text.Encoding.UTF8.GetBytes(SrcFilePass))
        Dim pdfSt As PdfStamper = New PdfStamper(pdfRd, New FileStream(DestFilePath, FileMode.Create))
        ' Build Encryption 
        pdfSt.SetEncryption(PdfWriter.ENCRYPTION_AES_128, DestFilePass, DestFilePassA, IIf(DestFilePrintFlag, PdfWriter.ALLOW_DEGRADED_PRINTING, 1))
        ' Closing the stamper writes the AES-128 copy with DestFilePass as the user password and
        ' DestFilePassA as the owner password; with DestFilePrintFlag true, degraded printing is
        ' allowed.
        pdfSt.Close()
        pdfRd.Close()
    End Sub
    'for merging multiple pdfs
    Public Sub MergeMultiplePDFs(ByVal dFile As String, ByVal sFile As String)
        Dim n As Integer, page As Integer
        Dim reader As PdfReader
        Dim pageImport As PdfImportedPage
        If vInitMe <> "INITOK" Then
            Err.Raise(100, , "Initialization Failed.")
            Exit Sub
        End If

        ' A non-empty dFile starts a new merged output, and any later call adds its source pages
        ' to it.
        If dFile <> "" Then
            MergeDoc = New Document
            MergeWriter = New PdfCopy(MergeDoc, New FileStream(dFile, FileMode.CreateNew))
            MergeDoc.Open()
        End If
        If sFile <> "" Then
            reader = New PdfReader(sFile)
            n = reader.NumberOfPages
            For page = 1 To n
                ' Copy pages from reader to writer-with-content
                pageImport = MergeWriter.GetImportedPage(reader, page)
                ' PdfCopy copies each page as it stands, so no size or rotation handling is needed
                ' here.
                MergeWriter.AddPage(pageImport)
            Next
            reader.Close()
        End If
        ' Passing both arguments empty finishes the merged file and clears the state for the next
        ' merge.
        If dFile = "" And sFile = "" Then
            MergeDoc.Close()
            MergeWriter.Close()
            MergeDoc = Nothing
            MergeWriter = Nothing
        End If
    End Sub

End Class
