' Converts a single Office file to PDF through Office automation, with one routine per
' application. Word documents are opened with OpenNoRepairDialog, workbooks with Workbooks.Open
' and presentations with Presentations.Open, and each is exported with ExportAsFixedFormat.
' ConvertOfficeDokuments calls one routine per file it finds. Errors from opening or exporting are
' logged through WriteToLogFile instead of reaching the caller, and a file that fails there keeps
' its source.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports VB = Microsoft.VisualBasic

''' <summary>
''' Each converter starts its own Office instance for a single file, writes the PDF beside it and,
''' once it is written, deletes the source. Every file name passed in must start with a
''' one-character prefix such as "-", which the PDF name drops.
''' </summary>
Module ConvertFunction
    ''' <summary>
    ''' Export settings are held in locals to be passed positionally: PDF for print, whole document,
    ''' content only, keeping document properties, IRM and Word bookmarks, with structure tags and
    ''' bitmaps for missing fonts, and not PDF/A. From and To are 0 since only a page range uses
    ''' them.
    ''' </summary>
    Public Sub ConvertWord(ByVal WordFile As String)
        Dim wrdApp As Word.ApplicationClass
        Dim wrdDoc As Word.Document
        Dim strFileWithPath As String
        Dim strFileWordPDF As String
        Dim ExportFormat As Word.WdExportFormat
        Dim OpenAfterExport As Boolean
        Dim OptimizeFor As Word.WdExportOptimizeFor
        Dim Range As Word.WdExportRange
        Dim From As Integer
        Dim [To] As Integer
        Dim Item As Word.WdExportItem
        Dim IncludeDocProps As Boolean
        Dim KeepIRM As Boolean
        Dim CreateBookmarks As Word.WdExportCreateBookmarks
        Dim DocStructureTags As Boolean
        Dim BitmapMissingFonts As Boolean
        Dim UseISO19005_1 As Boolean
        Dim Exported As Boolean = False
        WriteToLogFile("Start of Convert Function")
        wrdApp = New Word.ApplicationClass()
        wrdDoc = Nothing
        strFileWithPath = WordFile
        WriteToLogFile("catch wordfile " & WordFile)
        WriteToLogFile("try to create PDF " & VB.Left(My.Computer.FileSystem.GetParentPath(WordFile) + "\" & Mid(My.Computer.FileSystem.GetName(WordFile), 2), InStrRev(WordFile, ".") - 1) & "pdf")
        ' The PDF name drops the first character of the file name and replaces the extension. For
        ' "C:\in\-a.doc" the last dot is at 9; "C:\in\a.doc" is cut to 8 characters, "C:\in\a.",
        ' and "pdf" is added. Removing one character moves the dot left by one, which the "- 1"
        ' matches.
        strFileWordPDF = VB.Left(My.Computer.FileSystem.GetParentPath(WordFile) & "\" & Mid(My.Computer.FileSystem.GetName(WordFile), 2), InStrRev(WordFile, ".") - 1) & "pdf"
        ExportFormat = Word.WdExportFormat.wdExportFormatPDF
        OpenAfterExport = False
        OptimizeFor = Word.WdExportOptimizeFor.wdExportOptimizeForPrint
        Range = Word.WdExportRange.wdExportAllDocument
        From = 0
        [To] = 0
        Item = Word.WdExportItem.wdExportDocumentContent
        IncludeDocProps = True
        KeepIRM = True
        CreateBookmarks = Word.WdExportCreateBookmarks.wdExportCreateWordBookmarks
        DocStructureTags = True
        BitmapMissingFonts = True
        UseISO19005_1 = False

        Try
            ' Open the Word document.
            WriteToLogFile("try to open Word document " & strFileWithPath)
            ' If opening raises, wrdDoc stays Nothing, no export happens and Exported stays False.
            wrdDoc = wrdApp.Documents.OpenNoRepairDialog(strFileWithPath, , , , , , , , , , , , True)
            WriteToLogFile("Successed open Word document " & strFileWithPath)
            If Not (wrdDoc Is Nothing) Then

                WriteToLogFile("try to export it with parameters")
                wrdDoc.ExportAsFixedFormat(strFileWordPDF, ExportFormat, OpenAfterExport, OptimizeFor, Range, From, [To], Item, IncludeDocProps, KeepIRM, CreateBookmarks, DocStructureTags, BitmapMissingFonts, UseISO19005_1)
                ' Set only after the export returns, so an export that throws keeps the source
                ' file.
                Exported = True
            End If
        Catch ex As Exception
            WriteToLogFile(ex.Message)
        Finally
            ' Close and release the Document object.
            WriteToLogFile("Close and release the Document object.")
            If Not (wrdDoc Is Nothing) Then

                ' False closes without saving, so changes are not written back to the source.
                wrdDoc.Close(False)
                wrdDoc = Nothing
            End If

            ' Quit Word and release the ApplicationClass object.
            If Not (wrdApp Is Nothing) Then

                ' Quit ends the Word instance this call created; every call starts its own.
                wrdApp.Quit()

                wrdApp = Nothing
            End If

            ' Collect garbage.
            GC.Collect()
            ' Two collect-and-wait rounds let the runtime finalize the released COM wrappers,
            ' including any freed only after the first round's finalizers ran.
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Try
                ' Deletion follows Quit and the collections so the file is no longer held open by
                ' Word. A file that was not exported stays.
                If Exported Then My.Computer.FileSystem.DeleteFile(WordFile)
            Catch ex As Exception
                WriteToLogFile(ex.Message)
            End Try


        End Try
    End Sub


    ''' <summary>
    ''' Follows ConvertWord step for step with Excel objects; the workbook is exported as
    ''' standard-quality PDF with document properties, ignoring print areas.
    ''' </summary>
    Public Sub ConvertExcel(ByVal ExcelFile As String)
        Dim objApp As Excel.ApplicationClass
        Dim objWorkbook As Excel.Workbook
        Dim strFileWithPath As String
        Dim strFileExcelPDF As String
        Dim format As Excel.XlFixedFormatType
        Dim quality As Excel.XlFixedFormatQuality
        Dim bOpenAfterPublish As Boolean
        Dim bIncludeDocProps As Boolean
        Dim bIgnorePrintAreas As Boolean
        Dim Exported As Boolean = False
        objApp = New Excel.ApplicationClass()
        objWorkbook = Nothing
        strFileWithPath = ExcelFile
        ' Named like the Word PDF: "D:\x\-book.xls" gives "D:\x\book.pdf".
        strFileExcelPDF = VB.Left(My.Computer.FileSystem.GetParentPath(ExcelFile) + "\" & Mid(My.Computer.FileSystem.GetName(ExcelFile), 2), InStrRev(ExcelFile, ".") - 1) + "pdf"
        format = Excel.XlFixedFormatType.xlTypePDF
        quality = Excel.XlFixedFormatQuality.xlQualityStandard
        bOpenAfterPublish = False
        bIncludeDocProps = True
        bIgnorePrintAreas = True

        Try
            ' Open the Excel document.
            objWorkbook = objApp.Workbooks.Open(strFileWithPath, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, _
                    System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing)

            If Not (objWorkbook Is Nothing) Then
                ' System.Type.Missing as From and To leaves the page range unbounded.
                objWorkbook.ExportAsFixedFormat(format, strFileExcelPDF, quality, bIncludeDocProps, bIgnorePrintAreas, System.Type.Missing, System.Type.Missing, bOpenAfterPublish, System.Type.Missing)
                Exported = True
            End If
        Catch ex As Exception
            WriteToLogFile(ex.Message)
        Finally
            ' Close and release the Document object.
            If Not (objWorkbook Is Nothing) Then

                ' False closes without saving; the file name and routing arguments are left to
                ' Excel.
                objWorkbook.Close(False, System.Type.Missing, System.Type.Missing)
                objWorkbook = Nothing
            End If

            ' Quit Excel and release the ApplicationClass object.
            If Not (objApp Is Nothing) Then

                objApp.Quit()

                objApp = Nothing
            End If

            ' Collect garbage.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Try
                ' A workbook that was not exported stays.
                If Exported Then My.Computer.FileSystem.DeleteFile(ExcelFile)
            Catch ex As Exception
                WriteToLogFile(ex.Message)
            End Try


        End Try

    End Sub

    ''' <summary>
    ''' Unlike the other two converters, the whole sequence sits in the Try, so the source is
    ''' deleted only after export, close and quit all returned; an exception at any earlier step
    ''' skips the deletion.
    ''' </summary>
    Public Sub ConvertPowerPoint(ByVal PowerPointFile As String)
        Dim objPowerPoint As PowerPoint.Application = Nothing
        Dim objPresentation As PowerPoint.Presentation = Nothing
        Try
            objPowerPoint = New PowerPoint.Application
            ' ReadOnly is msoTrue and Untitled and WithWindow are msoFalse, so the presentation
            ' opens read-only without a window.
            objPresentation = objPowerPoint.Presentations.Open(PowerPointFile, MsoTriState.msoTrue, MsoTriState.msoFalse, MsoTriState.msoFalse)
            ' The PDF is named as in ConvertWord and exported with print intent, unframed slides,
            ' one slide per page, hidden slides left out and all slides in range.
            objPresentation.ExportAsFixedFormat(VB.Left(My.Computer.FileSystem.GetParentPath(PowerPointFile) & "\" & Mid(My.Computer.FileSystem.GetName(PowerPointFile), 2), InStrRev(PowerPointFile, ".") - 1) & "pdf", PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF, PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint, MsoTriState.msoFalse, PowerPoint.PpPrintHandoutOrder.ppPrintHandoutHorizontalFirst, PowerPoint.PpPrintOutputType.ppPrintOutputSlides, MsoTriState.msoFalse, Nothing, PowerPoint.PpPrintRangeType.ppPrintAll, "", False, False, False, True, True)
            objPresentation.Close()
            objPresentation = Nothing
            objPowerPoint.Quit()
            objPowerPoint = Nothing
            GC.Collect()
            ' Runs only after the presentation is closed and PowerPoint has quit, so the file is
            ' removed once the application is done with it.
            My.Computer.FileSystem.DeleteFile(PowerPointFile)
        Catch ex As Exception
            WriteToLogFile(ex.Message)
        Finally
            ' After an error the presentation is closed and PowerPoint quit here.
            If Not (objPresentation Is Nothing) Then objPresentation.Close()
            If Not (objPowerPoint Is Nothing) Then objPowerPoint.Quit()
        End Try
    End Sub

End Module
