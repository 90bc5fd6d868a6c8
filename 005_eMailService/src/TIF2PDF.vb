Imports System.IO

Module TIF2PDF

    ''' <summary>
    ''' Returns the path of the PDF beside the TIF. The path is returned even when conversion
    ''' failed; the TIF is then kept.
    ''' </summary>
    Function TiffToPDF(ByVal TIFfile As String)
        Dim PDFFile As String
        Dim taskFolder As String

        taskFolder = Path.GetDirectoryName(TIFfile)
        PDFFile = Path.GetFileNameWithoutExtension(TIFfile)
        Dim i As Integer = 0
        Dim pdfStream As IO.FileStream = Nothing
        Dim tifImage As System.Drawing.Bitmap = Nothing
        Dim Converted As Boolean = False
        Try
            'check file if it exists, if yes add number to file name
            WriteToLogFile("Before converting TIF to PDF check if file exists")
            ' For example, report.tif with report.pdf and report_1.pdf already present gives
            ' report_2.pdf.
            While My.Computer.FileSystem.FileExists(taskFolder & "\" & PDFFile & ".pdf")
                i = i + 1
                PDFFile = Path.GetFileNameWithoutExtension(TIFfile) & "_" & i
            End While
            If i > 0 Then
                ' The TIF is renamed to match the numbered PDF name. RenameFile takes a bare
                ' file name, not a path.
                My.Computer.FileSystem.RenameFile(Path.GetFullPath(TIFfile), Path.GetFileNameWithoutExtension(TIFfile) & "_" & i & ".tif")
                TIFfile = taskFolder + "\" + Path.GetFileNameWithoutExtension(TIFfile) & "_" & i & ".tif"
            End If

            ' A4 with zero margins so that the image can cover the whole page.
            Dim pdfDoc As New iTextSharp.text.Document(iTextSharp.text.PageSize.A4, 0.0F, 0.0F, 0.0F, 0.0F)
            pdfStream = New IO.FileStream(taskFolder + "\" + PDFFile + ".pdf", IO.FileMode.Create)
            Dim pdfWrite As iTextSharp.text.pdf.PdfWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(pdfDoc, pdfStream)
            tifImage = New System.Drawing.Bitmap(Path.GetFullPath(TIFfile))
            Dim total As Integer = tifImage.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page)

            pdfDoc.Open()
            Dim cb As iTextSharp.text.pdf.PdfContentByte = pdfWrite.DirectContent

            ' Each frame of a multi-page TIF becomes one PDF page.
            For currentFrame As Integer = 0 To total - 1
                tifImage.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, currentFrame)
                ' iTextSharp.LGPLv2.Core takes no System.Drawing image: the frame goes in as PNG bytes.
                Dim frame As New IO.MemoryStream()
                tifImage.Save(frame, System.Drawing.Imaging.ImageFormat.Png)
                Dim itsImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(frame.ToArray())
                'scaling and allowing sufficient size for an A4 page (in pixel)
                'but not too large to avoid activation of Large Object files
                itsImage.SetAbsolutePosition(0, 0)
                ' Height and width are scaled separately, so the image is stretched to A4
                ' without keeping its aspect ratio.
                itsImage.ScaleAbsoluteHeight(pdfDoc.PageSize.Height)
                itsImage.ScaleAbsoluteWidth(pdfDoc.PageSize.Width)
                cb.AddImage(itsImage)
                pdfDoc.NewPage()
            Next

            pdfDoc.Close()
            Converted = True

        Catch ex As Exception
            WriteToLogFile("ERROR: Could not create PDF from TIF")
        Finally
            ' The Bitmap holds the file it was loaded from, so it is disposed, and the PDF stream
            ' closed, before the TIF is deleted. The TIF is deleted only when its PDF was written.
            If Not tifImage Is Nothing Then tifImage.Dispose()
            If Not pdfStream Is Nothing Then pdfStream.Close()
            If Converted Then File.Delete(TIFfile)
        End Try

        Return taskFolder & "\" & PDFFile & ".pdf"
    End Function

End Module
