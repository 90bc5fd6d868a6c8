Option Explicit On

Imports System
Imports System.IO
Imports Microsoft.Exchange.WebServices.Data
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Holds the shared routine that reads mail from an Exchange mailbox over EWS, plus two helpers it
''' uses for folder lookup and file-name cleanup.
''' </summary>
Public Class EWS
    ''' <summary>
    ''' Processes one batch of mail: it builds the service, picks the mailbox and folder, then for
    ''' each matching message it saves backups, PDFs or attachments, marks the message read, moves
    ''' or deletes it and may send an autoreply. All settings come from shared globals, and per-mail
    ''' globals such as MailUID and SuccessMail are overwritten for each message.
    ''' </summary>
    Public Shared Sub Download()
        Dim exchangeversion As ExchangeVersion
        WriteToLogFile("Start EWS download from profile " & emailProfileName)

        ' Maps the configured version text to the EWS enum. Any unrecognised or empty text falls
        ' through to Exchange 2013 SP1.
        If EWSversion = "Exchange 2007 SP1" Then
            exchangeversion = ExchangeVersion.Exchange2007_SP1
            WriteToLogFile("Exchange version = Exchange 2007 SP1")
        ElseIf EWSversion = "Exchange 2010" Then
            exchangeversion = ExchangeVersion.Exchange2010
            WriteToLogFile("Exchange version = Exchange 2010")
        ElseIf EWSversion = "Exchange 2010 SP1" Then
            exchangeversion = ExchangeVersion.Exchange2010_SP1
            WriteToLogFile("Exchange version = Exchange 2010 SP1")
        ElseIf EWSversion = "Exchange 2010 SP2" Then
            exchangeversion = ExchangeVersion.Exchange2010_SP2
            WriteToLogFile("Exchange version = Exchange 2010 SP2")
        ElseIf EWSversion = "Exchange 2013" Then
            exchangeversion = ExchangeVersion.Exchange2013
            WriteToLogFile("Exchange version = Exchange 2013")
        ElseIf EWSversion = "Exchange 2013 SP1" Then
            exchangeversion = ExchangeVersion.Exchange2013_SP1
            WriteToLogFile("Exchange version = Exchange 2013 SP1")
        Else
            'Fallback => use the latest EWS version
            exchangeversion = ExchangeVersion.Exchange2013_SP1
            WriteToLogFile("Exchange version = Exchange 2013 SP1")
        End If
        ' The callback is set on ServicePointManager, so it is process-wide and accepts every
        ' server certificate for all later HTTPS calls, not just this download.
        If BypassSLL = "1" Then
            WriteToLogFile("Bypass SLL Certificate")
            'Bypass SLL Certificate
            ServicePointManager.ServerCertificateValidationCallback = Function(se As Object, cert As X509Certificate, chain As X509Chain, sslerror As SslPolicyErrors)
                                                                          Return True
                                                                      End Function
        End If
        ' Collects the paths of one mail's saved files in merge order, and is cleared at the start
        ' of each mail.
        Dim savedFileNames As New ArrayList
        Try
            Dim service As New ExchangeService(exchangeversion)
            service.Credentials = (New WebCredentials(eMailUsername, eMailPassword))
            WriteToLogFile("Username = " & eMailUsername)
            WriteToLogFile("Set server address: " & eMailServer)
            service.Url = New Uri(eMailServer)
            Dim mailboxRootFolderId As FolderId
            ' With a shared mailbox, the root FolderId carries the mailbox address, so the later
            ' folder searches run inside that mailbox instead of the signed-in user's.
            If UseSharedMailbox Then
                WriteToLogFile("Get mail from shared mailbox: " & SharedMailboxEmail)
                mailboxRootFolderId = New FolderId(WellKnownFolderName.MsgFolderRoot, SharedMailboxEmail)
            Else
                WriteToLogFile("Get mail from mailfolder: " & InboxFolder)
                mailboxRootFolderId = New FolderId(WellKnownFolderName.MsgFolderRoot)
            End If


            ' The folder is matched by display name anywhere below the message root. The move
            ' folder for processed mail is found the same way.
            Dim inboxFolderId As FolderId = FindFolderID(service, mailboxRootFolderId, InboxFolder)


            Dim filter
            If eMailfilter = "Unseen" Then
                filter = New SearchFilter.IsEqualTo(EmailMessageSchema.IsRead, False)
            ElseIf eMailfilter = "Seen" Then
                filter = New SearchFilter.IsEqualTo(EmailMessageSchema.IsRead, True)
            ElseIf eMailfilter = "Flagged" Then
                filter = New SearchFilter.IsEqualTo(ItemSchema.Flag, True)
            Else
                'ignore
                filter = ""
            End If
            WriteToLogFile("Set search filter = " & eMailfilter)
            ' Only the filtered results are processed, and each view is capped at 500 items, so a
            ' larger folder is handled over several runs.
            Dim inboxItems As FindItemsResults(Of Item) = service.FindItems(inboxFolderId, filter, New ItemView(500))
            ' This unfiltered query only feeds the OLD/NEW log lines below and does not affect
            ' which mails are processed.
            Dim allItems As FindItemsResults(Of Item) = service.FindItems(inboxFolderId, New ItemView(500))
            For Each inboxItem As Item In allItems.Items
                If inboxItem.DateTimeReceived.Date < Now.AddDays(-2) Then
                    WriteToLogFile("OLD mail")
                    WriteToLogFile(inboxItem.DateTimeReceived.Date & "_" & Now.AddDays(-2))
                Else
                    WriteToLogFile("NEW mail")
                End If
            Next inboxItem
            WriteToLogFile("Start getting emails")
            For Each inboxItem As Item In inboxItems.Items
                ' Binds the full message. This object is later used to mark the mail read, while
                ' inboxItem is reloaded with other property sets.
                Dim email As EmailMessage = EmailMessage.Bind(service, inboxItem.Id)


                ' The first 10 characters of the item id name this mail's body PDF in the merge
                ' list below.
                MailUID = Left(inboxItem.Id.ToString, 10)
                ' Without this clear, files from the previous mail would be merged into the
                ' current one.
                savedFileNames.Clear()
                If email.Subject = Nothing Then
                    OutgoingSMTPsubject = "Nothing"
                Else
                    OutgoingSMTPsubject = email.Subject
                End If

                WriteToLogFile("Subject: " & OutgoingSMTPsubject)
                WriteToLogFile("From: " & email.From.Address.ToString)
                OutgoingSMTPtoAddress = email.From.Address
                WriteToLogFile("Sent: " & email.DateTimeSent.ToString)
                OutgoingSMTPsentdate = email.DateTimeSent
                For Each emailto As EmailAddress In email.ToRecipients
                    WriteToLogFile("To: " & emailto.Address.ToString)
                    ' Each To recipient overwrites MailtoAddress, so after the loop it holds the
                    ' last recipient.
                    MailtoAddress = emailto.Address
                Next emailto

                WriteToLogFile("Try to get bodytext")
                ' Requests the body as plain text instead of HTML, so OutgoingSMTPbody gets
                ' readable text.
                Dim psPropSet As PropertySet = New PropertySet(BasePropertySet.FirstClassProperties)
                psPropSet.RequestedBodyType = BodyType.Text

                inboxItem.Load(psPropSet)
                OutgoingSMTPbody = inboxItem.Body

                'Count attachments in Email
                AttachmentFileCount = email.Attachments.Count
                WriteToLogFile("Attachment Count = " & AttachmentFileCount)
                'List for reply message 
                Dim replyAttachmentFiles As New AttachmentFiles
                replyAttachmentFiles.FileNameHeader = "File Names"
                replyAttachmentFiles.FileStatusHeader = "Status"
                ' The backup switch is read straight from the registry on every mail, not from the
                ' loaded settings.
                If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                    Try
                        WriteToLogFile("Try to save EML file on disk")
                        ' Loads the raw MIME stream so the .eml written below is the complete
                        ' message, including attachments.
                        inboxItem.Load(New PropertySet(ItemSchema.MimeContent))
                        Dim itemmimeContent As MimeContent = inboxItem.MimeContent

                        My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)
                        ' Builds a path such as BackUpeMailPath + profile + "\20240131_" +
                        ' myGUID() + ".eml". String.Format has no placeholders here and just
                        ' returns the joined text.
                        Dim path = String.Format(BackUpeMailPath & emailProfileName & "\" & Format(System.DateTime.Now, "yyyyMMdd_") & myGUID() & ".eml")
                        Using sw As New FileStream(path, FileMode.Create)
                            sw.Write(itemmimeContent.Content, 0, itemmimeContent.Content.Length)
                        End Using
                        WriteToLogFile("Backup email to disk")
                    Catch ex As Exception
                        ' A failed backup is only logged and does not stop processing of the mail.
                        WriteToLogFile("ERROR:" & ex.Message)
                    End Try
                End If
                'Save Email as EML and convert to PDF in the internal temp folder
                If DownloadOption <> "Attachments only" Then
                    ' A fresh folder name for each mail is taken from the first 10 characters of a
                    ' new GUID, for example the 8 hex digits, the first hyphen and one more digit.
                    ' This keeps each mail's mail.eml apart.
                    TMPUIDfolder = Left(Guid.NewGuid().ToString, 10)
                    Try
                        WriteToLogFile("Try to save EML file to TMP\" & TMPUIDfolder & " folder")
                        inboxItem.Load(New PropertySet(ItemSchema.MimeContent))
                        Dim itemmimeContent As MimeContent = inboxItem.MimeContent
                        My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)
                        Dim path = String.Format(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml")
                        Using sw As New FileStream(path, FileMode.Create)
                            sw.Write(itemmimeContent.Content, 0, itemmimeContent.Content.Length)
                        End Using
                        ' Converts the saved .eml into the same TMP subfolder. Errors here are
                        ' logged and the mail still continues to the attachment step.
                        EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                    Catch ex As Exception
                        WriteToLogFile("ERROR:" & ex.Message)
                    End Try
                End If


                ' When the file-type setting is exactly "email", attachments are ignored and only
                ' the message itself is passed on through MoveMerge.
                If eMailattachmentFile = "email" Then
                    WriteToLogFile("Only download email from email")
                    MoveMerge("email only", Nothing)
                    SuccessMail = "1"
                Else
                    If AttachmentFileCount = 0 Then
                        WriteToLogFile("Attachment Count is zero goto next mail")
                    Else
                        WriteToLogFile("Attachment count is " & AttachmentFileCount & " continue get all files")
                        ' Rebinds with only the attachments property set, so the attachment list
                        ' is loaded for the loop.
                        Dim item = EmailMessage.Bind(service, inboxItem.Id, _
                        New PropertySet(ItemSchema.Attachments))
                        For Each attachment As Attachment In item.Attachments
                            Dim fileAttachment As FileAttachment = TryCast(attachment, FileAttachment)
                            ' Non-file attachments, such as embedded items, are only logged.
                            ' IsRead is set on this local object, which is never updated on the
                            ' server.
                            If TypeOf (attachment) Is FileAttachment = False Then
                                WriteToLogFile("Not a correct attachment")
                                item.IsRead = True
                            Else
                                ' Takes up to three characters after the last dot, upper-cases
                                ' them and pads them with "?" to three. "report.pdf" gives "PDF",
                                ' "a.tf" gives "TF?", and a name without a dot such as "README"
                                ' gives "REA" because InStrRev returns 0. The result is then
                                ' looked for as a substring of eMailattachmentFile.
                                If eMailattachmentFile.Contains(UCase(Mid(fileAttachment.Name, InStrRev(fileAttachment.Name, ".", -1, vbBinaryCompare) + 1, 3)).PadRight(3, "?"c)) Then
                                    WriteToLogFile("Try downloading file: " & fileAttachment.Name)

                                    Dim path As String
                                    ' Attachments-only files go straight to the output path. For
                                    ' merge modes they go to a TMP subfolder and are added to the
                                    ' merge list.
                                    If DownloadOption = "Attachments only" Then
                                        path = eMailAttachmentPath & myGUID() & RemoveUnwantedChar(fileAttachment.Name)
                                    Else
                                        'Files to be merged are kept in the TMP folder
                                        path = eMailAttachmentPath & "TMP\" & myGUID() & RemoveUnwantedChar(fileAttachment.Name)
                                        My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                                    End If
                                    ' Marks the mail as having produced at least one accepted
                                    ' file. The flag stays "1" until it is reset at the end of
                                    ' this mail.
                                    SuccessMail = "1"
                                    WriteToLogFile("Save correct attachment file to " & path)
                                    fileAttachment.Load(path)
                                    If DownloadOption <> "Attachments only" Then
                                        'Check whether a tif is downloaded
                                        If UCase(path).Contains(".TIF") Then
                                            WriteToLogFile("Try to convert TIF to PDF")
                                            path = CStr(TIF2PDF.TiffToPDF(path))
                                        End If
                                        savedFileNames.Add(path)
                                    End If
                                    ' Called for every accepted attachment in all download modes,
                                    ' with the final path after any TIF conversion.
                                    CreateMailIndexFile(path)
                                    WriteToLogFile("Add files to list of OK attachments")
                                    ' Records the original attachment name, not the cleaned one,
                                    ' for the reply table.
                                    replyAttachmentFiles.Items.Add(New AttachmentItem(fileAttachment.Name, AttachmentFileStatusOK))
                                Else
                                    ' Rejected types can still be kept in a per-profile folder.
                                    ' They are always listed as NG in the reply either way.
                                    If SaveUnknownAttachment = "1" Then
                                        WriteToLogFile("Save wrong filetype to " & SaveUnknownAttachmentPath & emailProfileName & "\" & myGUID() & RemoveUnwantedChar(fileAttachment.Name))
                                        My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                        fileAttachment.Load(SaveUnknownAttachmentPath & emailProfileName & "\" & myGUID() & RemoveUnwantedChar(fileAttachment.Name))
                                    End If

                                    WriteToLogFile("Try add " & fileAttachment.Name & " to NG attachments")
                                    replyAttachmentFiles.Items.Add(New AttachmentItem(fileAttachment.Name, AttachmentFileStatusNG))
                                End If
                            End If
                        Next attachment

                        ' An empty option or "Attachments only" ends here, because those files
                        ' were already written to their final place.
                        If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                            WriteToLogFile("Downloadoption = " & DownloadOption)
                        Else
                            ' The body PDF path is put at index 0 for "email first page" or
                            ' appended for "email last page". Any other merge option passes only
                            ' the attachments.
                            If DownloadOption = "email and attachments in one file (email first page)" Then
                                savedFileNames.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If
                            If DownloadOption = "email and attachments in one file (email last page)" Then
                                savedFileNames.Insert(savedFileNames.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If

                            MoveMerge(DownloadOption, savedFileNames.ToArray(GetType(String)))

                        End If
                    End If
                End If
                'Set mail to read
                email.IsRead = True
                ' AlwaysOverwrite pushes the read flag even if the server copy changed since it
                ' was bound.
                email.Update(ConflictResolutionMode.AlwaysOverwrite)
                'Delete or move mail
                Try
                    ' Processed mail is either moved to the named folder or hard-deleted, which
                    ' bypasses Deleted Items. A failure here is logged and does not stop the
                    ' autoreply or the next mail.
                    If emailDeleteMove Then
                        WriteToLogFile("Move email to other folder: " & emailDeleteMoveBox)
                        Dim customPropertySet As PropertySet = New PropertySet(BasePropertySet.IdOnly, ItemSchema.Subject, ItemSchema.ParentFolderId)
                        Dim MoveMailFolder As FolderId = FindFolderID(service, mailboxRootFolderId, emailDeleteMoveBox)
                        Dim messageToDelete As EmailMessage = EmailMessage.Bind(service, inboxItem.Id, customPropertySet)
                        messageToDelete.Move(MoveMailFolder)
                    Else
                        WriteToLogFile("Delete email from server")
                        Dim customPropertySet As PropertySet = New PropertySet(BasePropertySet.IdOnly, ItemSchema.Subject, ItemSchema.ParentFolderId)
                        Dim messageToDelete As EmailMessage = EmailMessage.Bind(service, inboxItem.Id, customPropertySet)
                        messageToDelete.Delete(DeleteMode.HardDelete)
                    End If
                Catch ex As Exception
                    WriteToLogFile("ERROR:" & ex.Message)
                End Try
                'Send AutoReply 
                If EnableAutoReply = "1" Then
                    WriteToLogFile("Send an autoreply")
                    'if count > 1 then autoreply template with attachment, else autoreply with text only
                    If AttachmentFileCount > 1 Then
                        SendAutoReplyTemplate(replyAttachmentFiles)
                    Else
                        SendAutoReply()
                    End If
                Else
                    WriteToLogFile("Do not send an autoreply")
                End If
                'reset success value
                SuccessMail = "0"
                WriteToLogFile("Reset successmail value and goto next file")
            Next inboxItem
            ' Cleanup of the move folder runs only when mails are moved rather than deleted and
            ' old-backup deletion is enabled. It also requires DelBackupFilesDateTime to be unset
            ' or earlier than today.
            If CBool(emailDeleteMove) And CBool(eMailDelOldBackupFiles) Then
                If DelBackupFilesDateTime = Nothing Or DelBackupFilesDateTime < Now.Date Then
                    Dim MoveMailFolder As FolderId = FindFolderID(service, mailboxRootFolderId, emailDeleteMoveBox)
                    Dim backupitems As FindItemsResults(Of Item) = service.FindItems(MoveMailFolder, New ItemView(500))
                    For Each inboxItem As Item In backupitems.Items
                        ' With eMailDelOldBackupDays = 30, a mail received 31 days ago is
                        ' hard-deleted. Only the first 500 items in the folder are checked.
                        If inboxItem.DateTimeReceived.Date < Now.AddDays(-eMailDelOldBackupDays) Then
                            WriteToLogFile("Delete OLD mail from backup with subject " & inboxItem.Subject)
                            inboxItem.Delete(DeleteMode.HardDelete)
                        End If
                    Next inboxItem
                End If
            End If
            'reset success value
            WriteToLogFile("Reset successmail value and goto next file")
            SuccessMail = "0"
        Catch ex As Exception
            ' Any unhandled error, such as a failed bind, aborts the remaining mails in this run.
            ' Old-file cleanup below still runs.
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        'Remove old file from the TMP folder and backupfolder 
        WriteToLogFile("Call deleteOldFiles")
        DeleteOldFiles()
        'Done
    End Sub
    ''' <summary>
    ''' Searches the whole folder tree under FolderId and returns the first folder whose display
    ''' name matches exactly, case-sensitively. It returns Nothing when none of the first 500
    ''' folders found matches.
    ''' </summary>
    Public Shared Function FindFolderID(service As ExchangeService, FolderId As FolderId, DisplayName As String) As FolderId

        Dim fvFolderView As FolderView = New FolderView(500)
        ' Only the id and display name are requested, which keeps the deep search result small.
        fvFolderView.PropertySet = New PropertySet(BasePropertySet.IdOnly)
        fvFolderView.PropertySet.Add(FolderSchema.DisplayName)
        fvFolderView.Traversal = FolderTraversal.Deep
        Dim rFolderResult As FindFoldersResults = service.FindFolders(FolderId, fvFolderView)
        For Each fFolder As Folder In rFolderResult
            If fFolder.DisplayName = DisplayName Then
                Return (fFolder.Id)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Strips every character except letters, digits, underscore, dot, "@" and "-". For example "my
    ''' file (1).pdf" becomes "myfile1.pdf", and a name made only of removed characters becomes
    ''' empty.
    ''' </summary>
    Public Shared Function RemoveUnwantedChar(ByVal strIn As String) As String
        Try
            Return (Regex.Replace(strIn, "[^\w\.@-]", ""))
        Catch ex As RegexMatchTimeoutException
            ' On a regex timeout an empty string is returned, so callers build a path ending in
            ' just the myGUID() prefix.
            Return String.Empty
        End Try
    End Function
End Class
