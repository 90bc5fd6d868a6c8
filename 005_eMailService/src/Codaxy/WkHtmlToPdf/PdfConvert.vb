Namespace Codaxy.WkHtmlToPdf
    ''' <summary>
    ''' Turns an HTML page into a PDF with wkhtmltopdf.exe from the WorkingFolder, as the other
    ''' tools of the service are run.
    ''' </summary>
    Public Class PdfConvert
        ''' <summary>
        ''' The value is in milliseconds, so 60000 is one minute. Being Shared, a change applies to
        ''' every later conversion.
        ''' </summary>
        Public Shared Timeout As Integer = 60000

        Public Shared Sub ConvertHtmlToPdf(ByVal htmlFile As String, ByVal pdfFile As String)
            ' Wraps the two paths in a PdfDocument and a PdfOutput and runs the general overload.
            ConvertHtmlToPdf(New PdfDocument With {.Url = htmlFile}, New PdfOutput With {.OutputFilePath = pdfFile})
        End Sub

        Public Shared Sub ConvertHtmlToPdf(ByVal document As PdfDocument, ByVal output As PdfOutput)
            Dim proc As New Process
            proc.StartInfo.FileName = WorkingFolder & "\wkhtmltopdf.exe"
            proc.StartInfo.Arguments = "-q """ & document.Url & """ """ & output.OutputFilePath & """"
            proc.StartInfo.UseShellExecute = False
            proc.StartInfo.RedirectStandardError = True
            proc.StartInfo.CreateNoWindow = True
            proc.Start()
            ' Standard error is read to its end before waiting, so a full pipe cannot block
            ' wkhtmltopdf. The text is kept for the failure message.
            Dim errors As String = proc.StandardError.ReadToEnd()
            If Not proc.WaitForExit(Timeout) Then
                proc.Kill()
                Throw New PdfConvertTimeoutException()
            End If
            ' A zero exit code alone is not taken as success: the output file must exist too.
            If proc.ExitCode <> 0 OrElse Not IO.File.Exists(output.OutputFilePath) Then
                Throw New PdfConvertException("Html to PDF conversion of '" & document.Url & "' failed. Wkhtmltopdf output: " & errors)
            End If
        End Sub
    End Class
End Namespace
