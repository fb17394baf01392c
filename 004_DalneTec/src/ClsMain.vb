Imports System
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.Crypto

''' <summary>
''' Exposes to COM a PDF toolkit that merges files, stamps page numbers, encrypts, and adds visible
''' digital signatures through iTextSharp. InitData must run first: every public method except
''' InitData, GetMyDllVersion and SetNewOptions returns "Error:Invalid Call" until InitData has
''' stored the expected key string. SelectPfxCert or SelectStoreCert chooses a signing certificate
''' by filling the shared key, chain and CertType fields that SignDocument reads. MergeAndSignPDFs
''' chains the other steps, and each step writes a new file whose name gains a suffix.
''' MergeMultiplePDFs keeps its open document in fields across calls, and failures come back as
''' returned strings rather than exceptions.
''' </summary>
<ComClass("cb626bd3-49bb-431d-afc8-5fbe98a565d5", "5f127619-9365-431c-8a34-f2bc803e2da2", "e05323bb-1fdf-4cf8-ae75-e91a4045fdcd")> _
Public Class ClsMain

    ''' <summary>
    ''' These must match the GUIDs in the ComClass attribute, which fix the class, interface and
    ''' events identity seen by COM clients.
    ''' </summary>
    Public Const ClassId As String = "cb626bd3-49bb-431d-afc8-5fbe98a565d5"
    Public Const InterfaceId As String = "5f127619-9365-431c-8a34-f2bc803e2da2"
    Public Const EventsId As String = "e05323bb-1fdf-4cf8-ae75-e91a4045fdcd"

    Dim LicInf As String = ""
    ''' <summary>
    ''' 0 means no certificate is selected, 1 means a Windows store certificate held in card2, and 2
    ''' means a key and chain loaded from a PFX file; SignDocument refuses to sign while it is 0.
    ''' </summary>
    Dim CertType As Integer
    ''' <summary>
    ''' Only SelectPfxCert sets this; the store path signs through card2 instead.
    ''' </summary>
    Dim pvtkey As AsymmetricKeyParameter
    ''' <summary>
    ''' Holds the full PFX chain, or for a store certificate only its end certificate in
    ''' BouncyCastle form.
    ''' </summary>
    Dim certchain() As Org.BouncyCastle.X509.X509Certificate
    Dim card2 As X509Certificate2

    ''' <summary>
    ''' Stays open between calls to MergeMultiplePDFs until a call with both paths empty closes it.
    ''' </summary>
    Dim MergeDoc As iTextSharp.text.Document
    Dim MergeWriter As PdfCopy

    ''' <summary>
    ''' When True, InsertPageNos also covers a second footer area on pages after those of the first
    ''' merged file.
    ''' </summary>
    Dim FlagPageNoForNewPartB As Boolean = False
    ''' <summary>
    ''' Chooses the page and certification level of the two signatures that MergeAndSignPDFs adds
    ''' when FlagSignOnFile is 3; see the trace there.
    ''' </summary>
    Dim FlagSigCertLevel1OnFile As Integer = 1

    ''' <summary>
    ''' Resets CertType, so signing is refused until a certificate is selected again; the key and
    ''' chain fields themselves are left as they were.
    ''' </summary>
    Public Sub InitData(ByVal InitInf As String)
        LicInf = InitInf
        CertType = 0
        FlagPageNoForNewPartB = False
        FlagSigCertLevel1OnFile = 1
    End Sub

    Public Function GetMyDllVersion() As Integer
        Return 1
    End Function

    Public Sub SetNewOptions(ByVal vFlagPageNoForNewPartB As Boolean, ByVal vFlagSigCertLevel1OnFile As Integer)
        FlagPageNoForNewPartB = vFlagPageNoForNewPartB
        FlagSigCertLevel1OnFile = vFlagSigCertLevel1OnFile
    End Sub

    Public Function SelectPfxCert(ByVal VarPfxFile As String, ByVal VarPfxPass As String) As String
        If LicInf <> "DARETOCRACKME!" Then Return "Error:Invalid Call"

        Try
            ' Clearing state first means any failure below leaves CertType at 0, so SignDocument
            ' refuses rather than using an earlier certificate.
            CertType = 0
            pvtkey = Nothing
            ReDim certchain(0)
            card2 = Nothing

            Dim store1 As Pkcs12Store = New Pkcs12StoreBuilder().Build()
            store1.Load(New FileStream(VarPfxFile, FileMode.Open, FileAccess.Read), CType(VarPfxPass, Char()))
            Dim ee As System.Collections.IEnumerator = store1.Aliases.GetEnumerator()
            Dim primary_alias As String = ""

            ' Takes the first alias that holds a private key; if none does, the loop ends on the
            ' last alias.
            While ee.MoveNext()
                primary_alias = CStr(ee.Current)
                If store1.IsKeyEntry(primary_alias) Then Exit While
            End While

            pvtkey = store1.GetKey(primary_alias).Key
            Dim found_certificate_chain() As X509CertificateEntry = store1.GetCertificateChain(primary_alias)
            ' The chain is copied into BouncyCastle certificates, the form iTextSharp's SetCrypto
            ' takes.
            ReDim certchain(found_certificate_chain.Length - 1)

            For i As Integer = 0 To found_certificate_chain.Length - 1
                certchain(i) = found_certificate_chain(i).Certificate
            Next

            CertType = 2

        Catch ex As Exception
            Return "Error:" & ex.Message
        End Try

        Return "OK"
    End Function

    Public Function SelectStoreCert(ByVal VarNM As String, ByVal VarSN As String) As String
        If LicInf <> "DARETOCRACKME!" Then Return "Error:Invalid Call"

        Try
            CertType = 0
            pvtkey = Nothing
            ReDim certchain(0)
            card2 = Nothing

            Dim tempcert As X509Certificate2
            Dim store2 As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store2.Open(OpenFlags.ReadOnly)
            ' Matches the subject's simple name and the serial number string, both
            ' case-insensitively, in the current user's personal store; the first match wins.
            For Each tempcert In store2.Certificates
                If UCase(tempcert.GetNameInfo(X509NameType.SimpleName, False)) = UCase(VarNM) And UCase(tempcert.GetSerialNumberString()) = UCase(VarSN) Then
                    card2 = tempcert
                    Exit For
                End If
            Next
            store2.Close()
            store2 = Nothing
            tempcert = Nothing

            If card2 Is Nothing Then Return "Error:No Certificate"

            ' Only the end certificate goes into the chain; card2 keeps the Windows object that
            ' SignMsg signs with.
            Dim certparser As New X509CertificateParser
            certchain(0) = certparser.ReadCertificate(card2.RawData)
            CertType = 1

        Catch ex As Exception
            Return "Error:" & ex.Message
        End Try

        Return "OK"
    End Function


    Public Function MergeAndSignPDFs(ByVal sFile1 As String, ByVal sFile2 As String, ByVal dFile As String, ByVal FlagMergePgNo As Boolean, ByVal DestFilePass As String, ByVal DestFilePassA As String, ByVal DestFilePrintFlag As Boolean, ByVal FlagSignOnFile As Integer) As String
        If LicInf <> "DARETOCRACKME!" Then Return "Error:Invalid Call"

        Dim cb As PdfContentByte
        Try
            Dim doc As New iTextSharp.text.Document
            ' FileMode.CreateNew makes the call return an error string if the destination already
            ' exists.
            Dim writer As PdfWriter = PdfWriter.GetInstance(doc, New FileStream(dFile, FileMode.CreateNew))
            Dim reader As PdfReader
            doc.Open()
            cb = writer.DirectContent

            Dim i As Integer
            Dim page As PdfImportedPage
            Dim rotation As Integer

            Dim NoOfPagesFile1 As Integer = 0

            ' Pass 1 reads sFile1 and records its page count, which later places page-number marks
            ' and signatures; an empty path skips its pass, and for sFile1 that leaves the count
            ' at 0.
            For k As Integer = 1 To 2
                If IIf(k = 1, sFile1, sFile2) <> "" Then
                    If k = 1 Then
                        reader = New PdfReader(sFile1)
                        NoOfPagesFile1 = reader.NumberOfPages
                    Else
                        reader = New PdfReader(sFile2)
                    End If
                    For i = 1 To reader.NumberOfPages
                        ' Each output page takes the source page's size after rotation, so at 90
                        ' or 270 degrees the width and height are swapped.
                        doc.SetPageSize(reader.GetPageSizeWithRotation(i))
                        doc.NewPage()
                        page = writer.GetImportedPage(reader, i)
                        rotation = reader.GetPageRotation(i)
                        If rotation = 90 Or rotation = 270 Then
                            ' The matrix (0,-1,1,0) with a vertical offset equal to the rotated
                            ' height turns the content a quarter turn: a source point (x,y) lands
                            ' at (y, height−x), inside the swapped page box.
                            cb.AddTemplate(page, 0, -1, 1, 0, 0, reader.GetPageSizeWithRotation(i).Height)
                        Else
                            cb.AddTemplate(page, 1, 0, 0, 1, 0, 0)
                        End If
                    Next
                    reader.Close()
                End If
            Next

            doc.Close()
            writer.Close()

            If FlagMergePgNo Then
                'InsertPageNos
                Dim MyResultInner As String = ""
                ' Left(..., Len-4) drops a four-character extension, so C:\out.pdf becomes
                ' C:\out_P.PDF; later steps work on that file and add their own suffix, giving for
                ' example C:\out_P_E.PDF.
                MyResultInner = InsertPageNos(dFile, Left(dFile, Len(dFile) - 4) & "_P.PDF", NoOfPagesFile1)
                If MyResultInner <> "OK" Then Return "InsertPageNos:" & MyResultInner
                dFile = Left(dFile, Len(dFile) - 4) & "_P.PDF"
            End If

            If DestFilePass <> "" Then
                'Set Password
                Dim MyResultInner As String = ""
                MyResultInner = SetPassword(dFile, Left(dFile, Len(dFile) - 4) & "_E.PDF", DestFilePass, DestFilePassA, DestFilePrintFlag)
                If MyResultInner <> "OK" Then Return "SetPassword:" & MyResultInner
                dFile = Left(dFile, Len(dFile) - 4) & "_E.PDF"
            End If

            ' DestFilePass is passed as the reader password because SetPassword may just have
            ' encrypted the file.
            If FlagSignOnFile = 1 Or FlagSignOnFile = 2 Or FlagSignOnFile = 3 Then
                Dim MyResultInner As String = ""
                ' FlagSignOnFile 1 signs page NoOfPagesFile1 and 2 signs the last page
                ' (SignDocument moves page 0 there), both certified with no changes allowed, into
                ' _S.PDF. With 3 the first signature goes into _S0.PDF: if FlagSigCertLevel1OnFile
                ' is 1 it sits on the last page uncertified, if 2 on page NoOfPagesFile1
                ' uncertified, and if 3 on page NoOfPagesFile1 certified.
                MyResultInner = SignDocument("MyDigSign1", dFile, DestFilePass, Left(dFile, Len(dFile) - 4) & IIf(FlagSignOnFile = 3, "_S0", "_S") & ".PDF", "", "", IIf(FlagSignOnFile = 1, NoOfPagesFile1, IIf(FlagSignOnFile = 3 And FlagSigCertLevel1OnFile <> 1, NoOfPagesFile1, 0)), IIf(FlagSignOnFile = 3 And FlagSigCertLevel1OnFile <> 3, 0, 1))
                If MyResultInner <> "OK" Then Return "SignDocument:" & MyResultInner
                If FlagSignOnFile = 3 Then
                    ' The second signature reads C:\out_S0.PDF and, by dropping the five
                    ' characters "0.PDF", writes C:\out_S.PDF. It is always certified, on page
                    ' NoOfPagesFile1 when FlagSigCertLevel1OnFile is 1 and otherwise on the last
                    ' page.
                    dFile = Left(dFile, Len(dFile) - 4) & "_S0.PDF"
                    MyResultInner = SignDocument("MyDigSign2", dFile, DestFilePass, _
                    Left(dFile, Len(dFile) - 5) & ".PDF", "", "", _
                    IIf(FlagSigCertLevel1OnFile = 1, NoOfPagesFile1, 0), _
                    1)
                    If MyResultInner <> "OK" Then Return "SignDocument:" & MyResultInner
                End If
            End If

        Catch ex As Exception
            Return "Error:" & ex.Message
        End Try

        Return "OK"
    End Function

    Public Function InsertPageNos(ByVal sFile As String, ByVal dFile As String, Optional ByVal vNoOfPagesFile1 As Integer = 0) As String
        If LicInf <> "DARETOCRACKME!" Then Return "Error:Invalid Call"

        Try
            Dim font As iTextSharp.text.pdf.BaseFont = BaseFont.CreateFont(BaseFont.TIMES_ROMAN, System.Text.Encoding.ASCII.EncodingName, BaseFont.NOT_EMBEDDED)
            ' Two images of 68x16 and 96x24 pixels are drawn at fixed footer positions before the
            ' text, so the page numbers lie on top of them.
            Dim img As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(New SkiaSharp.SKBitmap(68, 16), BaseColor.WHITE)
            Dim img2 As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(New SkiaSharp.SKBitmap(96, 24), BaseColor.WHITE)

            img.SetAbsolutePosition(490, 18.4)
            img2.SetAbsolutePosition(230, 28.4)

            Dim reader As PdfReader = New PdfReader(sFile)
            ' CreateNew makes an existing destination an error rather than overwriting it.
            Dim stamper As New PdfStamper(reader, New FileStream(dFile, FileMode.CreateNew))
            Dim cb As PdfContentByte

            For i As Integer = 1 To reader.NumberOfPages
                cb = stamper.GetOverContent(i)
                ' Pages beyond the first file's count get the second image only when the option is
                ' on and a count was given; with a count of 0 no page gets it.
                If FlagPageNoForNewPartB And vNoOfPagesFile1 > 0 And i > vNoOfPagesFile1 Then
                    cb.AddImage(img2, True)
                End If
                cb.AddImage(img, True)

                cb.BeginText()
                cb.SetFontAndSize(font, 7)
                ' Both strings anchor at x=534: "Page i of" ends there and " N" starts there, so
                ' page 3 of 10 reads "Page 3 of 10" across that point.
                cb.ShowTextAligned(PdfContentByte.ALIGN_RIGHT, "Page " & i & " of", 534, 24.3, 0)
                cb.ShowTextAligned(PdfContentByte.ALIGN_LEFT, " " & reader.NumberOfPages, 534, 24.3, 0)
                cb.EndText()
            Next

            stamper.Close()
            reader.Close()

        Catch ex As Exception
            Return "Error:" & ex.Message
        End Try

        Return "OK"
    End Function

    Public Function SetPassword(ByVal SrcFilePath As String, ByVal DestFilePath As String, ByVal DestFilePass As String, ByVal DestFilePassA As String, ByVal DestFilePrintFlag As Boolean) As String
        If LicInf <> "DARETOCRACKME!" Then Return "Error:Invalid Call"

        Try
            Dim reader As PdfReader = New PdfReader(SrcFilePath)
            ' Unlike the other writers this uses FileMode.Create, so an existing destination is
            ' overwritten.
            Dim stamper As PdfStamper = New PdfStamper(reader, New FileStream(DestFilePath, FileMode.Create))
            ' Uses AES-128; the owner password falls back to the user password when DestFilePassA
            ' is empty, and the permission is ALLOW_DEGRADED_PRINTING only when DestFilePrintFlag
            ' is set.
            stamper.SetEncryption(PdfWriter.ENCRYPTION_AES_128, DestFilePass, IIf(DestFilePassA = "", DestFilePass, DestFilePassA), IIf(DestFilePrintFlag, PdfWriter.ALLOW_DEGRADED_PRINTING, 1))
            stamper.Close()
            reader.Close()
        Catch ex As Exception
            Return "Error:" & ex.Message
        End Try

        Return "OK"
    End Function

    Public Function SignDocument(ByVal FldName As String, ByVal inputPDF As String, ByVal PassInputPDF As String, ByVal OutputPDF As String, ByVal SigReason As String, ByVal SigLocation As String, ByVal signatureOnPage As Integer, Optional ByVal sigCertLevel As Integer = 1) As String
        If LicInf <> "DARETOCRACKME!" Then Return "Error:Invalid Call"
        If CertType <= 0 Then Return "Error:No Certificate"

        Try
            Dim reader As PdfReader = New PdfReader(inputPDF, System.Text.Encoding.UTF8.GetBytes(PassInputPDF))
            Dim output As New FileStream(OutputPDF, FileMode.Create, FileAccess.Write)
            ' Append mode writes the signature as an incremental update, which keeps an earlier
            ' signature in the file intact, as the second signature in MergeAndSignPDFs needs.
            Dim stamper As PdfStamper = PdfStamper.CreateSignature(reader, output, "\"c, Nothing, True)
            ' A page of 0, a negative page or one past the end all fall back to the last page, so
            ' 0 in a 12-page file gives page 12.
            If signatureOnPage <= 0 Or signatureOnPage > stamper.Reader.NumberOfPages Then signatureOnPage = stamper.Reader.NumberOfPages

            Dim appearance As PdfSignatureAppearance = stamper.SignatureAppearance
            ' The rectangle is in points from the lower-left corner: 100 wide and 50 high, near
            ' the bottom right.
            appearance.SetVisibleSignature(New iTextSharp.text.Rectangle(425, 30, 525, 80), signatureOnPage, FldName)

            If SigReason <> "" Then appearance.Reason = SigReason
            If SigLocation <> "" Then appearance.Location = SigLocation

            ' A store certificate gives iTextSharp no key, so the signature is computed below from
            ' the prepared byte ranges; a PFX key lets iTextSharp sign by itself on Close.
            If CertType = 1 Then
                appearance.SetCrypto(Nothing, certchain, Nothing, Nothing)
            Else
                appearance.SetCrypto(pvtkey, certchain, Nothing, PdfSignatureAppearance.WincerSigned)
            End If

            ' Levels other than 0 and 1 leave the appearance's default.
            If sigCertLevel = 0 Then
                appearance.CertificationLevel = PdfSignatureAppearance.NOT_CERTIFIED
            ElseIf sigCertLevel = 1 Then
                appearance.CertificationLevel = PdfSignatureAppearance.CERTIFIED_NO_CHANGES_ALLOWED
            End If

            If CertType = 1 Then
                ' Declares an adbe.pkcs7.sha1 signature, whose PKCS#7 content is the SHA-1 hash of
                ' the signed byte ranges.
                Dim dic As PdfSignature = New PdfSignature(PdfName.AdobePpkms, PdfName.AdbePkcs7Sha1)
                dic.Date = New PdfDate(appearance.SignDate)
                dic.Name = PdfPKCS7.GetSubjectFields(certchain(0)).GetField("CN")
                If appearance.Reason <> "" Then dic.Reason = appearance.Reason
                If appearance.Location <> "" Then dic.Location = appearance.Location
                If appearance.Contact <> "" Then dic.Contact = appearance.Contact
                appearance.CryptoDictionary = dic

                Dim exc As New System.util.NullValueDictionary(Of PdfName, Integer)
                ' 8002 bytes are reserved for Contents: 4000 signature bytes written as 8000 hex
                ' digits plus the two angle brackets, which matches the 4000-byte buffer below.
                exc.Add(PdfName.CONTENTS, 8002)
                appearance.PreClose(exc)

                Dim buf As Byte() = New Byte(8191) {}
                Dim len As Integer = 0
                Dim sha As System.Security.Cryptography.HashAlgorithm = New SHA1CryptoServiceProvider()
                ' RangeStream yields the whole file except the reserved Contents gap, read here in
                ' 8192-byte blocks.
                Dim s As Stream = appearance.RangeStream
                Do
                    len = s.Read(buf, 0, 8192)
                    If len <= 0 Then Exit Do
                    sha.TransformBlock(buf, 0, len, buf, 0)
                Loop
                sha.TransformFinalBlock(buf, 0, 0)
                Dim pk As Byte() = SignMsg(sha.Hash, card2, False)

                Dim dic2 As PdfDictionary = New PdfDictionary
                Dim SigByt As Byte() = New Byte(3999) {}
                ' The CMS blob is zero-padded to exactly 4000 bytes so its hex form fills the
                ' reserved space; a longer blob makes Array.Copy throw, and the Catch turns that
                ' into an error string.
                Array.Copy(pk, 0, SigByt, 0, pk.Length)
                dic2.Put(PdfName.CONTENTS, New PdfString(SigByt).SetHexWriting(True))
                appearance.Close(dic2)
            Else
                stamper.Close()
            End If
            output.Close()

        Catch ex As Exception
            Return "Error:" & ex.Message
        End Try

        Return "OK"
    End Function

    ''' <summary>
    ''' Builds an attached CMS message around msg, here the document hash, signed with the
    ''' certificate's private key and carrying only the end certificate, and returns its encoding.
    ''' </summary>
    Private Function SignMsg(ByVal msg As Byte(), ByVal signercert As X509Certificate2, ByVal detached As Boolean) As Byte()
        Dim contentInfo As New System.Security.Cryptography.Pkcs.ContentInfo(msg)
        Dim signedCms As New SignedCms(contentInfo, detached)
        Dim cmsSigner As New CmsSigner(signercert)
        cmsSigner.IncludeOption = X509IncludeOption.EndCertOnly
        signedCms.ComputeSignature(cmsSigner, False)
        Return signedCms.Encode()
    End Function

    ''' <summary>
    ''' Call once with only dFile to open the destination, once per source with only sFile to append
    ''' all of its pages, and finally with both empty to close it; a call with both set opens and
    ''' appends in one step. Calling with only sFile before any open leaves MergeWriter as Nothing
    ''' and returns an error string.
    ''' </summary>
    Public Function MergeMultiplePDFs(ByVal dFile As String, ByVal sFile As String) As String
        If LicInf <> "DARETOCRACKME!" Then Return "Error:Invalid Call"

        Try
            Dim reader As PdfReader
            Dim nPages, i As Integer
            Dim page As PdfImportedPage

            If dFile <> "" Then
                MergeDoc = New iTextSharp.text.Document
                MergeWriter = New PdfCopy(MergeDoc, New FileStream(dFile, FileMode.CreateNew))
                MergeDoc.Open()
            End If

            If sFile <> "" Then
                reader = New PdfReader(sFile)
                nPages = reader.NumberOfPages
                For i = 1 To nPages
                    page = MergeWriter.GetImportedPage(reader, i)
                    MergeWriter.AddPage(page)
                Next
                reader.Close()
            End If

            If dFile = "" And sFile = "" Then
                MergeDoc.Close()
                MergeWriter.Close()
                MergeDoc = Nothing
                MergeWriter = Nothing
            End If

        Catch ex As Exception
            Return "Error:" & ex.Message
        End Try

        Return "OK"
    End Function

End Class
