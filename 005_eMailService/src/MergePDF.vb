Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO

Public Class MergePDF

    ''' <summary>
    ''' Merges the files in array order into destinationFile. An empty array fails at
    ''' sourceFiles(0), and that error is handled by the Catch below like any other.
    ''' </summary>
    Public Shared Sub MergeFiles(ByVal destinationFile As String, ByVal sourceFiles() As String)

        'This method was found on the internet
        'Merges multiples PDF files into one PDF file
        Dim reader As PdfReader

        Dim readers As List(Of PdfReader) = New List(Of PdfReader)
        Dim output As FileStream = Nothing
        Try

            Dim f As Integer = 0
            Dim outFile As String = destinationFile
            Dim documentPageCounts As Integer
            Dim pageNumber As Integer = 0

            ' The first reader is opened before the Document exists because its first page
            ' size becomes the document's starting page size.
            reader = New PdfReader(sourceFiles(f))
            readers.Add(reader)

            documentPageCounts = readers(f).NumberOfPages


            Dim rotation As Integer
            Dim document As Document = New Document(readers(f).GetPageSizeWithRotation(1))
            output = New FileStream(outFile, FileMode.Create)
            Dim pdf As PdfWriter = PdfWriter.GetInstance(document, output)


            document.Open()
            Dim cb As PdfContentByte = pdf.DirectContent
            Dim page As PdfImportedPage

            While (f < sourceFiles.Length)
                pageNumber = 0

                While (pageNumber < documentPageCounts)

                    pageNumber = pageNumber + 1
                    ' The page size is set before NewPage so that each output page takes the
                    ' size of its source page, rotation included.
                    document.SetPageSize(readers(f).GetPageSizeWithRotation(pageNumber))
                    document.NewPage()
                    page = pdf.GetImportedPage(readers(f), pageNumber)
                    rotation = readers(f).GetPageRotation(pageNumber)
                    If (rotation = 90) Or (rotation = 270) Then
                        ' This matrix maps (x, y) to (y, height - x). It turns the imported
                        ' page a quarter turn and shifts it up by the rotated height so the
                        ' page lands inside the rotated page box.
                        cb.AddTemplate(page, 0, -1.0F, 1.0F, 0, 0, readers(f).GetPageSizeWithRotation(pageNumber).Height())
                    Else
                        cb.AddTemplate(page, 1.0F, 0, 0, 1.0F, 0, 0)
                    End If

                End While

                f = f + 1

                ' The next reader is only opened while a file remains, because readers(f)
                ' would otherwise be out of range.
                If (f < sourceFiles.Length) Then
                    reader = New PdfReader(sourceFiles(f))
                    readers.Add(reader)
                    documentPageCounts = readers(f).NumberOfPages
                End If
            End While
            document.Close()

            ' Readers are closed only after document.Close, since the imported pages are
            ' copied from them when the writer finishes.
            For z As Integer = 0 To readers.Count() - 1
                readers.Item(z).Close()
            Next

        Catch ex As Exception
            ' The error is logged and not rethrown, so callers carry on after a failed merge.
            WriteToLogFile(ex.Message)

            For z As Integer = 0 To readers.Count() - 1
                readers.Item(z).Close()
            Next
            ' The unfinished output file is released before TMP is moved.
            If Not output Is Nothing Then output.Close()

            'Most likely the attachment file name is too long for the merge algorithm to handle.
            'The merge does not produce a result - all processed files are saved in the TMP folder
            'in order to be able to provide error info these fiels are moved into the error folder

            'Possibly it was a large PDF which also lead to the Merge error
            'In any case the files have to be moved from the TMP folder to the error folder

            'Move folder that has not been deleted as the process was cancelled before Delete_Directory
            'could be completed
            'A copy is moved to the error folder (MOVE = copy & delete after success)
            Try
                ' Directory.Move fails if a folder with this MailUID already exists in the
                ' error folder. That failure is only logged.
                Directory.Move(eMailAttachmentPath & "TMP\", emailErrorFolder & MailUID)
            Catch ex2 As Exception
                WriteToLogFile("ERROR: " & ex2.Message)

            End Try

        End Try

    End Sub


End Class
