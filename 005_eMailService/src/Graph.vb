' Downloads mail from a shared mailbox through Microsoft Graph with an app-only token, saves
' attachments of accepted file types to disk, and can merge them with a PDF of the mail body.
' AcquireToken gets the token, and LoadGraphClient wraps it in GraphClient, which must be set
' before GetFolderID or DownloadGraphMailAsync run. DownloadGraphMailAsync resolves the inbox
' folder, then for each message stores subject, sender, date and body in shared variables that the
' index, merge and reply helpers read. It then filters and saves the attachments, builds the body
' PDF and merges, marks the mail read and may send an auto reply. A trace listener at the end
' passes on only output tagged "Mail.dll".
Imports Microsoft.Graph
Imports Microsoft.Identity.Client
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports System.IO
Imports System.Configuration
Imports System.Linq


Public Class Graph

    ''' <summary>
    ''' Keeps word characters, dots, "@" and hyphens and drops everything else, so "my file (1).pdf"
    ''' becomes "myfile1.pdf". A regex timeout yields an empty string instead of an exception.
    ''' </summary>
    Public Shared Function RemoveUnwantedChar(ByVal strIn As String) As String
        Try
            ' replace any of the following CHARS with EMPTY CHAR "" 
            Return Regex.Replace(strIn, "[^\w\.@-]", "")
        Catch ex As RegexMatchTimeoutException
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Must run before any Graph call in this class, since they all use GraphClient. On failure the
    ''' error is only logged and GraphClient keeps its earlier value.
    ''' </summary>
    Public Async Function LoadGraphClient() As Task
        WriteToLogFile("try to Load Graph Client")
        Try

            Dim tmpAccessToken As String
            ' The token is fetched once here and captured by the lambda below, so every request
            ' made through this client carries this same token.
            tmpAccessToken = Await AcquireToken()


            Dim authenticationProvider = New DelegateAuthenticationProvider(Async Function(requestMessage)
                                                                                requestMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", tmpAccessToken)
                                                                            End Function)

            GraphClient = New GraphServiceClient(GraphBaseUrl, authenticationProvider, Nothing)

        Catch ex As Exception
            WriteToLogFile(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Uses the client-credentials flow: eMailUsername is the client id, eMailServer fills the
    ''' authority format, and eMailPassword is the client secret. If anything throws, the error is
    ''' logged and Nothing is returned.
    ''' </summary>
    Public Shared Async Function AcquireToken() As Task(Of String)
        Dim accessToken As String

        WriteToLogFile("Accurie Graph Token")
        Try
            Dim app = ConfidentialClientApplicationBuilder.Create(eMailUsername).WithAuthority(String.Format(GraphAuthorityFormat, eMailServer), True).WithClientSecret(eMailPassword).Build()
            Dim result = Await app.AcquireTokenForClient(New String() {GraphScope}).ExecuteAsync()
            accessToken = result.AccessToken

        Catch ex As Exception
            WriteToLogFile(ex.Message)
        End Try

        Return accessToken
    End Function


    ''' <summary>
    ''' Scans only the first page of folders that the request returns and matches DisplayName
    ''' exactly and case-sensitively. Returns Nothing when no folder matches or the call fails.
    ''' </summary>
    Public Shared Async Function GetFolderID(FolderName As String) As Task(Of String)
        Dim FolderID As String

        WriteToLogFile("Get Graph Folder ID")

        Try
            Dim mailFolders = Await GraphClient.Users(SharedMailboxEmail).MailFolders.Request().GetAsync()
            For Each Folder As MailFolder In mailFolders
                ' Exit Try leaves both the loop and the Try block, so the first folder with a
                ' matching name wins.
                If Folder.DisplayName = FolderName Then FolderID = Folder.Id : Exit Try
            Next

        Catch ex As Exception
            WriteToLogFile(ex.Message)
        End Try

        Return FolderID
    End Function

    ''' <summary>
    ''' Processes one message at a time, from one page of at most 100 inbox messages, since no
    ''' next-page request follows. Graph errors outside the inner Try blocks are not caught here and
    ''' end the run.
    ''' </summary>
    Public Shared Async Function DownloadGraphMailAsync() As Task
        Dim messages As IMailFolderMessagesCollectionPage

        WriteToLogFile("Start Graph download from profile " & emailProfileName)
        Dim FolderId = Await GetFolderID(InboxFolder)
        Dim AttachmentPathList As New ArrayList

        '-----------------------------
        '- Start download eMails
        '- We now look with a pagesize of 100
        messages = Await GraphClient.Users(SharedMailboxEmail).MailFolders(FolderId).Messages.Request().Top(100).GetAsync()

        For Each ReceivedMail As Message In messages
            ' Left returns the whole Id if it is shorter than 10 characters. MailUID names the
            ' _BODY.htm and _BODY.pdf files below.
            MailUID = Left(ReceivedMail.Id.ToString, 10)
            AttachmentPathList.Clear()
            If ReceivedMail.Subject = Nothing Then
                OutgoingSMTPsubject = "Nothing"
            Else
                OutgoingSMTPsubject = ReceivedMail.Subject
            End If
            WriteToLogFile("Subject: " & OutgoingSMTPsubject)
            WriteToLogFile("From: " & ReceivedMail.From.EmailAddress.Address.ToString)
            ' The sender becomes the outgoing "to" address, so any auto reply goes back to the
            ' sender.
            OutgoingSMTPtoAddress = ReceivedMail.From.EmailAddress.Address.ToString
            WriteToLogFile("Sent: " & ReceivedMail.SentDateTime.ToString)
            OutgoingSMTPsentdate = ReceivedMail.SentDateTime.ToString

            Dim ToRecipient As Recipient
            ' Each recipient overwrites MailtoAddress, so it ends as the last "To" recipient.
            For Each ToRecipient In ReceivedMail.ToRecipients
                WriteToLogFile("To: " & ToRecipient.EmailAddress.Address.ToString)
                MailtoAddress = ToRecipient.EmailAddress.Address
            Next


            WriteToLogFile("Try to get bodytext")
            OutgoingSMTPbody = ReceivedMail.Body.Content



            Dim AttachmentsLists As AttachmentFiles
            AttachmentsLists = New AttachmentFiles
            AttachmentsLists.FileNameHeader = "File Names"
            AttachmentsLists.FileStatusHeader = "Status"


            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                Try
                    WriteToLogFile("Try to save EML file on disk")
                    WriteToLogFile("Backup email to disk")
                Catch ex As Exception
                    WriteToLogFile("ERROR:" & ex.Message)
                End Try
            End If

            Dim attachments = Await GraphClient.Users(SharedMailboxEmail).Messages(ReceivedMail.Id).Attachments.Request().GetAsync()
            ' The listed messages carry no attachments, so they are counted as fetched.
            AttachmentFileCount = attachments.Count
            WriteToLogFile("Attachment Count = " & AttachmentFileCount)

            For Each receivedFile As Attachment In attachments
                ' InStrRev gives the 1-based position of the last dot, and Mid takes up to three
                ' characters after it, upper-cased, e.g. "scan.pdf" gives "PDF" and "page.tiff" gives
                ' "TIF". A shorter extension is padded with "?", so it matches no file type.
                If eMailattachmentFile.Contains(UCase(Mid(receivedFile.Name, InStrRev(receivedFile.Name, ".") + 1, 3)).PadRight(3, "?"c)) Then
                    WriteToLogFile("Try downloading file: " & receivedFile.Name)

                    Dim SavedAttachmentFile As String
                    ' With "Attachments only" the file goes straight to eMailAttachmentPath. Any
                    ' other option stages it in TMP for conversion and merging. A GUID prefix
                    ' keeps equal attachment names from overwriting each other.
                    If DownloadOption = "Attachments only" Then
                        SavedAttachmentFile = eMailAttachmentPath & myGUID() & RemoveUnwantedChar(receivedFile.Name)
                    Else
                        SavedAttachmentFile = eMailAttachmentPath & "TMP\" & myGUID() & RemoveUnwantedChar(receivedFile.Name)
                        My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                    End If

                    SuccessMail = "1"
                    WriteToLogFile("Save correct attachment file to " & SavedAttachmentFile)
                    ' DirectCast throws for any attachment that is not a FileAttachment.
                    System.IO.File.WriteAllBytes(SavedAttachmentFile, DirectCast(receivedFile, FileAttachment).ContentBytes)
                    If DownloadOption <> "Attachments only" Then
                        '- Convert TIF to PDF is needed
                        If UCase(SavedAttachmentFile).Contains(".TIF") Then
                            WriteToLogFile("Try to convert TIF to PDF")
                            SavedAttachmentFile = TIF2PDF.TiffToPDF(SavedAttachmentFile)
                        End If

                        AttachmentPathList.Add(SavedAttachmentFile)
                    End If

                    CreateMailIndexFile(SavedAttachmentFile)
                    WriteToLogFile("Add files to list of OK attachments")
                    AttachmentsLists.Items.Add(New AttachmentItem(receivedFile.Name, AttachmentFileStatusOK))
                Else
                    ' Rejected types are still written to disk when SaveUnknownAttachment is "1",
                    ' in a subfolder named after the mail profile.
                    If SaveUnknownAttachment = "1" Then
                        WriteToLogFile("Save wrong filetype to " & SaveUnknownAttachmentPath & emailProfileName & "\" & myGUID() & RemoveUnwantedChar(receivedFile.Name))
                        My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                        '- Save unknow attachment file
                        System.IO.File.WriteAllBytes(SaveUnknownAttachmentPath & emailProfileName & "\" & myGUID() & RemoveUnwantedChar(receivedFile.Name), DirectCast(receivedFile, FileAttachment).ContentBytes)
                    End If

                    WriteToLogFile("Try add " & receivedFile.Name & " to NG attachments")
                    AttachmentsLists.Items.Add(New AttachmentItem(receivedFile.Name, AttachmentFileStatusNG))
                End If
            Next

            '------------------------------------
            '- Write eMail Body to file
            If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                WriteToLogFile("Downloadoption = " & DownloadOption)
            Else
                ' The body PDF is made in TMP from the body text, as EML2pdf does for the other types.
                Try
                    My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                    My.Computer.FileSystem.WriteAllText(eMailAttachmentPath & "TMP\" & MailUID & "_BODY.htm", OutgoingSMTPbody, False)
                    WriteToLogFile("Create temp PDF: " & eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                    ' The HTML body is written to TMP and rendered to a PDF beside it. If this
                    ' fails, the PDF path is still added to the list below.
                    Codaxy.WkHtmlToPdf.PdfConvert.ConvertHtmlToPdf(eMailAttachmentPath & "TMP\" & MailUID & "_BODY.htm", eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                Catch ex As Exception
                    WriteToLogFile("ERROR: " & ex.Message)
                End Try
                ' Index 0 puts the body PDF before all attachments, while inserting at Count
                ' appends it after them. Other option values merge the attachments without the
                ' body.
                If DownloadOption = "email and attachments in one file (email first page)" Then AttachmentPathList.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                If DownloadOption = "email and attachments in one file (email last page)" Then AttachmentPathList.Insert(AttachmentPathList.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                MoveMerge(DownloadOption, AttachmentPathList.ToArray(GetType(String)))
            End If

            '------------------------------------
            '- If everything is OK than delete the mail if needed
            '------------------------------------
            '- Mark as read:
            Await GraphClient.Users(SharedMailboxEmail).Messages(ReceivedMail.Id).Request().UpdateAsync(New Message With {.IsRead = True})


            Try
                If emailDeleteMove Then
                    WriteToLogFile("Move email to other folder: " & emailDeleteMoveBox)
                Else
                    WriteToLogFile("Delete email from server")
                End If
            Catch ex As Exception
                WriteToLogFile("ERROR:" & ex.Message)
            End Try

            '------------------------------------------------
            '-  send an auto reply for every email recieved
            If EnableAutoReply = "1" Then
                WriteToLogFile("Send an autoreply")
                ' AttachmentFileCount counts every attachment, accepted or not, so any mail with
                ' two or more gets the template reply listing each file's OK/NG status.
                If AttachmentFileCount > 1 Then
                    SendAutoReplyTemplate(AttachmentsLists)
                Else
                    SendAutoReply()
                End If

            Else
                WriteToLogFile("Do not send an autoreply")
            End If
            ' SuccessMail is set to "1" when an attachment is saved and is reset here, so it
            ' describes only the current message.
            SuccessMail = "0"
            WriteToLogFile("Reset successmail value and goto next file")
        Next
    End Function

End Class '- Main Class

''' <summary>
''' Filters trace output by category. Only the Write and WriteLine overloads that take a category
''' are overridden, so output written without a category passes through unfiltered.
''' </summary>
Class MyListener
    Inherits TextWriterTraceListener

    Sub New(ByVal fileName As String)
        MyBase.New(fileName)
    End Sub

    Overrides Sub Write(ByVal message As String, ByVal category As String)
        If category = "Mail.dll" Then
            MyBase.Write(message, category)
        End If

    End Sub

    Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
        If category = "Mail.dll" Then
            MyBase.WriteLine(message, category)
        End If

    End Sub

End Class
