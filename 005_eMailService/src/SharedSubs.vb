' Shared routines for the mail service: logging, per-mail index files, pruning of old backups,
' automatic replies, and converting a stored mail to PDF. The routines read shared settings and
' per-mail values such as OutgoingSMTPtoAddress, OutgoingSMTPsubject and MailUID, so callers must
' set them for the current mail first. Every other routine reports through WriteToLogFile, which
' falls back to the Windows event log when the log file cannot be written. Most routines catch
' their own exceptions and log them rather than pass them on.
Imports System.IO
Imports eMailService.Codaxy.WkHtmlToPdf
Imports MsgReader

Module SharedSubs
    ''' <summary>
    ''' Appends one timestamped line to a daily log under LogPath, but only when LoggingToFile is
    ''' "1"; otherwise the message is dropped. Year, month and day in the file name are not
    ''' zero-padded. If the write fails, the error goes to the event log with ID 7016 rather than
    ''' back through this routine, so logging cannot recurse.
    ''' </summary>
    Public Sub WriteToLogFile(Errormess As String)
        'Error logging
        If LogPath = "" Then
            ' An empty LogPath is filled in once and kept for later calls; it needs the trailing
            ' backslash because the file name is appended directly.
            LogPath = WorkingFolder & "\Logs\"
        End If

        If LoggingToFile = "1" Then
            Try
                My.Computer.FileSystem.WriteAllText(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-email.log", Now & " " & Errormess & Environment.NewLine, True)
            Catch ex As Exception
                Dim el As New EventLog(sLog, sMachine, sSource)
                el.WriteEntry(ex.Message, EventLogEntryType.Error, 7016)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' When MailIndex is "1", writes one comma-joined line with the recipient's local part, domain,
    ''' full address, subject and body beside the mail file.
    ''' </summary>
    Public Sub CreateMailIndexFile(FileString As String)
        'Create an indexfile for each outgoing email file
        If MailIndex = "1" Then
            WriteToLogFile("MailIndex = 1, try create indexfile")
            Dim at_position = InStr(OutgoingSMTPtoAddress, "@")
            Dim afteratPart As String = Mid(OutgoingSMTPtoAddress, at_position + 1, Len(OutgoingSMTPtoAddress))
            Dim BeforeatPart As String = Left(OutgoingSMTPtoAddress, Math.Max(Len(OutgoingSMTPtoAddress) - (Len(OutgoingSMTPtoAddress) - at_position + 1), 0))
            ' Replaces the last three characters with "txt", so "x.eml" becomes "x.txt". This
            ' assumes a three-letter extension and sits outside the Try, so a name shorter than
            ' three characters throws to the caller.
            FileString = Left(FileString, FileString.Length - 3) & "txt"
            Try
                My.Computer.FileSystem.WriteAllText(FileString, BeforeatPart & "," & afteratPart & "," & OutgoingSMTPtoAddress & "," & OutgoingSMTPsubject & "," & OutgoingSMTPbody, True)
                WriteToLogFile("Created a index file " & FileString)
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only files directly inside each immediate subfolder of BackUpeMailPath are checked. Files in
    ''' BackUpeMailPath itself or in deeper folders are left alone.
    ''' </summary>
    Public Sub DeleteOldFiles()
        'Delete old backup files that are older than BackUpeMailDeleteAfter days
        If BackUpeMailDeleteAfter = "0" Then
            WriteToLogFile("delete backup email is set to 0, no delete of files")
            Exit Sub
        End If
        WriteToLogFile("Start trying to delete old files")
        Try
            Dim directories = My.Computer.FileSystem.GetDirectories(BackUpeMailPath)
            For Each directory In directories
                Dim files = My.Computer.FileSystem.GetFiles(directory)
                For Each file In files
                    ' DateDiff counts calendar-day boundaries, and the setting is compared as a
                    ' number. With 30, a file created 31 days ago is deleted and one created 30
                    ' days ago is kept. Any exception, such as a locked file, ends both loops, so
                    ' the remaining files wait for the next call.
                    If DateDiff("d", My.Computer.FileSystem.GetFileInfo(file).CreationTime.Date, Now.Date) > BackUpeMailDeleteAfter Then
                        My.Computer.FileSystem.DeleteFile(file)
                        WriteToLogFile(file & " Is older than " & BackUpeMailDeleteAfter & " days and has been deleted.")
                    End If
                Next
            Next
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' SuccessMail "1" selects the success reply; any other value selects the failure reply. Each
    ''' path needs its AutoReply flag on and the address absent from that kind's do-not-reply list,
    ''' or nothing is sent. The chosen body name stays in BodyTEXTchoise after the call.
    ''' </summary>
    Public Sub SendAutoReply()
        'Special SendAutoReply for Success and Failure of emails when template atttachments in not used
        Try
            WriteToLogFile("Try sending Autoreply")
            If SuccessMail = "1" Then
                WriteToLogFile("SuccessMail is = 1")
                If AutoReplySuccess Then
                    WriteToLogFile("AutoReplySuccess = true then send success autoreply")
                    'Check the DoNotReply List
                    If ReplyList.CheckReplyList(OutgoingSMTPtoAddress, "Success") Then
                        WriteToLogFile("email exists in the Do not Reply list, Success mail is not sent.")
                        Exit Sub
                    Else
                        BodyTEXTchoise = "Success.htm"
                    End If
                Else
                    WriteToLogFile("AutoReplySuccess = false, do NOT send success autoreply")
                    Exit Sub
                End If
            Else
                WriteToLogFile("SuccessMail is NOT 1")
                If AutoReplyFailure Then
                    WriteToLogFile("AutoReplyFailure = true then send failure autoreply")
                    'Check the DoNotReply List
                    If ReplyList.CheckReplyList(OutgoingSMTPtoAddress, "Failed") Then
                        WriteToLogFile("email exists in the Do not Reply list, Failed mail is not sent.")
                        Exit Sub
                    Else
                        BodyTEXTchoise = "Failure.htm"
                    End If
                Else
                    WriteToLogFile("AutoReplyFailure = false, do NOT send failure autoreply")
                    Exit Sub
                End If
            End If

            'Create the autoreply email
            Dim myhtml As String = Limilabs.Mail.Templates.Template.FromFile(WorkingFolder & "\BodyText\" & BodyTEXTchoise).Render()
            Dim builder As New Limilabs.Mail.MailBuilder()
            builder.From.Add(New Limilabs.Mail.Headers.MailBox(OutgoingSMTPfromAddress, OutgoingSMTPfromAddress))
            builder.[To].Add(New Limilabs.Mail.Headers.MailBox(OutgoingSMTPtoAddress, OutgoingSMTPtoAddress))
            builder.Subject = "Re: " & OutgoingSMTPsubject
            builder.Html = myhtml
            Dim mail = builder.Create()

            'Send the autoreply mail
            Using smtp As New Limilabs.Client.SMTP.Smtp()
                ' "None" connects plain, "SSL" is encrypted from the start, and "TLS" connects
                ' plain and then upgrades with StartTLS before any login. Login happens only when
                ' AuthenticationYESNO is "1". Any other encryption value opens no connection
                ' before SendMessage.
                If OutgoingSMTPencryption = "None" Then  'Normal    
                    WriteToLogFile("Encryption is NONE")
                    smtp.Connect(OutgoingSMTPsrv, CInt(OutgoingSMTPport))
                    If AuthenticationYESNO = "1" Then
                        smtp.UseBestLogin(OutgoingSMTPusername, Encode_Decode.base64Decode(OutgoingSMTPpassword))
                    End If
                ElseIf OutgoingSMTPencryption = "SSL" Then
                    WriteToLogFile("SSL is ON")
                    smtp.ConnectSSL(OutgoingSMTPsrv, CInt(OutgoingSMTPport))
                    If AuthenticationYESNO = "1" Then
                        smtp.UseBestLogin(OutgoingSMTPusername, Encode_Decode.base64Decode(OutgoingSMTPpassword))
                    End If
                ElseIf OutgoingSMTPencryption = "TLS" Then
                    WriteToLogFile("TLS is ON")
                    smtp.Connect(OutgoingSMTPsrv, CInt(OutgoingSMTPport))
                    smtp.StartTLS()
                    If AuthenticationYESNO = "1" Then
                        WriteToLogFile("Authentication is ON")
                        WriteToLogFile(OutgoingSMTPusername)
                        smtp.UseBestLogin(OutgoingSMTPusername, Encode_Decode.base64Decode(OutgoingSMTPpassword))
                    Else
                        WriteToLogFile("Authentication is OFF")
                    End If
                End If
                smtp.SendMessage(mail)
                smtp.Close()
            End Using
        Catch ex As Exception
            ' Errors go to the event log with ID 8006 as well as to the log file, so they are
            ' recorded even when file logging is off.
            Dim el As New EventLog(sLog, sMachine, sSource)
            el.WriteEntry(ex.Message, EventLogEntryType.Error, 8006)
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This is the failure-only reply. Its body is emailAttachment.Template, filled from
    ''' MyTemplateFiles, with the current time as permanent template data. It is gated and connected
    ''' like SendAutoReply, but errors go only to the log file.
    ''' </summary>
    Public Sub SendAutoReplyTemplate(MyTemplateFiles As AttachmentFiles)
        'Special SendAutoReply for Failure mails when template atttachments is used
        Try
            WriteToLogFile("Try sending Autoreply with template")
            If AutoReplyFailure Then
                WriteToLogFile("AutoReplyFailure = true then send failure autoreply")
                'Check the DoNotReply List
                If ReplyList.CheckReplyList(OutgoingSMTPtoAddress, "Failed") Then
                    WriteToLogFile("email exists in the Do not Reply list, do not send mail.")
                    Exit Sub
                End If
            Else
                WriteToLogFile("AutoReplyFailure = false, do NOT send autoreply")
                Exit Sub
            End If

            Dim mail = Limilabs.Mail.Fluent.Mail.Html(Limilabs.Mail.Templates.Template.FromFile(WorkingFolder & "\emailAttachment.Template").DataFrom(MyTemplateFiles).PermanentDataFrom(DateTime.Now).Render).From(New Limilabs.Mail.Headers.MailBox(OutgoingSMTPfromAddress, OutgoingSMTPfromAddress)).To(New Limilabs.Mail.Headers.MailBox(OutgoingSMTPtoAddress, OutgoingSMTPtoAddress)).Subject("Re: " & OutgoingSMTPsubject).Create
            'Send the autoreply mail
            Using smtp As New Limilabs.Client.SMTP.Smtp()
                If OutgoingSMTPencryption = "None" Then  'Normal    
                    WriteToLogFile("Encryption is NONE")
                    smtp.Connect(OutgoingSMTPsrv, CInt(OutgoingSMTPport))
                    If AuthenticationYESNO = "1" Then
                        smtp.UseBestLogin(OutgoingSMTPusername, Encode_Decode.base64Decode(OutgoingSMTPpassword))
                    End If
                ElseIf OutgoingSMTPencryption = "SSL" Then
                    WriteToLogFile("SSL is ON")
                    smtp.ConnectSSL(OutgoingSMTPsrv, CInt(OutgoingSMTPport))
                    If AuthenticationYESNO = "1" Then
                        smtp.UseBestLogin(OutgoingSMTPusername, Encode_Decode.base64Decode(OutgoingSMTPpassword))
                    End If
                ElseIf OutgoingSMTPencryption = "TLS" Then
                    WriteToLogFile("TLS is ON")
                    smtp.Connect(OutgoingSMTPsrv, CInt(OutgoingSMTPport))
                    smtp.StartTLS()
                    If AuthenticationYESNO = "1" Then
                        WriteToLogFile("Authentication is ON")
                        WriteToLogFile(OutgoingSMTPusername)
                        smtp.UseBestLogin(OutgoingSMTPusername, Encode_Decode.base64Decode(OutgoingSMTPpassword))
                    Else
                        WriteToLogFile("Authentication is OFF")
                    End If
                End If
                smtp.SendMessage(mail)
                smtp.Close()
            End Using
        Catch ex As Exception
            WriteToLogFile("ERROR " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The PDF is named from MailUID and written to TMP under eMailAttachmentPath. That path is
    ''' joined without a separator, so it must end in one.
    ''' </summary>
    Public Sub EML2pdf(EMLfile As String, outputfolder As String)
        'Convert EML to HTML and PDF
        Try
            Dim reader As New Reader
            ' ExtractToFolder writes the body and images into outputfolder and returns their files,
            ' the body first. The reader names the body after the subject, less the characters that
            ' a file name cannot hold, and shortens a long one.
            Dim ExtractedFiles As String() = reader.ExtractToFolder(EMLfile, outputfolder)

            ' Create the temp folder if not exist
            If Not System.IO.Directory.Exists(eMailAttachmentPath & "TMP") Then
                My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
            End If
            ' GetFullPath resolves any path parts of the body's name, and the prefix check rejects a
            ' result outside outputfolder. The trailing separator on outputBase stops a sibling like
            ' "out2" from matching "out".
            Dim htmlFile As String = Path.GetFullPath(ExtractedFiles(0))
            Dim outputBase As String = Path.GetFullPath(outputfolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            If Not htmlFile.StartsWith(outputBase, StringComparison.OrdinalIgnoreCase) Then
                WriteToLogFile("ERROR: Could not create PDF from EML, HTML file is outside " & outputfolder)
                ' Exiting here leaves outputfolder and its extracted files in place; they are
                ' neither deleted nor moved to the error folder.
                Exit Sub
            End If

            WriteToLogFile("Get HTML content from: " & htmlFile)
            WriteToLogFile("Create temp PDF: " & eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
            ' The PDF is named after MailUID in TMP. The extracted folder is deleted only when
            ' conversion succeeds; else the catch moves it, with the mail, to the error folder.
            ' The catch does not log the exception message.
            PdfConvert.ConvertHtmlToPdf(htmlFile, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
            'Clean up the xtracted HTML files and images
            My.Computer.FileSystem.DeleteDirectory(outputfolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Catch ex As Exception
            WriteToLogFile("ERROR: Could not create PDF from EML")
            Try
                ' emailErrorFolder is joined directly with the folder's name, so it must end in a
                ' separator. If a folder of that name already exists there, the move fails and
                ' only that error is logged.
                My.Computer.FileSystem.MoveDirectory(outputfolder, emailErrorFolder & Path.GetFileName(outputfolder))
            Catch ex2 As Exception
                WriteToLogFile("ERROR: " & ex2.Message)
            End Try
        End Try
    End Sub

End Module
