' Reads a mailbox through one of three client libraries and hands the results to COM callers as
' plain strings. ConnectToMB picks the backend from a two-letter code, stores that code in ConT
' and opens the matching client. GetMHI, SaveMA and CloseMB then branch on ConT to reach that same
' client, so ConnectToMB must run first. GetMessage always reads through the OpenPop client,
' writing the body and attachments into a folder prepared by SaveFolder and checked by
' AttachmentPath. Public methods trap errors with On Error and return them as text, mostly
' prefixed with "ERROR:".
Imports OpenPop
Imports Aspose
Imports System
Imports System.IO
<ComClass(MailReader.ClassId, MailReader.InterfaceId, MailReader.EventsId)> _
Public Class MailReader
    ''' <summary>
    ''' ComClass uses these three GUIDs as the COM identities of the class, its interface and its
    ''' events; changing them breaks callers already bound to the old values.
    ''' </summary>
    Public Const ClassId As String = "70ec572b-4bbd-47a9-9ed2-06acf07b6a7c"
    Public Const InterfaceId As String = "c1e9af43-a4ed-46d7-9e96-22836cd1ceb6"
    Public Const EventsId As String = "e53c2d69-4fc9-4a11-ac3b-b8866f13b653"
    ''' <summary>
    ''' Backend code saved by ConnectToMB; each later call branches on it to choose which client
    ''' field to use.
    ''' </summary>
    Dim ConT As String
    Dim ConOP As OpenPop.Pop3.Pop3Client
    Dim ConAP As Aspose.Network.Pop3.Pop3Client
    Dim ConAI As Aspose.Network.Imap.ImapClient
    Public Sub New()
        MyBase.New()
    End Sub
    Public Function ConnectToMB(ByVal VarT As String, ByVal VarHN As String, ByVal VarPN As Integer, ByVal VarS As Boolean, ByVal VarUN As String, ByVal VarP As String) As String
        ' Any failure jumps to L0 and is returned as "ERROR:" plus the error text instead of being
        ' raised to the COM caller.
        On Error GoTo L0
        Dim RetVal As String = ""
        Dim MsgCount As Integer
        ' ConT is set before connecting, so it changes even when the connection below fails; an
        ' unknown code is kept too, and later calls then match no branch.
        ConT = VarT ' Type of API OP Open POP3, AP =  Aspose POP3,AI = ASPOSE IMAP

        If ConT = "OP" Then 'OP - Open POP3
            ' A previous client of the same type is disconnected before it is replaced, so its
            ' session is not left open.
            If Not ConOP Is Nothing Then
                If ConOP.Connected Then
                    ConOP.Disconnect()
                End If
            End If
            ConOP = New OpenPop.Pop3.Pop3Client()
            ConOP.Connect(VarHN, VarPN, VarS)
            ConOP.Authenticate(VarUN, VarP)
            MsgCount = ConOP.GetMessageCount()
            RetVal = "TOTALMSGS:" & MsgCount.ToString
        ElseIf ConT = "AP" Then ' AP is Aspose
            If Not ConAP Is Nothing Then
                If ConAP.State <> Aspose.Network.ConnectionState.Disconnect Then
                    ConAP.Disconnect()
                End If
            End If
            ' The Aspose clients take host, port and credentials in the constructor and only
            ' contact the server on Connect, so SSL and the 30000 timeout must be set first.
            ConAP = New Aspose.Network.Pop3.Pop3Client(VarHN, VarPN, VarUN, VarP)
            ConAP.EnableSsl = VarS
            ConAP.Timeout = 30000
            ConAP.Connect()
            MsgCount = ConAP.ListMessages.Count()
            RetVal = "TOTALMSGS:" & MsgCount.ToString
        ElseIf ConT = "AI" Then
            If Not ConAI Is Nothing Then
                If ConAI.State <> Aspose.Network.ConnectionState.Disconnect Then
                    ConAI.Disconnect()
                End If
            End If
            ConAI = New Aspose.Network.Imap.ImapClient(VarHN, VarPN, VarUN, VarP)
            ConAI.EnableSsl = VarS
            ConAI.Timeout = 30000
            ConAI.Connect()
            ' Selects the folder named by the client's FolderPath so that ListMessages counts
            ' messages in that folder.
            ConAI.SelectFolder(ConAI.FolderPath)
            MsgCount = ConAI.ListMessages.Count
            RetVal = "TOTALMSGS:" & MsgCount.ToString
        Else
            RetVal = "ERROR:" & "Invalid Parameter."
        End If
        ' Returning here keeps a successful run from falling through into the L0 handler.
        Return RetVal
L0:
        Return "ERROR:" & Err.Description
    End Function
    Public Function GetMHI(ByVal VarI As Integer) As String
        On Error GoTo L0
        Dim RetMI As String = ""
        If ConT = "OP" Then
            ' The OpenPop branch yields five fields, Message-ID|From|first To
            ' address|Subject|Date, while the Aspose branches omit the recipient and yield four,
            ' so callers splitting on "|" depend on the backend; an unmatched ConT returns an
            ' empty string.
            Dim msgHdr As OpenPop.Mime.Header.MessageHeader = ConOP.GetMessageHeaders(VarI)
            RetMI = msgHdr.MessageId
            RetMI = RetMI & "|" & msgHdr.From.ToString
            RetMI = RetMI & "|" & msgHdr.To(0).Address.ToString
            RetMI = RetMI & "|" & msgHdr.Subject
            RetMI = RetMI & "|" & msgHdr.Date
        ElseIf ConT = "AP" Then
            Dim pi As Aspose.Network.Pop3.Pop3MessageInfo
            pi = ConAP.ListMessage(VarI)
            RetMI = pi.Headers("Message-ID").ToString
            RetMI = RetMI & "|" & pi.Headers("From").ToString
            RetMI = RetMI & "|" & pi.Headers("Subject").ToString
            RetMI = RetMI & "|" & pi.Headers("Date").ToString
        ElseIf ConT = "AI" Then
            Dim ii As Aspose.Network.Imap.ImapMessageInfo
            ii = ConAI.ListMessage(VarI)
            RetMI = ii.Headers("Message-ID").ToString
            RetMI = RetMI & "|" & ii.Headers("From").ToString
            RetMI = RetMI & "|" & ii.Headers("Subject").ToString
            RetMI = RetMI & "|" & ii.Headers("Date").ToString
        End If
        Return RetMI
L0:
        Return "ERROR:" & Err.Description
    End Function
    Public Function SaveMA(ByVal VarI As Integer, ByVal VarSP As String, ByVal VarMF As String) As String
        On Error GoTo L0
        ' The folder is made to end in "\" and created, so VarMF is appended as a bare file name;
        ' the OpenPop branch writes the raw message bytes, while the Aspose clients write the file
        ' themselves.
        VarSP = SaveFolder(VarSP)
        If ConT = "OP" Then
            File.WriteAllBytes(VarSP & VarMF, ConOP.GetMessageAsBytes(VarI))
        ElseIf ConT = "AP" Then
            ConAP.SaveMessage(VarI, VarSP & VarMF)
        ElseIf ConT = "AI" Then
            ConAI.SaveMessage(VarI, VarSP & VarMF)
        End If
        Return "OK"
L0:
        Return "ERROR:" & Err.Description
    End Function
    ''' <summary>
    ''' Reads through ConOP regardless of ConT, so it needs an "OP" connection; success returns an
    ''' empty string and failure returns the error text without the "ERROR:" prefix.
    ''' </summary>
    Public Function GetMessage(ByVal MsgId As Integer, ByVal sSavePath As String) As String
        On Error GoTo L0
        Dim RetVal As String = ""
        Dim msg As OpenPop.Mime.Message = ConOP.GetMessage(MsgId)
        sSavePath = SaveFolder(sSavePath)

        ' The top-level body is preferred and saved as .htm; otherwise the first HTML part is
        ' used, and only when no HTML part exists is the first plain-text part saved as .txt.
        If msg.MessagePart.Body IsNot Nothing Then
            File.WriteAllBytes(sSavePath & "EvbeNorMsg.htm", msg.MessagePart.Body)
        Else
            If msg.FindFirstHtmlVersion() IsNot Nothing Then
                If msg.FindFirstHtmlVersion().Body IsNot Nothing Then
                    File.WriteAllBytes(sSavePath & "EvbeNorMsg.htm", msg.FindFirstHtmlVersion().Body)
                End If
            Else
                File.WriteAllBytes(sSavePath & "EvbeNorMsg.txt", msg.FindFirstPlainTextVersion().Body)
            End If
        End If

        Dim attachListFile As String = sSavePath & "EvbeNorAttch.csv"
        Dim sw As StreamWriter = Nothing
        ' Append is False, so each call overwrites the attachment list from the previous message.
        sw = My.Computer.FileSystem.OpenTextFileWriter(attachListFile, False)

        ' With no attachments a single placeholder row is written, so the list file always holds
        ' at least one row.
        If msg.FindAllAttachments().Count = 0 Then
            sw.WriteLine("SAG" & "," & "RALVOLIO")
        Else
            For i As Integer = 0 To msg.FindAllAttachments().Count - 1
                sw.WriteLine("SAG" & "," & msg.FindAllAttachments()(i).FileName)
                ' Each attachment name goes through AttachmentPath, which throws, and so ends the
                ' method through L0, when the name would resolve outside the save folder.
                File.WriteAllBytes(AttachmentPath(sSavePath, msg.FindAllAttachments()(i).FileName), msg.FindAllAttachments()(i).Body)
            Next
        End If
        sw.Close()
        Return RetVal
L0:
        ' Closing the writer on failure releases the list file so a later call can overwrite it.
        If sw IsNot Nothing Then sw.Close()
        Return Err.Description
    End Function
    ' Ends the folder path in "\" and makes the folder, so that file names can be appended to it.
    Private Shared Function SaveFolder(ByVal sSavePath As String) As String
        If Right(sSavePath, 1) <> "\" Then
            sSavePath = sSavePath & "\"
        End If
        If Not Directory.Exists(sSavePath) Then
            Directory.CreateDirectory(sSavePath)
        End If
        Return sSavePath
    End Function
    Private Shared Function AttachmentPath(ByVal sSavePath As String, ByVal sFileName As String) As String
        ' Both paths are made absolute before comparing; with save folder "C:\Mail\" and name
        ' "..\x.txt", the full path "C:\x.txt" does not start with "C:\Mail\" and is rejected, and
        ' a name that resolves to the folder itself fails the length test.
        Dim sBase As String = Path.GetFullPath(sSavePath)
        Dim sFull As String = Path.GetFullPath(sSavePath & sFileName)
        If Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) OrElse sFull.Length = sBase.Length Then
            Throw New IOException("Attachment file name is outside the save folder: " & sFileName)
        End If
        Return sFull
    End Function
    ''' <summary>
    ''' Only the client matching the current ConT is disconnected and cleared; returns an empty
    ''' string on success.
    ''' </summary>
    Public Function CloseMB() As String
        On Error GoTo L0
        Dim RetVal As String = ""

        If ConT = "OP" Then
            If Not ConOP Is Nothing AndAlso ConOP.Connected Then ConOP.Disconnect()
            ConOP = Nothing
        ElseIf ConT = "AP" Then
            If Not ConAP Is Nothing AndAlso ConAP.State <> Aspose.Network.ConnectionState.Disconnect Then ConAP.Disconnect()
            ConAP = Nothing
        ElseIf ConT = "AI" Then
            If Not ConAI Is Nothing AndAlso ConAI.State <> Aspose.Network.ConnectionState.Disconnect Then ConAI.Disconnect()
            ConAI = Nothing
        End If

        Return RetVal
L0:
        Return "ERROR:" & Err.Description
    End Function
    
End Class
