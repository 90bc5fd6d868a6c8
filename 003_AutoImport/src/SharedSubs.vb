' Shared routines for an import service that feeds files into capture batches: a per-day log with
' an event-log fallback, batch naming and closing, a statistics row in a Jet database, reading and
' renaming side-car CSV files, ZIP extraction kept inside the target folder, error-folder
' notifications, and Ghostscript runs that rewrite, unlock or grey-scale PDFs. The routines work
' on module-level settings and state such as paths, the current batch, CSV_Array and CSV_myGUID
' rather than on passed parameters. Most routines catch their own exceptions and send them to
' WriteToLogFile, so callers usually see a log line instead of a failure. The three Ghostscript
' routines share one pattern: start gswin32c.exe hidden, wait, read the exit code, then keep the
' new output or restore the input.
Imports System.Data.OleDb
Imports System.IO
Imports Kofax.AscentCaptureModule
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.MIME
Imports Limilabs.Mail.Templates
Imports System.Text
Imports Ionic.Zip
Imports Microsoft.VisualBasic.FileIO
Imports Limilabs.Client.SMTP
Imports Limilabs.Client

Module SharedSubs
    ''' <summary>
    ''' Adds a timestamped line to a per-day log under LogPath, but only when LoggingToFile is "1";
    ''' any other value discards the message. If the write fails, the exception text goes to the
    ''' Windows event log under sLog, sMachine and sSource instead. That fallback sits outside any
    ''' Try, so its own failure reaches the caller.
    ''' </summary>
    Sub WriteToLogFile(Errormess As String)
        ' An empty LogPath is filled in once with WorkingFolder\Logs\ and kept for later calls.
        ' The path is joined directly, so a configured LogPath must end with a separator.
        If LogPath = "" Then LogPath = WorkingFolder & "\Logs\"

        If LoggingToFile = "1" Then
            Try
                ' Year, month and day are joined without zero padding, so a single-digit month or
                ' day gives a one-digit part of the file name. True appends instead of
                ' overwriting.
                My.Computer.FileSystem.WriteAllText(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & ".log", Now & " " & Errormess & Environment.NewLine, True)
            Catch ex As Exception
                Dim oEventLog As EventLog = New EventLog(sLog, sMachine, sSource)
                oEventLog.WriteEntry(ex.Message, EventLogEntryType.Error, 7016)
            End Try
        End If
    End Sub

    Function LastFolderInPath(PathString As String)
        Dim CharPlaceATbsl As Integer
        ' Looks for the separator of the system it runs on. Examples: "C:\In\Prof\" and "C:\In\Prof"
        ' both give "Prof" (on Unix "/in/Prof/"). A path with no separator is returned whole. An empty
        ' string throws.
        If PathString.Substring(PathString.Length - 1) = IO.Path.DirectorySeparatorChar Then
            ' The trailing separator is dropped before searching, so InStrRev finds the separator
            ' in front of the last folder rather than the final character. Mid then takes
            ' everything after it.
            CharPlaceATbsl = InStrRev(PathString.Remove(PathString.Length - 1, 1), IO.Path.DirectorySeparatorChar)
            Return Mid(PathString.Remove(PathString.Length - 1, 1), CharPlaceATbsl + 1)
        Else
            ' The search here also skips the last character, which leaves the result unchanged
            ' because that character is not a separator. InStrRev returns 0 when no separator
            ' exists, so Mid starts at 1.
            CharPlaceATbsl = InStrRev(PathString.Remove(PathString.Length - 1, 1), IO.Path.DirectorySeparatorChar)
            Return Mid(PathString, CharPlaceATbsl + 1)
        End If
    End Function


    ''' <summary>
    ''' Ends work on the current capture batch. It releases the page collection, clears CSV_Array
    ''' and removes documents without pages. It then closes the batch if it holds content or,
    ''' outside loose-page mode, deletes it when empty, and finally releases m_oBatch. BatchCreated
    ''' is reset to "0" whether or not this succeeds.
    ''' </summary>
    Sub CloseTheBatch()
        WriteToLogFile("Try closing the batch")
        Try
            'We process the batch here to save time and so that we don't have a issue with the recognition being run twice on the same batch
            'Add this to make sure the com object is released
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oPages)
            oPages = Nothing
            CSV_Array = Nothing


            'if a batch has no documents the batch needs to be closed as blankpage etc is not imported - batch is therefore belived to be empty

            Dim document As Document
            For Each document In m_oBatch.Documents

                If document.PageCount < 1 Then
                    m_oBatch.DeleteDocument(document)
                    WriteToLogFile("Delete empty documents in batch")
                End If

            Next

            'DO not close empty batch
            If Separation = "Loose pages" Or Separation = "1 File/Batch - loose pages" Then
                If m_oBatch.LoosePageCount > 0 Then
                    WriteToLogFile("The batch is valid - close it")
                    m_oApp.CloseBatch()
                End If
            Else


                If Not m_oBatch Is Nothing Then
                    ' Any document left after the empty ones were removed above makes the batch
                    ' worth closing; otherwise DeleteBatch discards it.
                    If m_oBatch.DocumentCount > 0 Then
                        WriteToLogFile("The batch is valid - close it")
                        m_oApp.CloseBatch()
                    Else
                        m_oApp.DeleteBatch()
                        WriteToLogFile("The batch is empty - delete it")

                    End If
                    'Add this to make sure the com object is released
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_oBatch)
                    m_oBatch = Nothing
                End If
            End If

            ' Only the loose-page branch reaches this point with m_oBatch still set, since the
            ' other branch already released it and set it to Nothing.
            If IsNothing(m_oBatch) = False Then
                'Add this to make sure the com object is released
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_oBatch)
                m_oBatch = Nothing
            End If

        Catch ex As Exception
            BatchCreated = "0"
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        BatchCreated = "0"
    End Sub

    ''' <summary>
    ''' Builds a batch name from a prefix chosen by BatchNaming, an underscore, the current date and
    ''' time in the current culture's default format, a colon and the millisecond. With "{Batch
    ''' profilename}" and profile Invoices, the name is Invoices_, then the timestamp text, then
    ''' ":417" when the millisecond is 417. The millisecond is not padded, so 7 ms gives ":7". Any
    ''' other BatchNaming value gives the timestamp part alone.
    ''' </summary>
    Function BatchNameFunction(BatchNameStatus As String, Optional FullPath As String = Nothing)
        ' In VB, Nothing compares equal to "", so both an omitted and an empty FullPath fall back
        ' to the global Path.
        If FullPath = "" Then FullPath = Path
        ' One reading of the clock, so the time and its millisecond come from the same instant.
        Dim Stamp As DateTime = Now
        Try
            If BatchNaming = "{Batch Description}" Then
                WriteToLogFile("Generate Batch name: " & BatchDescription & "_" & Stamp & ":" & Stamp.Millisecond)
                Return BatchDescription & "_" & Stamp & ":" & Stamp.Millisecond
            ElseIf BatchNaming = "{Batch profilename}" Then
                WriteToLogFile("Generate Batch name: " & ProfileName & "_" & Stamp & ":" & Stamp.Millisecond)
                Return ProfileName & "_" & Stamp & ":" & Stamp.Millisecond
            ElseIf BatchNaming = "{Last folder in importpath}" Then
                WriteToLogFile("Generate Batch name: " & LastFolderInPath(FullPath) & "_" & Stamp & ":" & Stamp.Millisecond)
                Return LastFolderInPath(FullPath) & "_" & Stamp & ":" & Stamp.Millisecond
            ElseIf BatchNaming = "{file owner}" Then
                ' This option reads the user name from GlobalFile, so GlobalFile must be set
                ' before the call; if it is Nothing, the exception lands in the Catch below.
                WriteToLogFile("Generate Batch name: " & SharedFunctions.UsernameFromFileName(GlobalFile.Name) & "_" & Stamp & ":" & Stamp.Millisecond)
                Return SharedFunctions.UsernameFromFileName(GlobalFile.Name) & "_" & Stamp & ":" & Stamp.Millisecond
            Else
                WriteToLogFile("Generate Batch name: " & Stamp & ":" & Stamp.Millisecond)
                Return Stamp & ":" & Stamp.Millisecond
            End If
        Catch ex As Exception
            ' Any failure, such as LastFolderInPath on an empty path, still yields a usable name:
            ' the timestamp and millisecond with no prefix.
            WriteToLogFile("Exception - Generate Batch name: " & Stamp & ":" & Stamp.Millisecond)
            Return Stamp & ":" & Stamp.Millisecond
        End Try
    End Function

    ''' <summary>
    ''' Adds one row to the FolderStat table of Statistics.mdb in WorkingFolder through the Jet OLE
    ''' DB provider. The FileName column is filled from the global File_Name, cut down as below, not
    ''' from the STRfilename argument, which only appears in the log line. PageCount is stored as
    ''' text. Failures inside the Try are logged and the connection closed.
    ''' </summary>
    Sub StatisticsWrite(ByVal STRimportdate As String, ByVal STRimporttime As String, ByVal STRbatchprofilename As String, ByVal STRbatchname As String, ByVal STRimportfolder As String, ByVal STRfilename As String, ByVal STRPageCount As Integer)
        Dim myConnection As OleDbConnection = Nothing
        Dim insertCmd As String
        Dim myCommand As Object
        ' Drops the last four characters and the first 21 characters of File_Name, so a
        ' 30-character name gives its characters 22 to 26. A name of 21 to 25 characters gives an
        ' empty string. A shorter name throws here, before the Try, so the caller sees the
        ' exception.
        Dim dbFilename As String = Mid(Left(File_Name, Len(File_Name) - 4), 22, Len(File_Name) - 21)

        WriteToLogFile("Start StatisticWrite")

        Try
            WriteToLogFile("try to open DB")
            myConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WorkingFolder & "\Statistics.mdb;")
            myConnection.Open()

            WriteToLogFile("Run SQL Query INSERT INTO FolderStat(ImportDate,ImportTime,BatchProfileName,BatchName,Importfolder,FileName,PageCount) VALUES ('" & STRimportdate & "','" & STRimporttime & "','" & STRbatchprofilename & "','" & STRbatchname & "','" & STRimportfolder & "','" & STRfilename & "','" & STRPageCount & "')")
            ' OLE DB binds ? placeholders by position and ignores the parameter names, so the
            ' AddWithValue calls must stay in the same order as the column list.
            insertCmd = "INSERT INTO FolderStat(ImportDate,ImportTime,BatchProfileName,BatchName,Importfolder,FileName,PageCount) VALUES (?,?,?,?,?,?,?)"

            WriteToLogFile("Execute Query")
            myCommand = New OleDbCommand(insertCmd, myConnection)
            myCommand.Parameters.AddWithValue("@ImportDate", STRimportdate)
            myCommand.Parameters.AddWithValue("@ImportTime", STRimporttime)
            myCommand.Parameters.AddWithValue("@BatchProfileName", STRbatchprofilename)
            myCommand.Parameters.AddWithValue("@BatchName", STRbatchname)
            myCommand.Parameters.AddWithValue("@Importfolder", STRimportfolder)
            myCommand.Parameters.AddWithValue("@FileName", dbFilename)
            myCommand.Parameters.AddWithValue("@PageCount", CStr(STRPageCount))
            myCommand.ExecuteNonQuery()
            ' Close runs here only after a successful insert; on failure the Catch closes the
            ' connection instead.
            myConnection.Close()

        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
            If Not myConnection Is Nothing Then myConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Finds the side-car file next to ORGfilename by swapping its last four characters for a dot
    ''' and CSV_FileExtension. It then renames that file to CSV_myGUID plus the extension in the
    ''' same folder. With extension csv, C:\In\scan.pdf leads to C:\In\scan.csv being renamed to the
    ''' GUID name. A missing source or an existing target name is only logged.
    ''' </summary>
    Sub RenameCSVfile(ByVal ORGfilename As String, ByVal NEWfilename As String)
        WriteToLogFile("try to Rename CSVfile")
        Dim OrgCSVFilename As String = Left(ORGfilename, (Len(ORGfilename) - 4)) & "." & CSV_FileExtension
        Dim NewCSVFilename As String = Left(NEWfilename, (Len(NEWfilename) - 4)) & "." & CSV_FileExtension
        Try
            ' Rename the original file to GUID + .csv
            My.Computer.FileSystem.RenameFile(OrgCSVFilename, CSV_myGUID & "." & CSV_FileExtension)
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the side-car file of FullFilename, named as in RenameCSVfile, and splits its whole
    ''' text on CSV_splitCHAR into the global CSV_Array. Line breaks are not separators, so they
    ''' stay inside the values, and an empty file gives one empty element. If reading fails,
    ''' CSV_Array keeps what it held before; CloseTheBatch resets it to Nothing after each batch.
    ''' </summary>
    Sub CSVsplitARRAY(ByVal FullFilename As String)
        Try
            'Comma-separated file MUST always have the same name as the file to import just different extensions.

            Dim splitCSVfile As String
            'Store every word in the CSV file in an array
            splitCSVfile = Left(FullFilename, (Len(FullFilename) - 4)) & "." & CSV_FileExtension
            CSV_Array = My.Computer.FileSystem.ReadAllText(splitCSVfile).Split(CSV_splitCHAR)

            ' Joining with the same separator rebuilds the text as read, so the log shows the file
            ' content unchanged.
            WriteToLogFile("Comma-sep file includes " & Join(CType(CSV_Array, String()), CSV_splitCHAR))

        Catch ex As Exception
            WriteToLogFile("CSVsplitARRAY " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Gives each entry name of a ZIP archive a time prefix, extracts the entries into ZIPfolder,
    ''' then deletes the archive. Entries whose resolved path would leave ZIPfolder are skipped and
    ''' logged. The delete comes last, so an archive that fails to open or extract stays on disk.
    ''' </summary>
    Sub unZIPfile(ByVal ZIPfileFullpath As String, ByVal ZIPfileName As String, ByVal ZIPfolder As String)

        Dim e As ZipEntry

        'Open Zip file and extract the files from the ZIP file
        Try

            WriteToLogFile("Try to unZIP file: " & ZIPfileName)
            Using zip As ZipFile = ZipFile.Read(ZIPfileFullpath)
                Dim i As Integer

                Dim j As Integer = zip.Entries.Count - 1
                For i = 0 To j
                    ' The prefix is the current minute and second: entry a.pdf renamed at 14:07:32
                    ' becomes 0732_a.pdf, and for sub/a.pdf the prefix lands on the folder name.
                    ' Now is read for each entry, so entries of one archive can get different
                    ' prefixes across a second boundary.
                    zip(i).FileName = Format(Now(), "mmss") & "_" & zip(i).FileName
                Next i

                'After each file got the Unique number attach the number to the file name and unzip it. 
                For Each e In zip
                    ' The check runs on the renamed entry name because that is the path Extract
                    ' writes to.
                    If EntryStaysInFolder(ZIPfolder, e.FileName) Then
                        e.Extract(ZIPfolder)
                    Else
                        WriteToLogFile("Skip ZIP entry outside target folder: " & e.FileName)
                    End If
                Next

                ' Disposing before DeleteFile releases the archive's file handle so the delete can
                ' succeed; End Using disposes the object again afterwards.
                zip.Dispose()

                WriteToLogFile("Delete ZIPfile")
                My.Computer.FileSystem.DeleteFile(ZIPfileFullpath)

            End Using

        Catch ex As Exception
            WriteToLogFile("Error unzip: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether entryName, resolved against folder, stays inside folder, with an empty
    ''' folder meaning the current directory. The base gets a trailing separator so that C:\In does
    ''' not accept C:\Inbox\x.pdf. An entry like ..\x.pdf resolves above the base and returns False,
    ''' and a rooted entry replaces the base in Combine and is judged by its own path. Case is
    ''' ignored, as in Windows paths.
    ''' </summary>
    Private Function EntryStaysInFolder(ByVal folder As String, ByVal entryName As String) As Boolean
        Dim baseFull As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
        If Not baseFull.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then baseFull &= System.IO.Path.DirectorySeparatorChar
        Dim targetFull As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(baseFull, entryName))
        Return targetFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Moves a file into WorkingFolder\TMP under the given name. The log line is written before the
    ''' move and reads the same whether or not the move succeeds. MoveFile does not overwrite here,
    ''' so an existing file of that name makes the move fail, which is only logged.
    ''' </summary>
    Sub MoveFilesToTMP(ByVal FileNameMoveFullPath As String, ByVal FileNameMove As String)
        Try
            WriteToLogFile("Error moving file then moved to " & WorkingFolder & "\TMP\")
            My.Computer.FileSystem.MoveFile(FileNameMoveFullPath, WorkingFolder & "\TMP\" & FileNameMove)
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the configured reactions when a file lands in the error folder: a mail listing the
    ''' other error files, starting an external program, and an event log entry. Each reaction runs
    ''' only when its flag argument is "1". They are independent, so a failed or throttled mail does
    ''' not stop the other two.
    ''' </summary>
    Sub ActionErrorFolder(ByVal ActionSendMail As String, ByVal ActionStartProg As String, ByVal ActionWriteEwr As String, ByVal Filename As String, ByVal ProfileName As String, ByVal ErrorMess As String)
        WriteToLogFile("Action Error Folder started")
        Try
            If ActionSendMail = "1" Then
                WriteToLogFile("Send mail is ON, try to send email")
                ' FreqTime "0" sends every time. Otherwise mail goes out only once Now passes
                ' FreqDateTime, which is set after each sent mail to Now plus FreqTime minutes.
                ' With FreqTime "30" and a mail at 10:00, an error at 10:20 sends nothing and one
                ' at 10:31 sends again.
                If FreqTime = "0" Then
                    WriteToLogFile("Always send mail")
                ElseIf Now <= FreqDateTime Then
                    WriteToLogFile("Do not send email, wait " & FreqTime & " minutes")
                    ' Exit Try leaves only the mail part; the program start and event log steps
                    ' below still run.
                    Exit Try
                Else
                    WriteToLogFile("Time has passed, send email")
                End If

                Dim order As New Order()

                order.ErrorFile = Filename
                order.ProfileName = ProfileName
                order.ErrorMessage = ErrorMess

                ' Only the subfolders of UnsupportedFilePath are scanned, one level deep; files
                ' lying directly in UnsupportedFilePath are not listed.
                Dim dirs As String() = Directory.GetDirectories(UnsupportedFilePath)

                ' Add content to the list.
                For Each dir As String In dirs

                    Dim dirInf As New DirectoryInfo(dir)
                    Dim dirFiles As String() = Directory.GetFiles(dir)

                    For Each dirFile As String In dirFiles
                        ' A file named like the current error file is left out in every subfolder,
                        ' not only its own. The headers are set only when at least one other file
                        ' is found.
                        If System.IO.Path.GetFileName(dirFile) = Filename Then
                        Else
                            order.Header_Errorfiles = "ErrorFiles"
                            order.Header_ProfileName = "ProfileName"
                            order.Items.Add(New OrderItem(System.IO.Path.GetFileName(dirFile), dirInf.Name, 11))
                            order.FilesHeader = "Below is other files in the error folder"
                        End If

                    Next
                Next

                ' The HTML body is rendered from Files.Template in WorkingFolder with the order
                ' data and the current time. Sender and recipient use the address as both address
                ' and display name.
                Dim email As IMail = Fluent.Mail _
        .Html(Template.FromFile($"{WorkingFolder}\Files.Template").DataFrom(order).PermanentDataFrom(DateTime.Now).Render) _
                 .From(New MailBox(OutgoingSMTPfromAddress, OutgoingSMTPfromAddress)) _
                 .To(New MailBox(OutgoingSMTPfolderToAddress, OutgoingSMTPfolderToAddress)) _
                 .Subject("Files in errorfolder") _
                 .Create()

                Using smtp As New Smtp()
                    If OutgoingSMTPencryption = "None" Then
                        WriteToLogFile("Encryption is NONE")
                        smtp.Connect(OutgoingSMTPsrv, OutgoingSMTPport)
                        If AuthenticationYESNO = "1" Then
                            ' The stored password is Base64 text and is decoded just before login.
                            smtp.UseBestLogin(
                              OutgoingSMTPusername,
                              Encode_Decode.base64Decode(OutgoingSMTPpassword))
                        Else
                            ' Without authentication, the jump goes straight to sending, so the
                            ' mail leaves over the open connection without any login.
                            GoTo exitThis
                        End If

                    ElseIf OutgoingSMTPencryption = "SSL" Then
                        WriteToLogFile("SSL is ON")
                        smtp.ConnectSSL(OutgoingSMTPsrv, OutgoingSMTPport)
                        If AuthenticationYESNO = "1" Then
                            smtp.UseBestLogin(
                              OutgoingSMTPusername,
                              Encode_Decode.base64Decode(OutgoingSMTPpassword))
                        Else
                            GoTo exitThis
                        End If

                    ElseIf OutgoingSMTPencryption = "TLS" Then
                        WriteToLogFile("TLS is ON")
                        smtp.Connect(OutgoingSMTPsrv, OutgoingSMTPport)
                        ' For TLS the connection opens in plain text and StartTLS upgrades it
                        ' before login, whereas ConnectSSL above is encrypted from the start.
                        smtp.StartTLS()
                        If AuthenticationYESNO = "1" Then
                            WriteToLogFile("Authentication is ON")
                            WriteToLogFile(OutgoingSMTPusername)
                            smtp.UseBestLogin(
                              OutgoingSMTPusername,
                              Encode_Decode.base64Decode(OutgoingSMTPpassword))
                        Else
                            WriteToLogFile("Authentication is OFF")
                        End If

                    End If
exitThis:
                    smtp.SendMessage(email)
                    smtp.Close()
                End Using
                ' Reached only when sending succeeded, so a failed send leaves FreqDateTime
                ' unchanged and the next error tries again. FreqTime is text and is converted to a
                ' number of minutes here.
                FreqDateTime = DateAdd(DateInterval.Minute, FreqTime, Now)
            End If
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try

        If ActionStartProg = "1" Then
            WriteToLogFile("ActionStartProg = 1")
            Try
                If StartaProgramUNC <> "" Then
                    WriteToLogFile("Try to start: " & StartaProgramUNC)
                    ' Shell starts the program minimized with focus and returns without waiting
                    ' for it to finish.
                    Shell(StartaProgramUNC, AppWinStyle.MinimizedFocus)
                Else
                    WriteToLogFile("Start a program textbox is empty, cannot start a program")
                End If
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try
        End If

        If ActionWriteEwr = "1" Then
            WriteToLogFile("ActionWriteEwr = 1")
            ' This write is not inside a Try, so a failure to write the event log entry reaches
            ' the caller.
            EventLog.WriteEntry("Autoimport", "Autoimport has sent a file to error folder" & Environment.NewLine & "Filename: " & Filename & Environment.NewLine & "From profile: " & ProfileName & Environment.NewLine & "Error message: " & ErrorMess, EventLogEntryType.Error, 6911)
        End If

    End Sub

    ''' <summary>
    ''' Rewrites a PDF in place with Ghostscript's pdfwrite device. The file is renamed with a SEC
    ''' prefix, Ghostscript reads it and writes a new file under the original name, and the SEC copy
    ''' is then deleted on success or moved back on failure. The routine uses Globals.Path rather
    ''' than its Path argument, joined without a separator, so Globals.Path must end with one.
    ''' </summary>
    Sub RecreatePDFsub(ByVal Path As String, ByVal FileName As String)

        Try
            Try
                'Change filename so Ghostscript can save file with same name
                WriteToLogFile("Try to recreate PDF from " & Globals.Path & FileName)
                ' RenameFile takes only a new name, so the SEC copy stays in the same folder. If
                ' the rename fails there is nothing to undo, and the routine stops.
                My.Computer.FileSystem.RenameFile(Globals.Path & FileName, "SEC" & FileName)
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
                Exit Sub
            End Try

            Try
                'Recreate PDF file to get standard pdf document 1.4 and not 1.7
                Dim proc As New Process
                proc.StartInfo.FileName = WorkingFolder & "\gswin32c.exe"
                proc.StartInfo.Arguments = " -q -dNOPAUSE -dBATCH -sDEVICE=pdfwrite -sOutputFile=""" & Globals.Path & FileName & """ -c .setpdfwrite -f """ & Globals.Path & "SEC" & FileName & """"
                proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                proc.StartInfo.CreateNoWindow = True
                proc.Start()
                Try
                    proc.WaitForExit()
                Catch ex As InvalidOperationException
                End Try
                ' The exit code is read before Dispose because the process object no longer
                ' reports it once disposed.
                Dim ExitCode As Integer = proc.ExitCode
                proc.Dispose()
                proc.Close()

                Try
                    If ExitCode = 0 Then
                        WriteToLogFile("Delete file " & Globals.Path & FileName & " new recreated PDF")
                        ' The SEC copy is deleted once Ghostscript has recreated the file.
                        My.Computer.FileSystem.DeleteFile(Globals.Path & "SEC" & FileName)
                    Else
                        ' Ghostscript failed, so the original takes its name back.
                        WriteToLogFile("ERROR: Ghostscript could not recreate " & FileName)
                        ' Overwrite is True, so any failed or partial output under the original
                        ' name is replaced by the original file.
                        My.Computer.FileSystem.MoveFile(Globals.Path & "SEC" & FileName, Globals.Path & FileName, True)
                    End If
                Catch ex As Exception
                    WriteToLogFile("ERROR: " & ex.Message)
                End Try
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a password-protected PDF in one of two ways chosen by CheckSecPDFmoveORbreak. "Move"
    ''' moves it into the profile's subfolder of UnsupportedFilePath as CSV_myGUID plus
    ''' FileExtension. Any other value has Ghostscript rewrite it with the given password, using the
    ''' same SEC rename, delete and restore steps as RecreatePDFsub. Path is joined with a
    ''' backslash, so it should not end with one.
    ''' </summary>
    Sub RemoveSecuredPDF(ByVal Path As String, ByVal FileName As String, ByVal Password As String)

        Try
            If CheckSecPDFmoveORbreak = "Move" Then
                ' Move file to the error folder
                Try
                    WriteToLogFile("Try moving " & Path & "\" & FileName & " to error folder")
                    ' The target uses the global ProfileName and needs UnsupportedFilePath to end
                    ' with a separator. An existing target makes the move fail, which is only
                    ' logged.
                    My.Computer.FileSystem.MoveFile(Path & "\" & FileName, UnsupportedFilePath & ProfileName & "\" & CSV_myGUID & FileExtension)
                Catch ex As Exception
                    WriteToLogFile("ERROR: " & ex.Message)
                End Try
            Else
                'Break password and remove security from the PDF document
                Try
                    WriteToLogFile("Try break security from " & Path & "\" & FileName)
                    'Change filename so Ghostscript can save file with same name
                    My.Computer.FileSystem.RenameFile(Path & "\" & FileName, "SEC" & FileName)
                Catch ex As Exception
                    WriteToLogFile("ERROR: " & ex.Message)
                    Exit Sub
                End Try

                Try
                    Dim proc As New Process
                    proc.StartInfo.FileName = WorkingFolder & "\gswin32c.exe"
                    ' Double quotes in the password are escaped with a backslash so it stays one
                    ' quoted argument: pa"ss becomes -sPDFPassword="pa\"ss".
                    proc.StartInfo.Arguments = " -q -dNOPAUSE -dBATCH -sDEVICE=pdfwrite -sPDFPassword=""" & Replace(Password, """", "\""") & """ -sOutputFile=""" & Path & "\" & FileName & """ -c .setpdfwrite -f """ & Path & "\SEC" & FileName & """"
                    proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    proc.StartInfo.CreateNoWindow = True
                    proc.Start()
                    Try
                        proc.WaitForExit()
                    Catch ex As InvalidOperationException
                    End Try
                    Dim ExitCode As Integer = proc.ExitCode
                    proc.Dispose()
                    proc.Close()

                    Try
                        If ExitCode = 0 Then
                            WriteToLogFile("Delete file " & Path & "\" & FileName & " new None Secured PDF was created.")
                            My.Computer.FileSystem.DeleteFile(Path & "\SEC" & FileName)
                        Else
                            ' Ghostscript failed, for example on a wrong password, so the original takes its name back.
                            WriteToLogFile("ERROR: Ghostscript could not remove the security from " & FileName)
                            My.Computer.FileSystem.MoveFile(Path & "\SEC" & FileName, Path & "\" & FileName, True)
                        End If
                    Catch ex As Exception
                        WriteToLogFile("ERROR: " & ex.Message)
                    End Try

                Catch ex As Exception
                    WriteToLogFile("ERROR: " & ex.Message)
                End Try
            End If
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Converts a PDF to grey and then to pure black and white with Ghostscript at 300 dpi. The
    ''' output goes to Path plus CSV_myGUID plus FileExtension, and the input is deleted on success.
    ''' On failure the input is moved onto the output name, so later steps find a file under that
    ''' name either way.
    ''' </summary>
    Sub ConvertColorPDF2BW(ByVal Path As String, ByVal FileName As String, ByVal Threshold As String)

        'BW Level has a value between 0 - 100
        Dim GhostScriptArguments As String
        ' Start runs inside the Try, so a missing gswin32c.exe is only logged, and the input stays
        ' in place under its own name.
        Dim proc As New Process
        Try
            ' Null becomes an empty string, and Val of that is 0, so every shade above pure black
            ' turns white. A value over 100, such as 150, gives 1.5, which no shade exceeds, so
            ' the whole page turns black. InvariantCulture keeps a dot as the decimal mark, as
            ' PostScript needs, on systems whose culture writes 0,5.
            Threshold = System.Text.RegularExpressions.Regex.Replace(If(Threshold, ""), "[^0-9]", "")
            ' Threshold is cut down to digits and read as a percent, so "50" gives 0.5, "5" gives 0.05
            ' and "100" gives 1: lighter values turn white and darker ones black.
            GhostScriptArguments = " -q -dBATCH -dNOPAUSE -dNOPROMPT -sDEVICE=pdfwrite -sProcessColorModel=DeviceGray -sColorConversionStrategy=Gray -dOverrideICC -r300x300 -sOutputFile=""" & Path & "\" & CSV_myGUID & FileExtension & """ -c ""<< /Install { { " & (Val(Threshold) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & " gt { 1 } { 0 } ifelse } settransfer } >> setpagedevice"" -@ """ & Path & "\" & FileName & """"

            proc.StartInfo.FileName = WorkingFolder & "\gswin32c.exe"
            proc.StartInfo.Arguments = GhostScriptArguments
            proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            proc.StartInfo.CreateNoWindow = True
            proc.Start()
            Try
                proc.WaitForExit()
            Catch ex As InvalidOperationException
            End Try
            Dim ExitCode As Integer = proc.ExitCode
            proc.Dispose()
            proc.Close()
            If ExitCode <> 0 Then
                ' Ghostscript failed, so the input takes the place of the output and is imported as it is.
                WriteToLogFile("ERROR: Ghostscript could not convert " & FileName & " to black and white")
                My.Computer.FileSystem.MoveFile(Path & "\" & FileName, Path & "\" & CSV_myGUID & FileExtension, True)
                Exit Sub
            End If
            WriteToLogFile("Try to delete file: " & Path & "\" & FileName)
            ' The input is deleted only after a zero exit code, when the output file has been
            ' written.
            My.Computer.FileSystem.DeleteFile(Path & "\" & FileName)
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub


End Module
