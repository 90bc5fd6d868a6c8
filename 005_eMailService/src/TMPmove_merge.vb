' Completes one mail's processing once its PDFs are in the TMP subfolder of eMailAttachmentPath.
' Depending on the download option, it moves the body PDF out alone, merges all given PDFs into
' one file, or merges the body with each attachment separately. Each output is named with
' UniqueGUID.myGUID() and written in TMP, then moved up one level, and TMP is then deleted with
' its contents.
Imports System.IO
Imports Microsoft.VisualBasic

Module TMPmove_merge

    ''' <summary>
    ''' DownloadOption is compared against exact strings, and an unmatched value leaves TMP
    ''' untouched. myArray is passed on as the list of PDF paths in merge order.
    ''' </summary>
    Public Sub MoveMerge(ByVal DownloadOption As String, ByVal myArray As Array)
        'When all attachments are downloaded and the download option is "one file only"
        'check if there is more than one file in TMP
        'if YES, merge the files into one file, otherwise proceed with provided folderpath

        Dim InputPDFs() As String
        Dim mergeFile As String
        'Only email appended or placed as a single file
        If DownloadOption = "email only" Then
            Try
                My.Computer.FileSystem.MoveFile(eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf", eMailAttachmentPath & UniqueGUID.myGUID() & "_mail.PDF")
                My.Computer.FileSystem.DeleteDirectory(eMailAttachmentPath & "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try

        End If

        'Only attachments placed as a single file
        If DownloadOption = "All Attachments in one file (No email)" Then
            Try
                mergeFile = UniqueGUID.myGUID() & "Merged.pdf"
                ' MergeFiles does not rethrow: on failure it logs the error and moves TMP into the
                ' error folder. The MoveFile below then fails, and that error is the one caught
                ' here.
                MergePDF.MergeFiles(eMailAttachmentPath & "TMP\" & mergeFile, myArray)

                WriteToLogFile("Try moving file " & mergeFile & " from TMP folder")
                My.Computer.FileSystem.MoveFile(eMailAttachmentPath & "TMP\" & mergeFile, eMailAttachmentPath & mergeFile)

                'remove TMP folder
                My.Computer.FileSystem.DeleteDirectory(eMailAttachmentPath & "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try

        End If

        ' Both page orders share this code, so whether the body comes first depends only on the
        ' order of paths in myArray.
        If DownloadOption = "email and attachments in one file (email first page)" Or DownloadOption = "email and attachments in one file (email last page)" Then

            Try
                mergeFile = UniqueGUID.myGUID() & "Merged.pdf"
                MergePDF.MergeFiles(eMailAttachmentPath & "TMP\" & mergeFile, myArray)

                WriteToLogFile("Try moving file " & mergeFile & " from TMP folder")
                My.Computer.FileSystem.MoveFile(eMailAttachmentPath & "TMP\" & mergeFile, eMailAttachmentPath & mergeFile)

                My.Computer.FileSystem.DeleteDirectory(eMailAttachmentPath & "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch ex As Exception
                WriteToLogFile(ex.Message & "TMPmove_merge.VB")
            End Try

        End If

        If DownloadOption = "email and attachments in separate files (email first page)" Or DownloadOption = "email and attachments in separate files (email last page)" Then

            Try
                ' Every attachment yields its own output with a copy of the body, so three
                ' attachments give three merged files.
                For Each foundFile As Object In myArray
                    ' Only the word "first" in the option puts the body before the attachment.
                    If DownloadOption.Contains("first") Then
                        InputPDFs = {eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf", CStr(foundFile)}
                    Else
                        InputPDFs = {CStr(foundFile), eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf"}
                    End If

                    mergeFile = UniqueGUID.myGUID() & "Merged.pdf"
                    MergePDF.MergeFiles(eMailAttachmentPath & "TMP\" & mergeFile, InputPDFs)

                    WriteToLogFile("Try moving file " & mergeFile & " from TMP folder")
                    My.Computer.FileSystem.MoveFile(eMailAttachmentPath & "TMP\" & mergeFile, eMailAttachmentPath & mergeFile)
                Next

                ' TMP is removed only after the loop, so an error partway through leaves TMP in
                ' place along with the outputs already moved.
                My.Computer.FileSystem.DeleteDirectory(eMailAttachmentPath & "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try

        End If
    End Sub

End Module
