Imports Microsoft.Win32
Imports MimeKit

''' <summary>
''' Tests that run one download pass of the e-mail service against the local mail servers, then
''' check the import, unknown, backup and error folders. The constructor runs Prepare, so the shared
''' working folder and registry settings exist before the service's Globals is first read. Mailboxes
''' and the eMail table are shared by all tests, so a test that leaves a mail unfetched deletes that
''' mail itself.
''' </summary>
Public Class eMailTests
    Public Sub New()
        Prepare()
    End Sub

    ''' <summary>Puts a mail with the data files attached into a maildir folder (new, or cur when seen).</summary>
    Public Shared Function Deliver(ByVal folder As String, ByVal from As String, ByVal subject As String, ParamArray files() As String) As String
        ' Both bodies carry the subject followed by " body text", which is the text later tests
        ' look for in the PDF made from the body.
        Dim body As New BodyBuilder With {.TextBody = subject & " body text", .HtmlBody = "<p>" & subject & " body text</p>"}
        For Each name As String In files
            body.Attachments.Add(DataFile(name))
        Next
        Dim message As New MimeMessage()
        message.From.Add(MailboxAddress.Parse(from))
        message.To.Add(MailboxAddress.Parse("import@example.com"))
        message.Subject = subject
        message.Body = body.ToMessageBody()
        ' The GUID file name keeps repeated deliveries into one maildir folder apart, and a caller
        ' can rename the returned path to add maildir flags such as ":2,S".
        Dim file As String = Path.Combine(folder, Guid.NewGuid().ToString("N") & ".eml")
        Directory.CreateDirectory(folder)
        message.WriteTo(file)
        ' Grants read and write to everyone on the mailbox folder above the given one, so the
        ' servers can move and delete the files; for a delivery into pop3/new, that is the pop3
        ' user folder. X adds execute to folders only.
        Diagnostics.Process.Start("chmod", "-R a+rwX """ & Path.GetDirectoryName(folder) & """").WaitForExit()
        Return file
    End Function

    ''' <summary>Makes the profile the only enabled row of the eMail table; returns its import folder.</summary>
    Public Shared Function AddProfile(ByVal name As String, ByVal type As String, ByVal port As String, ByVal fileType As String, ByVal downloadOption As String, Optional ByVal filter As String = "All", Optional ByVal moveBox As String = "", Optional ByVal sharedMailbox As String = "") As String
        ' The trailing separator matches the form of the folder settings that Folder writes in the
        ' test environment.
        Dim importFolder As String = NewFolder("import-" & name) & "/"
        ' Disabling every earlier row leaves this profile as the only one fetched. A test that
        ' needs two profiles enables the other one again afterwards.
        Execute(Path.Combine(WorkingFolder, "Batch.mdb"), "UPDATE eMail SET Enabled = 0")
        ' The values fill the question marks in order. User name and password are both the profile
        ' name, which names the server's mailbox folder. Graph gets "Inbox" and the others get
        ' "INBOX". A non-empty moveBox turns on both moving and deleting old backups, with a fixed
        ' age of 2 days, so a mail in "Processed" dated ten days back counts as old.
        Execute(Path.Combine(WorkingFolder, "Batch.mdb"), "INSERT INTO eMail (ProfileName, Enabled, SRVtype, MailServer, Port, SSL, UserName, Password, UseSharedMailbox, SharedMailboxEmail, InboxFolder, Filter, DelMove, DeleteMoveBox, DelOldBackupFiles, DelOldBackupDays, FilePath, FileType, DownloadOption) VALUES (?, 1, ?, '127.0.0.1', ?, 0, ?, ?, 0, ?, ?, ?, ?, ?, ?, 2, ?, ?, ?)",
                name, type, port, name, name, sharedMailbox, If(type = "Graph", "Inbox", "INBOX"), filter, moveBox <> "", moveBox, moveBox <> "", importFolder, fileType, downloadOption)
        Return importFolder
    End Function

    ''' <summary>
    ''' The timer is stopped so that only the explicit StartDownload call runs. The assertions after
    ''' each call rely on its work being done by the time it returns.
    ''' </summary>
    Public Shared Sub RunDownload()
        Using service As New Global.eMailService.Service1()
            service.Timer1.Stop()
            service.StartDownload()
        End Using
    End Sub

    ''' <summary>
    ''' Builds the maildir path of a user as Servers/mailboxes/user followed by the parts. An IMAP
    ''' subfolder is a dot-named folder such as ".Processed".
    ''' </summary>
    Private Shared Function Mailbox(ByVal user As String, ByVal ParamArray folder() As String) As String
        Return Path.Combine({Servers, "mailboxes", user}.Concat(folder).ToArray())
    End Function

    Private Shared Function Pages(ByVal pdf As String) As Integer
        Return New iTextSharp.text.pdf.PdfReader(pdf).NumberOfPages
    End Function

    <Fact>
    Public Sub Pop3_SavesTheAttachmentsOfTheFileType_AndDeletesTheMails()
        Dim import As String = AddProfile("pop3", "POP3", Environment.GetEnvironmentVariable("POP3_PORT"), "PDF,TIF", "Attachments only")
        Deliver(Mailbox("pop3", "new"), "alice@example.com", "Pop3 invoices", "invoice-a.pdf", "invoice-b.pdf")
        ' Together the two mails carry three PDFs and one program, and the program is not one of
        ' the accepted types.
        Deliver(Mailbox("pop3", "new"), "bob@example.com", "Pop3 invoice and tool", "invoice-a.pdf", "tool.exe")

        RunDownload()

        ' A .txt file is written beside each of the three saved PDFs.
        Assert.Equal(3, Directory.GetFiles(import, "*.pdf").Length)
        Assert.Equal(3, Directory.GetFiles(import, "*.txt").Length)
        ' The program lands in the unknown folder under the profile's name, because
        ' SaveUnknownAttachment is on.
        Assert.Single(Directory.GetFiles(Path.Combine(WorkingFolder, "unknown", "pop3"), "*tool.exe"))
        ' The backup folder also holds mails from other tests, so only mails whose subject starts
        ' with "Pop3 invoice" are counted; both subjects here do.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(WorkingFolder, "backup", "pop3"), "*.eml").Count(Function(f) File.ReadAllText(f).Contains("Subject: Pop3 invoice")))
        ' POP3 fetching deletes the mails from the server, so neither new nor cur keeps a file.
        Assert.Empty(Directory.GetFiles(Mailbox("pop3", "new")).Concat(Directory.GetFiles(Mailbox("pop3", "cur"))))
    End Sub

    <Fact>
    Public Sub Pop3_AMailWithoutSenderDomainDateOrLongExtension_IsFetched_AndTheTraceLogClosed()
        Dim import As String = AddProfile("pop3", "POP3", Environment.GetEnvironmentVariable("POP3_PORT"), "PDF", "Attachments only")
        Dim notes As String = Path.Combine(NewFolder("notes"), "readme.md")
        File.WriteAllText(notes, "notes")
        ' The sender has no domain, and the notes file has an extension that is not of the PDF
        ' type.
        Dim mail As String = Deliver(Mailbox("pop3", "new"), "scanner", "From the scanner", "invoice-a.pdf", notes)
        ' Dropping every line that starts with "Date: " removes the Date header.
        File.WriteAllLines(mail, File.ReadAllLines(mail).Where(Function(l) Not l.StartsWith("Date: ")))
        ' E-mail logging adds trace listeners. The count taken here is compared after both passes,
        ' so a listener left open by either pass would show up.
        Dim listeners As Integer = Trace.Listeners.Count
        Global.eMailService.Globals.LoggingForemail = "1"
        Try
            RunDownload()
            RunDownload()
        Finally
            ' Cleared in Finally so that later tests run without the e-mail log, even if a run
            ' throws.
            Global.eMailService.Globals.LoggingForemail = Nothing
        End Try

        Assert.EndsWith("invoice-a.pdf", Assert.Single(Directory.GetFiles(import, "*.pdf")))
        Assert.Single(Directory.GetFiles(Path.Combine(WorkingFolder, "unknown", "pop3"), "*readme.md"))
        Assert.Empty(Directory.GetFiles(Mailbox("pop3", "new")).Concat(Directory.GetFiles(Mailbox("pop3", "cur"))))
        Assert.Equal(listeners, Trace.Listeners.Count)
    End Sub

    <Fact>
    Public Sub Imap_MergesTheBodyWithTheAttachments_MovesTheUnseenMails_AndDeletesOldBackups()
        ' The Unseen filter and the "Processed" box make the profile move fetched mails and delete
        ' old backups there. The body goes last in the merged file.
        Dim import As String = AddProfile("imap", "IMAP", Environment.GetEnvironmentVariable("IMAP_PORT"), "PDF,TIF", "email and attachments in one file (email last page)", "Unseen", "Processed")
        Deliver(Mailbox("imap", "new"), "carol@example.com", "Invoice and scan", "invoice-a.pdf", "scan.tif")
        ' The server needs the cur, new and tmp folders to see .Processed as a maildir folder.
        For Each part As String In {"cur", "new", "tmp"}
            Directory.CreateDirectory(Mailbox("imap", ".Processed", part))
        Next
        ' ":2,S" marks the file as seen. Its Date is ten days back, which is older than the 2 days
        ' that AddProfile stores.
        Dim oldBackup As String = Mailbox("imap", ".Processed", "cur", "old-backup:2,S")
        File.WriteAllText(oldBackup, "From: old@example.com" & vbCrLf & "Subject: Old backup" & vbCrLf & "Date: " & Now.AddDays(-10).ToString("r") & vbCrLf & vbCrLf & "Old" & vbCrLf)
        ' Globals keeps its values between tests in one process, so this value is cleared before
        ' the run.
        Global.eMailService.Globals.DelBackupFilesDateTime = Nothing
        Dim seen As String = Deliver(Mailbox("imap", "cur"), "dave@example.com", "Already seen", "invoice-b.pdf")
        ' The seen flag keeps this mail out of the Unseen filter, so it stays in cur while the new
        ' mail is moved.
        File.Move(seen, seen & ":2,S")

        RunDownload()

        Dim merged As String = Assert.Single(Directory.GetFiles(import, "*Merged.pdf"))
        ' The two attachments plus the body give three pages. Because the body comes last, its
        ' text is on page 3.
        Assert.Equal(3, Pages(merged))
        Assert.Contains("Invoice and scan body text", PageText(merged, 3))
        ' The moved mail is the only file left in .Processed/cur, because the old backup was
        ' deleted.
        Assert.Single(Directory.GetFiles(Mailbox("imap", ".Processed", "cur")))
        Assert.False(File.Exists(oldBackup))
        Assert.Single(Directory.GetFiles(Mailbox("imap", "cur")))
    End Sub

    <Fact>
    Public Sub Imap_ATifThatCannotBeConverted_GoesToTheErrorFolder()
        AddProfile("imap", "IMAP", Environment.GetEnvironmentVariable("IMAP_PORT"), "PDF,TIF", "All Attachments in one file (No email)", "Unseen")
        Dim broken As String = Path.Combine(NewFolder("broken"), "broken.tif")
        File.WriteAllText(broken, "not a tif")
        Deliver(Mailbox("imap", "new"), "ivy@example.com", "Broken scan", "invoice-a.pdf", broken)

        RunDownload()

        ' The search covers all subfolders of the e-mail error folder. The file must still hold
        ' its original text, which shows it was moved there unchanged.
        Assert.Equal("not a tif", File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(WorkingFolder, "mailerror"), "*broken.tif", SearchOption.AllDirectories))))
    End Sub

    <Fact>
    Public Sub SeparateFiles_MergeTheBodyWithEachAttachment()
        ' Each attachment is merged with the body as the first page, so two attachments give two
        ' merged files of two pages each.
        Dim import As String = AddProfile("pop3", "POP3", Environment.GetEnvironmentVariable("POP3_PORT"), "PDF", "email and attachments in separate files (email first page)")
        Deliver(Mailbox("pop3", "new"), "alice@example.com", "Two invoices", "invoice-a.pdf", "invoice-b.pdf")

        RunDownload()

        Dim merged As String() = Directory.GetFiles(import, "*Merged.pdf")
        Assert.Equal(2, merged.Length)
        Assert.All(merged, Sub(f) Assert.Equal(2, Pages(f)))
    End Sub

    <Fact>
    Public Sub EmailOnly_ImportsTheBodyAsPdf()
        Dim import As String = AddProfile("pop3", "POP3", Environment.GetEnvironmentVariable("POP3_PORT"), "email", "email only")
        Deliver(Mailbox("pop3", "new"), "erin@example.com", "Body only", "invoice-a.pdf")
        ' A subject that no file name can hold whole.
        Deliver(Mailbox("pop3", "new"), "erin@example.com", "Invoice 12/2026", "invoice-a.pdf")

        RunDownload()

        ' Each mail gives one body PDF, including the mail whose subject has a slash. The check on
        ' its text shows the body was rendered.
        Dim bodies As String() = Directory.GetFiles(import, "*_mail.PDF")
        Assert.Equal(2, bodies.Length)
        Assert.All(bodies, Sub(body) Assert.Equal(1, Pages(body)))
        Assert.Contains(bodies, Function(body) PageText(body, 1).Contains("Invoice 12/2026 body text"))
    End Sub

    <Fact>
    Public Sub BatchFileProfile_SavesTheAttachmentIntoTheBatchQueueWatchFolder()
        ' The file type here is a file name, which sends that attachment to the BatchQueue watch
        ' folder read back from the registry.
        AddProfile("batchlist", "IMAP", Environment.GetEnvironmentVariable("IMAP_PORT"), "BatchList.txt", "Attachments only")
        Dim list As String = Path.Combine(WorkingFolder, "BatchList.txt")
        File.WriteAllText(list, "someone@example.com")
        Deliver(Mailbox("batchlist", "new"), "frank@example.com", "Batch list please", list)
        Dim watched As String = Path.Combine(Registry.GetValue(ConfigKey & "\BatchQueue", "WatchFolder", Nothing), "BatchList.txt")

        RunDownload()

        Assert.Equal("someone@example.com", File.ReadAllText(watched))
        File.Delete(watched)
    End Sub

    <Fact>
    Public Sub StartDownload_WithoutCheckStartOK_FetchesNothing()
        AddProfile("pop3", "POP3", Environment.GetEnvironmentVariable("POP3_PORT"), "PDF", "Attachments only")
        Dim mail As String = Deliver(Mailbox("pop3", "new"), "gina@example.com", "Not yet", "invoice-a.pdf")
        ' The Engine's CheckStartOK value blocks the whole download. It is set back in Finally so
        ' later tests can fetch again.
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Auto Import - Folder\Engine", "CheckStartOK", "0")
        Try
            RunDownload()
        Finally
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Auto Import - Folder\Engine", "CheckStartOK", "1")
        End Try

        ' The mail is still in new, so nothing was fetched. It is deleted so the next test on the
        ' same mailbox does not fetch it.
        Assert.True(File.Exists(mail))
        File.Delete(mail)
    End Sub

    <Fact>
    Public Sub StartDownload_WhileADownloadRuns_StartsNoOther()
        AddProfile("pop3", "POP3", Environment.GetEnvironmentVariable("POP3_PORT"), "PDF", "Attachments only")
        Dim mail As String = Deliver(Mailbox("pop3", "new"), "hank@example.com", "During a run", "invoice-a.pdf")
        ' The Engine's value is "1", but a download is still running.
        Global.eMailService.Globals.CheckStartOK = "0"
        Try
            RunDownload()
        Finally
            Global.eMailService.Globals.CheckStartOK = "1"
        End Try

        ' The same check as above, this time with only the in-memory CheckStartOK at "0".
        Assert.True(File.Exists(mail))
        File.Delete(mail)
    End Sub
End Class

''' <summary>
''' Replies go out through the local SMTP server, and MailsTo reads what that server delivered for
''' an address.
''' </summary>
Public Class AutoReplyTests
    Public Sub New()
        Prepare()
    End Sub

    <Fact>
    Public Sub Replies_TellEachSenderWhatWasImported_ButNotThoseOnTheDoNotReplyList()
        eMailTests.AddProfile("replies", "IMAP", Environment.GetEnvironmentVariable("IMAP_PORT"), "PDF", "Attachments only")
        Dim inbox As String = Path.Combine(Servers, "mailboxes", "replies", "new")
        eMailTests.Deliver(inbox, "one.pdf@example.com", "One invoice", "invoice-a.pdf")
        eMailTests.Deliver(inbox, "only.exe@example.com", "Only a program", "tool.exe")
        eMailTests.Deliver(inbox, "three.files@example.com", "Three files", "invoice-a.pdf", "invoice-b.pdf", "tool.exe")
        ' Both are listed for failure replies only.
        Execute(Path.Combine(WorkingFolder, "Batch.mdb"), "INSERT INTO DoNotReplyList (Reply_email, Reply_Success, Reply_Failed) VALUES ('only.exe@example.com', 'False', 'True'), ('one.pdf@example.com', 'False', 'True')")

        ' For both listed senders, the list blocks only failure replies. The invoice sender's mail
        ' imports fine and still gets its success reply. The program-only sender's mail fails and
        ' gets no reply.
        eMailTests.RunDownload()

        Dim success As String = Assert.Single(MailsTo("one.pdf@example.com"))
        Assert.Contains("Subject: Re: One invoice", success)
        Assert.Contains("were received and imported", success)
        Assert.Empty(MailsTo("only.exe@example.com"))
        ' A sender who is not on the list and has a mixed result gets a reply with a table giving
        ' each file and its status.
        Dim listing As String = Assert.Single(MailsTo("three.files@example.com"))
        Assert.Contains("Subject: Re: Three files", listing)
        Assert.Contains("<tr><th>File Names</th><th>Status</th></tr>", listing)
        Assert.Contains("<tr><td>invoice-b.pdf</td><td>File is ok and imported</td></tr>", listing)
        Assert.Contains("<tr><td>tool.exe</td><td>Wrong filetype, file is not imported</td></tr>", listing)
    End Sub

    <Fact>
    Public Sub AMailWithNothingImported_GetsTheFailureReply()
        eMailTests.AddProfile("replies", "IMAP", Environment.GetEnvironmentVariable("IMAP_PORT"), "PDF", "Attachments only")
        eMailTests.Deliver(Path.Combine(Servers, "mailboxes", "replies", "new"), "failed@example.com", "Wrong type", "tool.exe")

        eMailTests.RunDownload()

        Assert.Contains("No file of it could be imported", Assert.Single(MailsTo("failed@example.com")))
    End Sub
End Class

''' <summary>
''' Here MailServer is a file URI to a local folder tree. Each mail is an .eml file there, and an
''' empty ".read" file beside it marks it as read.
''' </summary>
Public Class EwsTests
    Public Sub New()
        Prepare()
    End Sub

    <Fact>
    Public Sub Ews_FetchesTheUnreadMailsOfTheFolder_AndMovesThem()
        Dim mailbox As String = NewFolder("ews")
        Dim import As String = eMailTests.AddProfile("ews", "EWS", "0", "PDF", "All Attachments in one file (No email)", "Unseen", "Processed")
        ' Points the profile at the local folder and at the Scans folder under Inbox, replacing
        ' the address that AddProfile stored.
        Execute(Path.Combine(WorkingFolder, "Batch.mdb"), "UPDATE eMail SET MailServer = ?, InboxFolder = 'Scans' WHERE ProfileName = 'ews'", New Uri(mailbox).AbsoluteUri)
        Dim inbox As String = Path.Combine(mailbox, "Inbox", "Scans")
        Directory.CreateDirectory(Path.Combine(mailbox, "Processed"))
        Dim unread As String = eMailTests.Deliver(inbox, "harry@example.com", "Two for EWS", "invoice-a.pdf", "invoice-b.pdf")
        Dim read As String = eMailTests.Deliver(inbox, "ian@example.com", "Read before", "invoice-a.pdf")
        ' The empty ".read" file marks this mail as read, so the Unseen filter skips it.
        File.WriteAllText(read & ".read", "")

        eMailTests.RunDownload()

        ' Both PDFs of the unread mail end up in one two-page file.
        Assert.Equal(2, New iTextSharp.text.pdf.PdfReader(Assert.Single(Directory.GetFiles(import, "*Merged.pdf"))).NumberOfPages)
        Dim moved As String = Path.Combine(mailbox, "Processed", Path.GetFileName(unread))
        ' The unread mail is moved to Processed together with a ".read" marker, so it is marked
        ' read as well.
        Assert.True(File.Exists(moved))
        Assert.True(File.Exists(moved & ".read"))
        Assert.Equal({read}, Directory.GetFiles(inbox, "*.eml"))
        Assert.Single(MailsTo("harry@example.com"))
    End Sub
End Class

''' <summary>
''' The service's Graph client talks to the local server at GraphBaseUrl, which serves the mailbox
''' named by the profile's shared mailbox.
''' </summary>
Public Class GraphTests
    Public Sub New()
        Prepare()
    End Sub

    <Fact>
    Public Sub Graph_SavesTheAttachmentsOfTheFileType_MarksTheMailsRead_AndReplies()
        ' The shared mailbox "graph" selects the server's mailbox folder, while the folders named
        ' by the profile use "graph-mail".
        Dim import As String = eMailTests.AddProfile("graph-mail", "Graph", "0", "PDF,TIF", "Attachments only", sharedMailbox:="graph")
        Dim inbox As String = Path.Combine(Servers, "mailboxes", "graph")
        eMailTests.Deliver(Path.Combine(inbox, "new"), "graph.files@example.com", "Graph invoices", "invoice-a.pdf", "invoice-b.pdf", "tool.exe")
        ' The subject is empty, and the reply to this mail is titled "Re: Nothing".
        eMailTests.Deliver(Path.Combine(inbox, "new"), "graph.scan@example.com", "", "scan.tif")
        ' A mail of another folder is not fetched.
        For Each part As String In {"cur", "tmp"}
            Directory.CreateDirectory(Path.Combine(inbox, ".Archive", part))
        Next
        ' The profile reads only the Inbox, so this archived mail must stay unfetched.
        Dim archived As String = eMailTests.Deliver(Path.Combine(inbox, ".Archive", "new"), "graph.archive@example.com", "Archived", "invoice-a.pdf")

        eMailTests.RunDownload()

        ' The regex strips a leading prefix of one or two digits followed by five hex characters.
        ' For example, "7a0f3binvoice-a.pdf" becomes "invoice-a.pdf", after which each attachment
        ' shows its .txt beside it.
        Assert.Equal({"invoice-a.pdf", "invoice-a.txt", "invoice-b.pdf", "invoice-b.txt", "scan.tif", "scan.txt"}, Directory.GetFiles(import).Select(Function(f) System.Text.RegularExpressions.Regex.Replace(Path.GetFileName(f), "^\d{1,2}[0-9a-f]{5}", "")).OrderBy(Function(f) f))
        Assert.EndsWith("tool.exe", Assert.Single(Directory.GetFiles(Path.Combine(WorkingFolder, "unknown", "graph-mail"))))
        Assert.Empty(Directory.GetFiles(Path.Combine(inbox, "new")))
        ' Fetched mails move from new to cur with the seen flag, which is how the server records
        ' them as marked read.
        Assert.All(Directory.GetFiles(Path.Combine(inbox, "cur")), Sub(f) Assert.EndsWith(":2,S", f))
        Assert.Contains("<tr><td>tool.exe</td><td>Wrong filetype, file is not imported</td></tr>", Assert.Single(MailsTo("graph.files@example.com")))
        Assert.Contains("Subject: Re: Nothing", Assert.Single(MailsTo("graph.scan@example.com")))
        Assert.True(File.Exists(archived))
    End Sub

    <Fact>
    Public Sub Graph_MergesTheBodyPdfFirst_WithTheAttachments()
        Dim import As String = eMailTests.AddProfile("graph-body", "Graph", "0", "PDF,TIF", "email and attachments in one file (email first page)", sharedMailbox:="graphbody")
        eMailTests.Deliver(Path.Combine(Servers, "mailboxes", "graphbody", "new"), "graph.body@example.com", "Graph body", "invoice-a.pdf", "scan.tif")

        eMailTests.RunDownload()

        Dim merged As String = Assert.Single(Directory.GetFiles(import, "*Merged.pdf"))
        Assert.Equal(3, New iTextSharp.text.pdf.PdfReader(merged).NumberOfPages)
        Assert.Contains("Graph body body text", PageText(merged, 1))
        ' The import path ends with a separator, so this checks that no TMP folder is left inside
        ' the import folder.
        Assert.False(Directory.Exists(import & "TMP"))
    End Sub

    <Fact>
    Public Sub AnUnreachableGraphServer_IsLogged_AndTheNextProfileIsFetched()
        ' The AddProfile call for pop3 disables this row, so it is enabled again below, leaving
        ' both profiles enabled.
        eMailTests.AddProfile("graph", "Graph", "0", "PDF", "Attachments only")
        Dim import As String = eMailTests.AddProfile("pop3", "POP3", Environment.GetEnvironmentVariable("POP3_PORT"), "PDF", "Attachments only")
        Execute(Path.Combine(WorkingFolder, "Batch.mdb"), "UPDATE eMail SET Enabled = 1 WHERE ProfileName = 'graph'")
        eMailTests.Deliver(Path.Combine(Servers, "mailboxes", "pop3", "new"), "after.graph@example.com", "After Graph", "invoice-a.pdf")
        ' The day's e-mail log, named by year, month and day without zero padding.
        Dim log As String = Path.Combine(WorkingFolder, "Logs", $"{Now.Year}-{Now.Month}-{Now.Day}-email.log")
        ' Lines already in the log from earlier tests are counted and skipped, so only this run's
        ' lines are examined.
        Dim logged As Integer = If(File.Exists(log), File.ReadAllLines(log).Length, 0)
        ' No Graph server answers at this address. The registry value is read back into Globals in
        ' Finally.
        Global.eMailService.Globals.GraphBaseUrl = "http://127.0.0.1:9/v1.0"
        Try
            eMailTests.RunDownload()
        Finally
            Global.eMailService.Globals.GraphBaseUrl = Registry.GetValue(ConfigKey, "GraphBaseUrl", Nothing)
        End Try

        ' The lines from the one ending "email type is Graph" up to the one ending "email type is
        ' POP3" form the Graph profile's part. This relies on the Graph profile being logged
        ' before POP3.
        Dim graphPart As String() = File.ReadAllLines(log).Skip(logged).SkipWhile(Function(l) Not l.EndsWith("email type is Graph")).TakeWhile(Function(l) Not l.EndsWith("email type is POP3")).ToArray()
        Assert.NotEmpty(graphPart)
        Assert.Contains(graphPart, Function(l) l.Contains(" ERROR: "))
        ' The POP3 profile is still fetched after the Graph error.
        Assert.Single(Directory.GetFiles(import, "*.pdf"))
    End Sub
End Class
