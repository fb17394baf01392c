<Microsoft.VisualBasic.ComClass("0f439427-c04e-486d-b446-48e4ec5c0972", "810a94c7-54e2-4c5a-9f5b-20edc52a1d41", "3a4d1cfe-ecb5-4b58-9846-c191589c107e")> Public Class ClsZENVIBEX

    ''' <summary>
    ''' These constants repeat the GUIDs in the ComClass attribute, so the COM class, interface and
    ''' events identities stay fixed across builds.
    ''' </summary>
    Public Const ClassId As String = "0f439427-c04e-486d-b446-48e4ec5c0972"
    Public Const InterfaceId As String = "810a94c7-54e2-4c5a-9f5b-20edc52a1d41"
    Public Const EventsId As String = "3a4d1cfe-ecb5-4b58-9846-c191589c107e"

    ''' <summary>
    ''' Set True only after every ConfigureAc step succeeds and reset to False at the start of each
    ''' call, so a failed reconfiguration disables SendMail until a later call succeeds.
    ''' </summary>
    Dim FlagAc As Boolean = False
    Dim AcNameFrom As String
    Dim EmailFrom As String
    Dim EmailReplyTo As String

    Dim MC As System.Net.Mail.SmtpClient

    Overloads Function ConfigureAc(ByVal vInitInf As String, ByVal vAccNm As String, ByVal vSmtpSvr As String, ByVal vloginUser As String, ByVal vloginPwd As String, ByVal vSmtpPort As Integer, ByVal vUseSSL As Boolean, ByVal vEmailFrom As String, ByVal vEmailReplyTo As String) As String

        Dim MRet As String = ""

        FlagAc = False

        ' Any other vInitInf value leaves the object unconfigured and returns "-1" without
        ' touching the client.
        If vInitInf = "DARETOCRACKME!V1" Then

            Try

                MC = New System.Net.Mail.SmtpClient()

                MC.Credentials = New System.Net.NetworkCredential(vloginUser, vloginPwd)
                MC.EnableSsl = vUseSSL
                MC.Host = vSmtpSvr
                MC.Port = vSmtpPort

                AcNameFrom = vAccNm
                EmailFrom = vEmailFrom
                EmailReplyTo = vEmailReplyTo

                FlagAc = True

                MRet = "1"

            Catch MyEx As Exception

                MRet = "ERROR : " & MyEx.Message

            End Try

        Else

            MRet = "-1"

        End If

        Return MRet

    End Function

    Overloads Function SendMail(ByVal MsgSubject As String, ByVal MsgBodyHTML As Boolean, ByVal MsgBody As String, ByVal MsgAtch As String, ByVal MsgToNm As String, ByVal MsgToEmail As String, ByVal MsgToNmCC As String, ByVal MsgToEmailCC As String, ByVal MsgPrior As Integer, ByVal MsgToNmBCC As String, ByVal MsgToEmailBCC As String) As String

        Dim MRet As String = ""

        ' Without a successful ConfigureAc, MC and the sender fields are unset, so the call
        ' returns "-1" before any message is built.
        If Not FlagAc Then

            MRet = "-1"
            Return MRet

        End If

        Dim vMsg As System.Net.Mail.MailMessage = Nothing

        Try

            vMsg = New System.Net.Mail.MailMessage()

            vMsg.From = New System.Net.Mail.MailAddress(EmailFrom, AcNameFrom)
            vMsg.Subject = MsgSubject
            vMsg.IsBodyHtml = MsgBodyHTML
            vMsg.Body = MsgBody

            vMsg.Attachments.Clear()

            ' Slot 0 stays empty and inline entries start at index 1, so UBound(vCID) > 0 later
            ' means at least one was found.
            Dim vCID(0 To 0) As String

            Dim i As Integer

            If MsgAtch <> "" Then

                Dim vAtch(0 To 0) As String
                vAtch = Split(MsgAtch, ";")

                Dim vCIDPos As Int64

                For i = 0 To UBound(vAtch)

                    ' InStr is 1-based and returns 0 when the marker is absent, so only a marker
                    ' after at least one character marks an inline item such as
                    ' "C:\img\logo.png@CID=logo". Every other item, including one starting with
                    ' the marker, is trimmed and attached as a file.
                    vCIDPos = InStr(vAtch(i), "@CID=")

                    If vCIDPos > 1 Then
                        ReDim Preserve vCID(0 To UBound(vCID) + 1)
                        vCID(UBound(vCID)) = vAtch(i)
                    Else
                        vMsg.Attachments.Add(New System.Net.Mail.Attachment(Trim(vAtch(i))))
                    End If

                Next i

            End If

            vMsg.Priority = MsgPrior
            vMsg.Sender = New System.Net.Mail.MailAddress(EmailFrom)

            vMsg.To.Clear()

            If MsgToEmail <> "" Then
                Dim vMsgEmail(0 To 0) As String
                vMsgEmail = Split(MsgToEmail, ";")

                Dim vMsgNm(0 To 0) As String
                If MsgToNm <> "" Then
                    vMsgNm = Split(MsgToNm, ";")
                End If

                ' Names pair with addresses by position. Missing names are padded with Nothing,
                ' which Trim turns into an empty display name, and extra names are dropped; for
                ' example "a@x;b@y" with "Ann" gives Ann for a@x and no name for b@y.
                If UBound(vMsgNm) <> UBound(vMsgEmail) Then
                    ReDim Preserve vMsgNm(0 To UBound(vMsgEmail))
                End If

                For i = 0 To UBound(vMsgEmail)
                    vMsg.To.Add(New System.Net.Mail.MailAddress(Trim(vMsgEmail(i)), Trim(vMsgNm(i))))
                Next i
            End If

            ' CC and BCC below follow the same split, pad and pairing rules as To.
            vMsg.CC.Clear()

            If MsgToEmailCC <> "" Then
                Dim vMsgEmail(0 To 0) As String
                vMsgEmail = Split(MsgToEmailCC, ";")

                Dim vMsgNm(0 To 0) As String
                If MsgToNmCC <> "" Then
                    vMsgNm = Split(MsgToNmCC, ";")
                End If

                If UBound(vMsgNm) <> UBound(vMsgEmail) Then
                    ReDim Preserve vMsgNm(0 To UBound(vMsgEmail))
                End If

                For i = 0 To UBound(vMsgEmail)
                    vMsg.CC.Add(New System.Net.Mail.MailAddress(Trim(vMsgEmail(i)), Trim(vMsgNm(i))))
                Next i
            End If


            vMsg.Bcc.Clear()

            If MsgToEmailBCC <> "" Then
                Dim vMsgEmail(0 To 0) As String
                vMsgEmail = Split(MsgToEmailBCC, ";")

                Dim vMsgNm(0 To 0) As String
                If MsgToNmBCC <> "" Then
                    vMsgNm = Split(MsgToNmBCC, ";")
                End If

                If UBound(vMsgNm) <> UBound(vMsgEmail) Then
                    ReDim Preserve vMsgNm(0 To UBound(vMsgEmail))
                End If

                For i = 0 To UBound(vMsgEmail)
                    vMsg.Bcc.Add(New System.Net.Mail.MailAddress(Trim(vMsgEmail(i)), Trim(vMsgNm(i))))
                Next i
            End If

            If EmailReplyTo <> "" Then vMsg.ReplyTo = New System.Net.Mail.MailAddress(EmailReplyTo)

            If UBound(vCID) > 0 Then

                Dim vView As System.Net.Mail.AlternateView

                ' The view repeats the body with a text/html or text/plain type so its linked
                ' resources can be referenced by content ID, such as cid:logo in HTML.
                vView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(vMsg.Body, Nothing, "text/" & IIf(MsgBodyHTML, "html", "plain"))

                Dim vCIDPos As Int64

                For i = 1 To UBound(vCID)
                    vCIDPos = InStr(vCID(i), "@CID=")
                    ' For "C:\img\logo.png@CID=logo", Left keeps the text before the marker as the
                    ' file path, and Mid from vCIDPos + 5 skips the five marker characters, giving
                    ' the content ID "logo".
                    vView.LinkedResources.Add(New System.Net.Mail.LinkedResource(Left(vCID(i), vCIDPos - 1)))
                    vView.LinkedResources(vView.LinkedResources.Count - 1).ContentId = Mid(vCID(i), vCIDPos + 5)
                    vView.LinkedResources(vView.LinkedResources.Count - 1).TransferEncoding = System.Net.Mime.TransferEncoding.Base64
                Next i

                vMsg.AlternateViews.Add(vView)

            End If

            ' Send blocks until the server accepts the message or throws; a thrown exception is
            ' caught below and returned as "ERROR : " text.
            MC.Send(vMsg)

            MRet = "SUCCESS"

        Catch MyEx As Exception

            MRet = "ERROR : " & MyEx.Message

        Finally

            ' Disposing releases the attachment and inline image files, also when the send fails.
            If vMsg IsNot Nothing Then vMsg.Dispose()

        End Try

        Return MRet

    End Function


End Class
