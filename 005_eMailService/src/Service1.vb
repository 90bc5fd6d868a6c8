Imports System.Data.OleDb
Imports System.IO
Imports System
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Limilabs.Client.IMAP
Imports Limilabs.Client
Imports Limilabs.Mail
Imports Limilabs.Client.POP3
Imports Limilabs.Mail.MIME
Imports Limilabs.Mail.Headers
Imports System.Collections

''' <summary>
''' Windows service that, on each timer tick, reads every mail profile row from the eMail table in
''' Batch.mdb and fetches that profile's mail over POP3, IMAP, EWS or Graph. Settings pass between
''' methods through shared variables, not parameters, so a profile's values must be loaded before
''' its download method runs.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' InitializeComponent creates Timer1 already enabled with a 60000 ms interval and sets the
    ''' service name, so the timer is running before OnStart is called.
    ''' </summary>
    Sub New()
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' OnStart swaps the designer's 60000 ms for eMailSyncTime, which System.Timers.Timer reads as
    ''' milliseconds. Setting Interval on an enabled timer restarts its count, so the next tick
    ''' comes one full eMailSyncTime after start.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        SharedSubs.WriteToLogFile("Timer is enabled and set to" & eMailSyncTime)
        Timer1.Enabled = True
        Timer1.Interval = eMailSyncTime

    End Sub
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.

    End Sub
    ''' <summary>
    ''' Runs one pass over all profiles in table order. For each row it copies the columns into the
    ''' shared settings, then dispatches on SRVtype. A failure while opening or reading the database
    ''' ends the whole pass and goes to the event log.
    ''' </summary>
    Public Sub StartDownload()

        ' CheckStartOK is "0" while a download runs; a new one starts only when the Engine's value
        ' in the registry is "1" too.
        If CheckStartOK = "1" And My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Auto Import - Folder\Engine", "CheckStartOK", Nothing) = "1" Then
            SharedSubs.WriteToLogFile("CheckStartOK = 1 then start download email")
            ' Cleared before any work. A tick that fires while this pass is still running then
            ' logs and leaves instead of starting a second pass over the same mailboxes.
            CheckStartOK = "0"
        Else
            SharedSubs.WriteToLogFile("CheckStartOK = 0, do NOT start downloading email")
            Exit Sub
        End If


        Dim conn As OleDbConnection = Nothing
        Try
            'Connect to db and read the email table
            SharedSubs.WriteToLogFile("Try open batch.mdb")
            Dim da As OleDbDataAdapter = Nothing
            ' The Jet 4.0 OLE DB provider is 32-bit only, so the process must run as 32-bit to
            ' open this file. WorkingFolder is joined with a backslash here.
            conn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + WorkingFolder + "\Batch.mdb;")
            conn.Open()
            da = New OleDbDataAdapter("select * from eMail", conn)
            Dim ds As New DataSet()
            ' Fill reads the whole table into memory first, so the loop works from that snapshot.
            ' select * with no ORDER BY leaves the row order to the database.
            da.Fill(ds)
            For Each row As DataRow In ds.Tables(0).Rows
                'Set the all the email paramaters from table
                eMailServer = row("MailServer")
                eMailType = row("SRVtype")
                eMailPort = row("Port")
                eMailUsername = row("UserName")
                eMailPassword = row("Password")
                eMailAttachmentPath = row("FilePath")
                eMailattachmentFile = row("FileType")
                eMailSSLonoff = row("SSL")
                emailProfileName = row("ProfileName")
                InboxFolder = row("InboxFolder")
                eMailfilter = row("Filter")
                emailDeleteMove = row("DelMove")
                emailDeleteMoveBox = row("DeleteMoveBox")
                DownloadOption = row("DownloadOption")
                UseSharedMailbox = row("UseSharedMailbox")
                SharedMailboxEmail = row("SharedMailboxEmail")
                eMailDelOldBackupFiles = row("DelOldBackupFiles")
                eMailDelOldBackupDays = row("DelOldBackupDays")
                'Check if profile is enabled
                If row("Enabled") = False Then
                    SharedSubs.WriteToLogFile("email profile is disabled, not imported")
                    ' Jumps to the label at the end of the loop body, so a skipped profile still
                    ' logs before the next row.
                    GoTo nextrow
                End If
                'Start mailprotocol
                If eMailType = "POP3" Then
                    SharedSubs.WriteToLogFile("email type is POP3")
                    POP3download()
                ElseIf eMailType = "IMAP" Then
                    SharedSubs.WriteToLogFile("email type is IMAP")
                    iMAPdownload()
                ElseIf eMailType = "EWS" Then
                    SharedSubs.WriteToLogFile("email type is EWS")
                    EWS.Download()
                ElseIf eMailType = "Graph" Then
                    SharedSubs.WriteToLogFile("email type is Graph")
                    Try
                        Dim graphDownload As New Graph
                        ' Wait blocks the timer thread until the async work ends and wraps any
                        ' failure in an AggregateException; GetBaseException in the handler pulls
                        ' out the innermost error for the log. LoadGraphClient runs on an instance
                        ' and must finish before DownloadGraphMailAsync, which is called on the
                        ' Graph type itself.
                        graphDownload.LoadGraphClient().Wait()
                        Graph.DownloadGraphMailAsync().Wait()
                    Catch ex As Exception
                        SharedSubs.WriteToLogFile("ERROR: " & ex.GetBaseException().Message)
                    End Try
                Else
                    SharedSubs.WriteToLogFile("No emailtype found, eMailType = " & eMailType)
                End If
nextrow:
                SharedSubs.WriteToLogFile("goto next row in DB")
            Next
            'Set deletion old filedate
            DelBackupFilesDateTime = Now.Date
            conn.Close()
            conn.Dispose()
            conn = Nothing

        Catch ex As Exception
            ' A database or loop failure is written to the event log with id 8002; POP3download
            ' and iMAPdownload use 8003 and 8004, so the id shows which stage failed.
            Dim errorLog As EventLog = New EventLog(sLog, _
                                                          sMachine, sSource)
            errorLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8002)
            SharedSubs.WriteToLogFile("ERROR: " & ex.Message)
            ' On success the connection was already closed and set to Nothing above, so this only
            ' closes one left open by an exception.
            If Not conn Is Nothing Then conn.Close()
        End Try
        SharedSubs.WriteToLogFile("Set CheckStartOK to 1")
        ' This sits after the Try, so the flag returns to "1" after success and after a caught
        ' error alike. Later ticks are not shut out by one failed pass.
        CheckStartOK = "1"
    End Sub
    ''' <summary>
    ''' Fetches every message in the current profile's POP3 mailbox. For each one it fills the
    ''' OutgoingSMTP values the autoreply uses, may back up the raw mail, writes mail.eml for
    ''' conversion and saves matching attachments. It then merges per DownloadOption, deletes the
    ''' message and sends the autoreply.
    ''' </summary>
    Sub POP3download()
        'Declarationa
        Dim attachments As New ArrayList
        Dim TraceLog As MyListener = Nothing


        '----------------------
        'Logging POP3 ACTIVITY
        '----------------------
        If LoggingForemail = "1" Then
            Log.Enabled = True
            ' One trace file name per calendar day, built from year, month and day joined with
            ' hyphens and no zero padding. All passes of one day use the same name. LogPath must
            ' end with a separator.
            TraceLog = New MyListener(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-POP3TraceLog.log")
            Trace.Listeners.Add(TraceLog)
            Trace.AutoFlush = True
        End If

        '-------------------------------------
        'START DOWNLOADING ALL UNREAD EMAIL
        '-------------------------------------
        Try
            SharedSubs.WriteToLogFile("Try POP3 download")

            Using pop3Client As New Pop3()
                'POP3 mailserver
                'Gmail with ssl : pop.gmail.com 995

                'if self signed is activated then ACCEPT any certificate from mailserver
                If AcceptSelfSigned = "1" Then
                    AddHandler pop3Client.ServerCertificateValidate, AddressOf ValidateCertificate
                End If
                'Connect with or without SSL
                If eMailSSLonoff = True Then
                    SharedSubs.WriteToLogFile("POP3 SSL is on")
                    pop3Client.ConnectSSL(eMailServer, eMailPort)
                Else
                    SharedSubs.WriteToLogFile("POP3 SSL is off")
                    pop3Client.Connect(eMailServer, eMailPort)
                End If

                pop3Client.UseBestLogin(eMailUsername, eMailPassword)

                ' POP3 keeps no read/unread state, so GetAll returns the UID of every message on
                ' the server. Each one is processed and then deleted, whatever its content.
                Dim uids As List(Of String) = pop3Client.GetAll()

                SharedSubs.WriteToLogFile("Try downloading all emails")

                For Each uid As String In uids
                    'Get UID mailserver
                    MailUID = uid
                    attachments.Clear()
                    'Get email
                    Dim email As IMail = New MailBuilder().CreateFromEml(pop3Client.GetMessageByUID(uid))

                    'Get sender and subject for autoreply
                    SharedSubs.WriteToLogFile("get mail")
                    ' With several From or To addresses the loop keeps the last one. With none,
                    ' the value left from the previous message stays in place.
                    For Each mailbox In email.From
                        OutgoingSMTPtoAddress = mailbox.Address
                        SharedSubs.WriteToLogFile("From: " & OutgoingSMTPtoAddress)
                    Next

                    'Get TO address
                    For Each mailbox As MailBox In email.To
                        MailtoAddress = mailbox.Address
                        SharedSubs.WriteToLogFile("To: " & MailtoAddress)
                    Next

                    'Check if subject is empty
                    If email.Subject = Nothing Then
                        ' In Visual Basic, comparing a string with Nothing is also true for an
                        ' empty string, so both a missing and an empty subject become the text
                        ' "Nothing".
                        OutgoingSMTPsubject = "Nothing"
                    Else
                        OutgoingSMTPsubject = email.Subject
                    End If
                    SharedSubs.WriteToLogFile("Subject: " & OutgoingSMTPsubject)
                    OutgoingSMTPbody = email.GetBodyAsText
                    ' A message without a usable Date header yields DateTime.MinValue here rather
                    ' than throwing.
                    OutgoingSMTPsentdate = email.Date.GetValueOrDefault()
                    SharedSubs.WriteToLogFile("Sent: " & OutgoingSMTPsentdate)
                    ' Counts every attachment, matching or not; the autoreply step uses the
                    ' template form when this is above 1.
                    AttachmentFileCount = email.Attachments.Count

                    '---------------------------------------------
                    'Add items in listview for counting attachments
                    '---------------------------------------------
                    Dim replyAttachmentFiles As New AttachmentFiles
                    ' A new list per message, holding one OK or NG row per attachment for the
                    ' template autoreply.
                    replyAttachmentFiles.FileNameHeader = "File Names"
                    replyAttachmentFiles.FileStatusHeader = "Status"

                    ''''''''''''''''''''''''''
                    'DOWNLOAD COMPLETE MAIL
                    ''''''''''''''''''''''''''
                    If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                        ' The message is fetched from the server again for the backup, and once
                        ' more for the EML copy below, instead of reusing the bytes parsed above.
                        Dim bytes As Byte() = pop3Client.GetMessageByUID(uid)

                        My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)

                        ' The concatenated path becomes the format string and {0} takes the UID.
                        ' Example: BackUpeMailPath "D:\Backup\", profile "Sales" and UID "42" give
                        ' D:\Backup\Sales\ plus today as yyyyMMdd plus _42.eml. BackUpeMailPath
                        ' needs its trailing backslash, and a brace in any part of the path makes
                        ' String.Format throw.
                        Dim filePath As String = String.Format(BackUpeMailPath & emailProfileName & "\" & Format(Date.Now, "yyyyMMdd") & "_{0}.eml", uid)

                        File.WriteAllBytes(filePath, bytes)

                        SharedSubs.WriteToLogFile("Backup mail to disk")
                    End If

                    ' '''''''''''''''''''''''
                    ' 'SAVE EML TO DISK
                    ' '''''''''''''''''''''''
                    If DownloadOption <> "Attachments only" Then
                        ' A fresh folder per message, named with the first 10 characters of a
                        ' GUID: 8 hex digits, a hyphen and one more hex digit. Two messages in one
                        ' pass therefore don't share mail.eml.
                        TMPUIDfolder = Left(Guid.NewGuid().ToString(), 10)

                        Dim bytes As Byte() = pop3Client.GetMessageByUID(uid)
                        Try
                            My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)

                            ' The format string has no placeholder, so the UID argument is ignored
                            ' and the file is always mail.eml inside the per-message folder. A
                            ' failure here is only logged, and the message goes on to attachment
                            ' handling.
                            Dim filePath As String = String.Format(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", uid)
                            File.WriteAllBytes(filePath, bytes)
                            'eml2pdf
                            SharedSubs.WriteToLogFile("Save EML to disk for conversion")
                            SharedSubs.EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                        Catch ex As Exception
                            SharedSubs.WriteToLogFile("ERROR: " & ex.Message)
                        End Try
                    End If


                    'save attachment if exist and is pdf
                    If eMailattachmentFile = "email" Then
                        ' A FileType of "email" means attachments are never examined. Only the
                        ' mail itself goes to MoveMerge, SuccessMail is set, and the jump lands at
                        ' the server delete and the autoreply.
                        SharedSubs.WriteToLogFile("Only download email from email")
                        'Merge email to one or two PDF and send to watched folder of import
                        TMPmove_merge.MoveMerge("email only", Nothing)
                        'set succesmail to 1 for sending autoreply
                        SuccessMail = "1"
                        GoTo skipatt
                    End If

                    If True Then
                        For Each attachment As MimeData In email.Attachments
                            '=================================================================================================
                            'TRY TO IMPORT BATCHDELETE, if filename is batchlist or batchdelete then always save it to disk
                            '=================================================================================================
                            If eMailattachmentFile = "BatchList.txt" Or eMailattachmentFile = "BatchDelete.txt" Then
                                ' The test is on the profile's FileType setting, not on the
                                ' attachment's name. With FileType set to BatchList.txt or
                                ' BatchDelete.txt, every attachment of the mail goes to the
                                ' BatchQueue watch folder under its safe file name. The folder
                                ' value is joined directly, so it needs a trailing backslash.
                                ' These files neither set SuccessMail nor add a reply row.
                                SharedSubs.WriteToLogFile("Found BatchList.txt or BatchDelete.txt, move to WatchedFolder for BatchDelete")
                                Dim IncomingWatchfolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "WatchFolder", Nothing)
                                Try
                                    attachment.Save(IncomingWatchfolder & attachment.SafeFileName)
                                Catch ex As Exception
                                    SharedSubs.WriteToLogFile("ERROR: " & ex.Message)
                                End Try
                            ElseIf eMailattachmentFile.Contains(UCase(Mid(attachment.FileName, InStrRev(attachment.FileName, ".") + 1, 3)).PadRight(3, "?"c)) Then
                                '=================================================================================================
                                'IMPORT ATTACHMENTS
                                '=================================================================================================
                                'Check if filetype attach is the same as in table? If so then download if not then ignore attachment
                                SharedSubs.WriteToLogFile("Try downloading file: " & attachment.FileName)
                                ' The ElseIf takes up to three characters after the last dot,
                                ' upper-cases them, pads them to three with '?' and searches
                                ' FileType for the result. Examples: scan.pdf gives PDF,
                                ' photo.jpeg gives JPE, a.gz gives GZ?, and a name with no dot
                                ' gives its first three characters. The search is case-sensitive,
                                ' so FileType must hold upper-case extensions such as PDF;TIF.
                                Dim attachmentPath As String
                                ' In Attachments only mode, files go straight into
                                ' eMailAttachmentPath and are not listed for a merge. Otherwise
                                ' they go to its TMP subfolder and their paths are collected. The
                                ' GUID prefix keeps equal names apart, and eMailAttachmentPath
                                ' must end with a backslash.
                                If DownloadOption = "Attachments only" Then
                                    'save pdf's in rootfolder 
                                    attachmentPath = eMailAttachmentPath & UniqueGUID.myGUID() & attachment.SafeFileName
                                Else
                                    'save pdf's in tmp folder. For merge, read, rename and move.
                                    attachmentPath = eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID() & attachment.SafeFileName
                                    ' CreateDirectory does nothing when the folder exists, so
                                    ' calling it for every attachment is harmless; it only has to
                                    ' run before the save below.
                                    My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                                    attachments.Add(attachmentPath)
                                End If
                                attachment.Save(attachmentPath)
                                ' Set only when an attachment matched, so a mail whose attachments
                                ' all took the NG route leaves SuccessMail at 0 for the autoreply.
                                SuccessMail = "1"
                                SharedSubs.WriteToLogFile("Download attachment with correct filetype to " & attachmentPath)
                                'Create index file for web-enable 
                                SharedSubs.CreateMailIndexFile(attachmentPath)
                                'attachment downloaded so add status
                                replyAttachmentFiles.Items.Add(New AttachmentItem(attachment.FileName, AttachmentFileStatusOK))
                            Else
                                '=================================================================================================
                                'WRONG FILETYPE DETECTED
                                '=================================================================================================
                                'Save attachment if selected
                                If SaveUnknownAttachment = "1" Then
                                    ' Non-matching attachments are kept, if configured, in a
                                    ' per-profile folder with a GUID prefix. They never reach the
                                    ' merge list.
                                    My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                    attachment.Save(SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID() & attachment.SafeFileName)
                                    SharedSubs.WriteToLogFile("Save unknown attachment to disk")
                                End If
                                'attachment is wrong file type but needs to be send in autoreply.
                                replyAttachmentFiles.Items.Add(New AttachmentItem(attachment.FileName, AttachmentFileStatusNG))
                            End If
                            SharedSubs.WriteToLogFile("Get next attachment")
                        Next

                        '=================================================================================================
                        'CREATE PDF
                        '=================================================================================================
                        ' pdf inserten and email.pdf created in TMP folder
                        ' save pdf's in tmp folder.
                        If DownloadOption = "" Or DownloadOption = "Attachments only" Then GoTo skipatt
                        ' An empty or Attachments only option already jumped past the merge. For
                        ' the two one-file options, the body PDF path
                        ' eMailAttachmentPath\TMP\<MailUID>_BODY.pdf goes in at index 0 or at
                        ' index Count. For example, [a,b] becomes [body,a,b] or [a,b,body]. Any
                        ' other option passes the list unchanged.
                        If DownloadOption = "email and attachments in one file (email first page)" Then
                            attachments.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                        End If
                        If DownloadOption = "email and attachments in one file (email last page)" Then
                            attachments.Insert(attachments.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                        End If
                        'Merge email to one or two PDF and send to watched folder of import
                        TMPmove_merge.MoveMerge(DownloadOption, attachments.ToArray(GetType(System.String)))
                    End If
skipatt:

                    'Mark for deletion on server
                    SharedSubs.WriteToLogFile("Delete mail on server")
                    ' Every processed message is marked for deletion, whether or not anything was
                    ' saved. Under the POP3 protocol, marked deletions are carried out only when
                    ' the session ends with QUIT.
                    pop3Client.DeleteMessageByUID(uid)
AUTOREPLY:
                    'Send auto reply 
                    If EnableAutoReply = "1" Then
                        SharedSubs.WriteToLogFile("Send an autoreply")
                        ' More than one attachment sends the template reply with the OK/NG table;
                        ' zero or one attachment sends the plain reply.
                        If AttachmentFileCount > 1 Then
                            SharedSubs.SendAutoReplyTemplate(replyAttachmentFiles)
                        Else
                            SharedSubs.SendAutoReply()
                        End If
                    Else
                        SharedSubs.WriteToLogFile("Do not send autoreply")
                    End If

                    ' Reset per message so the next message starts with no success recorded.
                    SuccessMail = "0"
                    SharedSubs.WriteToLogFile("Reset successmail trigger and go to next mail")
                Next uid

                pop3Client.Close()
                SuccessMail = "0"

            End Using
        Catch ex As Exception
            Dim errorLog As EventLog = New EventLog(sLog, _
                                                          sMachine, sSource)
            errorLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8003)
            SharedSubs.WriteToLogFile("ERROR: " & ex.Message)
        End Try

        '-------------------------
        'Delete old backup files
        '-------------------------
        SharedSubs.WriteToLogFile("Call delete old files")
        ' Placed after the Try, so it runs even when connecting or a message failed.
        SharedSubs.DeleteOldFiles()
        ' The trace listener of this run is closed, so the next run adds its own.
        If Not TraceLog Is Nothing Then Trace.Listeners.Remove(TraceLog) : TraceLog.Close()

    End Sub

    ''' <summary>
    ''' Same per-message flow as POP3download, with extra IMAP steps. It adds an optional
    ''' shared-mailbox login, a chosen folder and search filter, TIF-to-PDF conversion and a seen
    ''' flag after a merge. Each message is then moved to DeleteMoveBox or deleted, and old mail in
    ''' that move folder is purged at most once a day.
    ''' </summary>
    Sub iMAPdownload()
        'Declarationa
        Dim attachments As New ArrayList
        Dim TraceLog As MyListener = Nothing

        '----------------------
        'Logging iMAP ACTIVITY
        '----------------------
        If LoggingForemail = "1" Then
            Log.Enabled = True
            ' Same per-day trace naming as in POP3download, ending in -iMAPTraceLog.log.
            TraceLog = New MyListener(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-iMAPTraceLog.log")
            Trace.Listeners.Add(TraceLog)
            Trace.AutoFlush = True
        End If

        '----------------------
        'START IMPORT iMAP
        '----------------------
        Try
            SharedSubs.WriteToLogFile("Try downloading iMAP mail")

            Using imapClient As New Imap()
                'if self signed is activated then ACCEPT any certificate from mailserver
                If AcceptSelfSigned = "1" Then
                    AddHandler imapClient.ServerCertificateValidate, AddressOf ValidateCertificate
                End If
                'Connect with or without SSL
                If eMailSSLonoff = True Then
                    SharedSubs.WriteToLogFile("iMAP SSL is on")
                    imapClient.ConnectSSL(eMailServer, eMailPort)
                Else
                    SharedSubs.WriteToLogFile("iMAP SSL is off")
                    imapClient.Connect(eMailServer, eMailPort)
                End If

                'Use the right login method
                If UseSharedMailbox = True Then
                    ' A shared mailbox uses the plain Login call with the user name, a backslash
                    ' and the shared mailbox address, plus the user's own password. Otherwise
                    ' UseBestLogin gets the user name alone.
                    SharedSubs.WriteToLogFile("iMAP Use the shared mailbox")
                    imapClient.Login(eMailUsername & "\" & SharedMailboxEmail, eMailPassword)
                Else
                    SharedSubs.WriteToLogFile("iMAP Do NOT use the shared mailbox")
                    imapClient.UseBestLogin(eMailUsername, eMailPassword)
                End If


                ' Only the exact text INBOX uses SelectInbox. Any other value, including Inbox in
                ' other casing, is selected by that name.
                If InboxFolder <> "INBOX" Then
                    imapClient.Select(InboxFolder)
                Else
                    imapClient.SelectInbox()
                End If
                SharedSubs.WriteToLogFile("Get mail from mailfolder: " & InboxFolder)

                Dim uids As List(Of Long)
                ' Search covers only the folder selected above. Any filter value other than the
                ' four named ones, including an empty one, falls back to all messages.
                If eMailfilter = "All" Then
                    uids = imapClient.Search(Flag.All)
                ElseIf eMailfilter = "Unseen" Then
                    uids = imapClient.Search(Flag.Unseen)
                ElseIf eMailfilter = "Seen" Then
                    uids = imapClient.Search(Flag.Seen)
                ElseIf eMailfilter = "Flagged" Then
                    uids = imapClient.Search(Flag.Flagged)
                Else
                    uids = imapClient.Search(Flag.All)
                End If

                '----------------------
                'START DOWNLOADING ALL
                '----------------------
                For Each uid As Long In uids
                    SharedSubs.WriteToLogFile("Get every mail")
                    'Get UID mailserver
                    MailUID = uid
                    attachments.Clear()

                    'Get email
                    Dim bytes As Byte() = imapClient.GetMessageByUID(uid)
                    ' Parsed once here; the backup and EML branches fetch the same message from
                    ' the server again.
                    Dim email As IMail = New MailBuilder().CreateFromEml(bytes)

                    'Get sender and subject for autoreply
                    For Each mailbox In email.From
                        OutgoingSMTPtoAddress = mailbox.Address
                        ' An empty or missing sender address is replaced by a placeholder so the
                        ' autoreply has an address. With several senders, the last one wins.
                        If OutgoingSMTPtoAddress = Nothing Then OutgoingSMTPtoAddress = "NoName@address.com"
                        SharedSubs.WriteToLogFile("From: " & OutgoingSMTPtoAddress)
                    Next

                    'Get TO address
                    For Each mailbox As MailBox In email.To
                        MailtoAddress = mailbox.Address
                        SharedSubs.WriteToLogFile("To: " & MailtoAddress)
                    Next

                    'Check if subject is empty
                    If email.Subject = Nothing Then
                        OutgoingSMTPsubject = "Nothing"
                    Else
                        OutgoingSMTPsubject = email.Subject
                    End If
                    SharedSubs.WriteToLogFile("Subject: " & OutgoingSMTPsubject)
                    OutgoingSMTPbody = email.GetBodyAsText
                    OutgoingSMTPsentdate = email.Date.GetValueOrDefault()
                    SharedSubs.WriteToLogFile("Sent: " & OutgoingSMTPsentdate)
                    SharedSubs.WriteToLogFile("aantal attachments " & email.Attachments.Count)
                    AttachmentFileCount = email.Attachments.Count
                    SharedSubs.WriteToLogFile("Attachment Count = " & AttachmentFileCount)
                    '---------------------------------------------
                    'Add items in listview for counting attachments
                    '---------------------------------------------
                    Dim replyAttachmentFiles As New AttachmentFiles
                    replyAttachmentFiles.FileNameHeader = "File Names"
                    replyAttachmentFiles.FileStatusHeader = "Status"

                    ''''''''''''''''''''''''''
                    'BACK UP COMPLETE MAIL
                    ''''''''''''''''''''''''''
                    If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                        Dim bytes2 As Byte() = imapClient.GetMessageByUID(uid)

                        My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)

                        ' Same backup naming as in POP3download; the numeric UID fills {0}, and
                        ' the path needs its trailing backslash.
                        Dim filePath As String = String.Format(BackUpeMailPath & emailProfileName & "\" & Format(Date.Now, "yyyyMMdd") & "_{0}.eml", uid)

                        File.WriteAllBytes(filePath, bytes2)

                        SharedSubs.WriteToLogFile("Backup email to disk")
                    End If

                    ' '''''''''''''''''''''''
                    ' 'SAVE EML TO DISK
                    ' '''''''''''''''''''''''
                    If DownloadOption <> "Attachments only" Then
                        TMPUIDfolder = Left(Guid.NewGuid().ToString(), 10)

                        Dim emlBytes As Byte() = imapClient.GetMessageByUID(uid)
                        Try
                            My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)

                            ' As in POP3download, the UID argument is unused and the file is
                            ' always mail.eml in the per-message folder.
                            Dim filePath As String = String.Format(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", uid)
                            File.WriteAllBytes(filePath, emlBytes)
                            'eml2pdf
                            SharedSubs.EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                        Catch ex As Exception
                            SharedSubs.WriteToLogFile("ERROR: " & ex.Message)
                        End Try
                    End If


                    'save attachment if exist and is pdf
                    If eMailattachmentFile = "email" Then
                        SharedSubs.WriteToLogFile("Only download email from email")
                        'Merge email to one or two PDF and send to watched folder of import
                        TMPmove_merge.MoveMerge("email only", Nothing)
                        'set succesmail to 1 for sending autoreply
                        SuccessMail = "1"
                        GoTo skipatt2
                    End If

                    If True Then
                        For Each attachment As MimeData In email.Attachments
                            '=================================================================================================
                            'TRY TO IMPORT BATCHDELETE, if filename is batchlist or batchdelete then always save it to disk
                            '=================================================================================================
                            If eMailattachmentFile = "BatchList.txt" Or eMailattachmentFile = "BatchDelete.txt" Then
                                ' As in POP3download, this branch follows the profile's FileType
                                ' setting, not the attachment's name.
                                SharedSubs.WriteToLogFile("Found BatchList.txt or BatchDelete.txt, move to WatchedFolder for BatchDelete")
                                Dim IncomingWatchfolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "WatchFolder", Nothing)
                                Try
                                    attachment.Save(IncomingWatchfolder & attachment.SafeFileName)
                                Catch ex As Exception
                                    SharedSubs.WriteToLogFile("ERROR: " & ex.Message)
                                End Try
                            ElseIf eMailattachmentFile.Contains(UCase(Mid(attachment.FileName, InStrRev(attachment.FileName, ".") + 1, 3)).PadRight(3, "?"c)) Then
                                '=================================================================================================
                                'IMPORT ATTACHMENTS
                                '=================================================================================================
                                'Check if filetype attach is the same as in table? If so then download if not then ignore attachment
                                SharedSubs.WriteToLogFile("Try downloading file: " & attachment.FileName)
                                ' Same extension test as in POP3download: up to three characters
                                ' after the last dot, upper-cased, padded with '?' and searched
                                ' for in FileType.
                                Dim attachmentPath As String
                                If DownloadOption = "Attachments only" Then
                                    'save pdf's in rootfolder 
                                    attachmentPath = eMailAttachmentPath & UniqueGUID.myGUID() & attachment.SafeFileName
                                Else
                                    'save attachment in tmp  
                                    My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                                    ' Unlike POP3download, the path joins the merge list only
                                    ' after the save and the possible TIF conversion below.
                                    attachmentPath = eMailAttachmentPath & "TMP\" & UniqueGUID.myGUID() & attachment.SafeFileName
                                End If
                                'Set succesmail to 1 for sending autoreply
                                SuccessMail = "1"

                                SharedSubs.WriteToLogFile("Save correct attachment file to " & attachmentPath)
                                attachment.Save(attachmentPath)
                                If DownloadOption <> "Attachments only" Then
                                    ' This is a substring test on the upper-cased full path, so
                                    ' .tif and .tiff names convert, and so does any path with .TIF
                                    ' elsewhere, such as in a folder name. The path returned by
                                    ' TiffToPDF replaces the saved one, so both the merge list and
                                    ' the index file get the converted file.
                                    If UCase(attachmentPath).Contains(".TIF") Then
                                        SharedSubs.WriteToLogFile("Try to convert TIF to PDF")
                                        attachmentPath = TIF2PDF.TiffToPDF(attachmentPath)
                                    End If
                                    attachments.Add(attachmentPath)
                                End If
                                'Create index file for web-enable 
                                SharedSubs.CreateMailIndexFile(attachmentPath)
                                'attachment downloaded so add status
                                replyAttachmentFiles.Items.Add(New AttachmentItem(attachment.FileName, AttachmentFileStatusOK))
                            Else
                                '=================================================================================================
                                'WRONG FILETYPE DETECTED
                                '=================================================================================================
                                'Save attachment if selected
                                If SaveUnknownAttachment = "1" Then
                                    My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                    SharedSubs.WriteToLogFile("Save wrong filetype to " & SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID() & attachment.SafeFileName)
                                    attachment.Save(SaveUnknownAttachmentPath & emailProfileName & "\" & UniqueGUID.myGUID() & attachment.SafeFileName)
                                End If
                                'attachment is wrong file type but needs to be send in autoreply.
                                replyAttachmentFiles.Items.Add(New AttachmentItem(attachment.FileName, AttachmentFileStatusNG))
                            End If
                            SharedSubs.WriteToLogFile("Get next attachment")
                        Next

                        '=================================================================================================
                        'CREATE PDF
                        '=================================================================================================
                        ' pdf inserten and transform email.pdf to current tmp folder
                        ' save attachments in tmp folder.
                        If DownloadOption = "" Or DownloadOption = "Attachments only" Then GoTo skipatt2
                        If DownloadOption = "email and attachments in one file (email first page)" Then
                            attachments.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                        End If
                        If DownloadOption = "email and attachments in one file (email last page)" Then
                            attachments.Insert(attachments.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                        End If
                        'Merge email to one or two PDF and send to watched folder of import
                        TMPmove_merge.MoveMerge(DownloadOption, attachments.ToArray(GetType(System.String)))

                        'Mark as read for autoconfirm
                        imapClient.MarkMessageSeenByUID(uid)
                    End If

skipatt2:

                    ' All paths reach this point. The seen flag above is set only after a merge,
                    ' because the email-only and no-merge options jump past it. With DelMove true
                    ' the message moves to DeleteMoveBox, otherwise it is deleted, so a handled
                    ' message does not stay in the source folder.
                    If emailDeleteMove = True Then
                        SharedSubs.WriteToLogFile("Move email to other iMAP folder")
                        imapClient.MoveByUID(uid, emailDeleteMoveBox)
                    Else
                        SharedSubs.WriteToLogFile("Delete email from server")
                        imapClient.DeleteMessageByUID(uid)
                    End If

                    'Send auto reply 
                    If EnableAutoReply = "1" Then
                        SharedSubs.WriteToLogFile("Send an autoreply")
                        If AttachmentFileCount > 1 Then
                            SharedSubs.SendAutoReplyTemplate(replyAttachmentFiles)
                        Else 'AttachmentFileCount holds the counter value, not the collection.
                            SharedSubs.SendAutoReply()
                        End If
                    Else
                        SharedSubs.WriteToLogFile("Do not send an autoreply")
                    End If

                    SuccessMail = "0"
                    ' Reset here and again after the loop, so one message's count never carries
                    ' into the next.
                    AttachmentFileCount = 0
                    SharedSubs.WriteToLogFile("Reset successmail value and goto next file")
                Next uid

                '-------------------------
                'Delete old backup files
                '-------------------------
                If emailDeleteMove = True And eMailDelOldBackupFiles = True Then
                    'Check if DelBackupFilesDateTime is empty during startup or if time is 1 day past then start deleting old files
                    If DelBackupFilesDateTime = Nothing Or DelBackupFilesDateTime < Now.Date Then
                        'Select imap movetofolder and get all files
                        imapClient.Select(emailDeleteMoveBox)

                        'Get all emails in movetobox
                        Dim oldUids As List(Of Long) = imapClient.Search(Flag.All)
                        ' Runs only in move mode with DelOldBackupFiles on, and only when the
                        ' daily date stamp set by StartDownload allows it. Selecting the move
                        ' folder changes the current folder, which is why this comes after the
                        ' main loop. Each message is downloaded in full just to read its Date
                        ' header.
                        For Each uid1 As Long In oldUids
                            Dim bytes As Byte() = imapClient.GetMessageByUID(uid1)
                            ' With DelOldBackupDays 30, anything dated before now minus 30 days is
                            ' deleted below. A message with no Date header gives a null
                            ' comparison, which If treats as false, so it is kept.
                            Dim email As IMail = New MailBuilder().CreateFromEml(bytes)

                            'Check receival date with deletiondate
                            If email.Date < Now.AddDays(-eMailDelOldBackupDays) Then
                                SharedSubs.WriteToLogFile("Delete old backupfile with subject:" & email.Subject)
                                imapClient.DeleteMessageByUID(uid1)
                            End If

                        Next
                    End If
                End If

                imapClient.Close()
                SuccessMail = "0"
                AttachmentFileCount = 0
            End Using
        Catch ex As Exception
            Dim errorLog As EventLog = New EventLog(sLog, _
                                                          sMachine, sSource)
            errorLog.WriteEntry(ex.Message, EventLogEntryType.Error, 8004)
            SharedSubs.WriteToLogFile("ERROR: " & ex.Message)
        End Try

        '-------------------------
        'Delete old backup files
        '-------------------------
        SharedSubs.WriteToLogFile("Call deleteOldFiles")
        ' Placed after the Try, so local old files are handled even when the IMAP session failed.
        SharedSubs.DeleteOldFiles()
        ' The trace listener of this run is closed, so the next run adds its own.
        If Not TraceLog Is Nothing Then Trace.Listeners.Remove(TraceLog) : TraceLog.Close()
    End Sub


    ''' <summary>
    ''' Accepts the server certificate when its only problems are an untrusted chain or a host name
    ''' mismatch. Those two flags are masked out and whatever remains must be None. For example, a
    ''' self-signed certificate (chain errors only) or one issued for another host passes, while
    ''' RemoteCertificateNotAvailable still fails. It is attached only when AcceptSelfSigned is "1".
    ''' </summary>
    Private Sub ValidateCertificate(sender As Object, e As ServerCertificateValidateEventArgs)
        Dim info As String = e.Certificate.Subject
        If (e.SslPolicyErrors And Not (SslPolicyErrors.RemoteCertificateChainErrors Or SslPolicyErrors.RemoteCertificateNameMismatch)) = SslPolicyErrors.None Then
            e.IsValid = True
        Else
            e.IsValid = False
        End If
    End Sub

    ''' <summary>
    ''' With ImportBetweenEmail "1", only the time-of-day parts of the start and end settings count,
    ''' and both bounds are strict. Start 08:00 and end 17:00 allow 08:00:01 but not exactly 08:00.
    ''' A window whose end is earlier than its start, such as 22:00 to 06:00, matches no time.
    ''' </summary>
    Private Sub Timer1_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        SharedSubs.WriteToLogFile("Start download")
        'Check if import needs to be a specific time off day
        If ImportBetweenEmail = "1" Then
            SharedSubs.WriteToLogFile("ImportBetween = 1, check if time is between")
            If Now.TimeOfDay > ImportBetweenStartEmail.TimeOfDay And Now.TimeOfDay < ImportBetweenEndEmail.TimeOfDay Then
                SharedSubs.WriteToLogFile("Time is: " & Now.TimeOfDay.ToString)
                SharedSubs.WriteToLogFile("Import is between " & ImportBetweenStartEmail.TimeOfDay.ToString & " and " & ImportBetweenEndEmail.TimeOfDay.ToString & " Continue import")
            Else
                SharedSubs.WriteToLogFile("Time is: " & Now.TimeOfDay.ToString)
                SharedSubs.WriteToLogFile("Import is NOT between " & ImportBetweenStartEmail.TimeOfDay.ToString & " and " & ImportBetweenEndEmail.TimeOfDay.ToString & " do NOT import")
                Exit Sub
            End If
        End If

        StartDownload()
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only on an explicit Dispose, and the base class is disposed
            ' in Finally even if that throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Run hands the service to the Service Control Manager and blocks until the service stops.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Windows Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 60000.0R
        '
        'Service1
        '
        Me.ServiceName = "Autoimport - email"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' WithEvents lets Timer1_Elapsed bind through Handles. System.Timers.Timer raises Elapsed on
    ''' thread-pool threads, so ticks can overlap a running pass, which StartDownload's CheckStartOK
    ''' guard turns away.
    ''' </summary>
    Friend WithEvents Timer1 As System.Timers.Timer
End Class
