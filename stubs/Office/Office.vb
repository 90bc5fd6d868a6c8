' Stand-in for the Office interop assemblies (Microsoft.Office.Interop.Word, .Excel, .PowerPoint
' and the Office core), which need Office and COM. Only the members that 001_Convert calls.
' ExportAsFixedFormat hands the document to LibreOffice headless and writes the PDF where asked.
Namespace Microsoft.Office.Core
    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum
End Namespace

Namespace Microsoft.Office.Interop
    Friend Module LibreOffice
        ' Converts sourceFile to PDF with "soffice --headless --convert-to pdf" and moves the
        ' result to pdfFile.
        Sub ExportPdf(ByVal sourceFile As String, ByVal pdfFile As String)
            ' The caller joins paths with backslashes; soffice is no Mono program, so it gets a plain path.
            sourceFile = IO.Path.GetFullPath(sourceFile.Replace("\"c, IO.Path.DirectorySeparatorChar))
            Dim outDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "soffice-" & Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(outDir)
            Try
                Dim info As New System.Diagnostics.ProcessStartInfo("soffice", String.Format("-env:UserInstallation=file://{0}/profile --headless --convert-to pdf --outdir ""{0}"" ""{1}""", outDir, sourceFile))
                info.UseShellExecute = False
                info.RedirectStandardOutput = True
                info.RedirectStandardError = True
                Using p As System.Diagnostics.Process = System.Diagnostics.Process.Start(info)
                    Dim errors As String = p.StandardError.ReadToEnd() & p.StandardOutput.ReadToEnd()
                    p.WaitForExit()
                    Dim result As String = IO.Path.Combine(outDir, IO.Path.GetFileNameWithoutExtension(sourceFile) & ".pdf")
                    If Not IO.File.Exists(result) Then Throw New System.Runtime.InteropServices.COMException("Export failed: " & errors)
                    If IO.File.Exists(pdfFile) Then IO.File.Delete(pdfFile)
                    IO.File.Move(result, pdfFile)
                End Using
            Finally
                IO.Directory.Delete(outDir, True)
            End Try
        End Sub

        Function OpenFile(ByVal fileName As Object) As String
            If Not IO.File.Exists(fileName) Then Throw New System.Runtime.InteropServices.COMException("File not found: " & fileName)
            Return fileName
        End Function
    End Module
End Namespace

Namespace Microsoft.Office.Interop.Word
    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum
    Public Enum WdExportOptimizeFor
        wdExportOptimizeForPrint = 0
    End Enum
    Public Enum WdExportRange
        wdExportAllDocument = 0
    End Enum
    Public Enum WdExportItem
        wdExportDocumentContent = 0
    End Enum
    Public Enum WdExportCreateBookmarks
        wdExportCreateWordBookmarks = 2
    End Enum

    Public Class ApplicationClass
        Public ReadOnly Documents As New Documents

        ''' <summary>
        ''' Quit does nothing in this stub, while Word's Quit closes the application.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Documents
        Public Function OpenNoRepairDialog(ByRef FileName As Object, Optional ByRef ConfirmConversions As Object = Nothing, Optional ByRef [ReadOnly] As Object = Nothing, Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef PasswordDocument As Object = Nothing, Optional ByRef PasswordTemplate As Object = Nothing, Optional ByRef Revert As Object = Nothing, Optional ByRef WritePasswordDocument As Object = Nothing, Optional ByRef WritePasswordTemplate As Object = Nothing, Optional ByRef Format As Object = Nothing, Optional ByRef Encoding As Object = Nothing, Optional ByRef Visible As Object = Nothing, Optional ByRef OpenAndRepair As Object = Nothing) As Document
            Return New Document With {.FullName = OpenFile(FileName)}
        End Function
    End Class

    Public Class Document
        Public FullName As String

        ''' <summary>
        ''' Every argument after ExportFormat is ignored and the whole document is always exported
        ''' to PDF, unlike Word, which honours Range, From, To, Item and the other options.
        ''' </summary>
        Public Sub ExportAsFixedFormat(ByVal OutputFileName As String, ByVal ExportFormat As WdExportFormat, Optional ByVal OpenAfterExport As Boolean = False, Optional ByVal OptimizeFor As WdExportOptimizeFor = 0, Optional ByVal Range As WdExportRange = 0, Optional ByVal From As Integer = 1, Optional ByVal [To] As Integer = 1, Optional ByVal Item As WdExportItem = 0, Optional ByVal IncludeDocProps As Boolean = False, Optional ByVal KeepIRM As Boolean = True, Optional ByVal CreateBookmarks As WdExportCreateBookmarks = 0, Optional ByVal DocStructureTags As Boolean = True, Optional ByVal BitmapMissingFonts As Boolean = True, Optional ByVal UseISO19005_1 As Boolean = False)
            ExportPdf(FullName, OutputFileName)
        End Sub

        ''' <summary>
        ''' SaveChanges is ignored and nothing is closed here, unlike Word, where Close closes the
        ''' document.
        ''' </summary>
        Public Sub Close(Optional ByRef SaveChanges As Object = Nothing)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlFixedFormatType
        xlTypePDF = 0
    End Enum
    Public Enum XlFixedFormatQuality
        xlQualityStandard = 0
    End Enum

    Public Class ApplicationClass
        Public ReadOnly Workbooks As New Workbooks

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Public Function Open(ByVal Filename As String, ParamArray ignored() As Object) As Workbook
            Return New Workbook With {.FullName = OpenFile(Filename)}
        End Function
    End Class

    Public Class Workbook
        Public FullName As String

        ''' <summary>
        ''' Type is ignored, so even xlTypeXPS would give a PDF here, unlike Excel, which writes XPS
        ''' for it; the other arguments are dropped too.
        ''' </summary>
        Public Sub ExportAsFixedFormat(ByVal Type As XlFixedFormatType, ByVal Filename As Object, ParamArray ignored() As Object)
            ExportPdf(FullName, Filename)
        End Sub

        Public Sub Close(ParamArray ignored() As Object)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Interop.PowerPoint
    Public Enum PpFixedFormatType
        ppFixedFormatTypePDF = 2
    End Enum
    Public Enum PpFixedFormatIntent
        ppFixedFormatIntentPrint = 2
    End Enum
    Public Enum PpPrintHandoutOrder
        ppPrintHandoutHorizontalFirst = 2
    End Enum
    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
    End Enum
    Public Enum PpPrintRangeType
        ppPrintAll = 1
    End Enum

    Public Class Application
        Public ReadOnly Presentations As New Presentations

        Public Sub Quit()
        End Sub
    End Class

    Public Class Presentations
        Public Function Open(ByVal FileName As String, ParamArray ignored() As Object) As Presentation
            Return New Presentation With {.FullName = OpenFile(FileName)}
        End Function
    End Class

    Public Class Presentation
        Public FullName As String

        ''' <summary>
        ''' FixedFormatType is ignored, so this stub writes a PDF for any type, unlike PowerPoint.
        ''' </summary>
        Public Sub ExportAsFixedFormat(ByVal Path As String, ByVal FixedFormatType As PpFixedFormatType, ParamArray ignored() As Object)
            ExportPdf(FullName, Path)
        End Sub

        Public Sub Close()
        End Sub
    End Class
End Namespace
