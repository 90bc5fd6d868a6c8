Imports System.Data.OleDb
Imports System.IO
Imports Kofax.AscentCaptureModule

''' <summary>
''' Windows service that every SyncTime ms imports the files of each enabled profile (row of Batch1
''' in Batch.mdb) into batches of the capture host.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class AutoImport
    Inherits System.ServiceProcess.ServiceBase

    Sub New()
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Timer1 comes out of InitializeComponent disabled; enabling it here makes Elapsed fire every
    ''' SyncTime ms, again and again, as a System.Timers.Timer resets itself by default.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        WriteToLogFile("Timer is enabled and set to " & SyncTime)
        Timer1.Enabled = True
        Timer1.Interval = SyncTime
    End Sub

    Private Sub Timer1_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        'Check if import needs to be a specific time off day
        If ImportBetween = "1" Then
            ' Only the clock time counts, not the date, and both bounds are exclusive: for a
            ' window of 08:00 to 18:00, a tick at 12:00 imports and one at exactly 18:00 does not.
            If Now.TimeOfDay > ImportBetweenStart.TimeOfDay And Now.TimeOfDay < ImportBetweenEnd.TimeOfDay Then
                WriteToLogFile("Import is between " & ImportBetweenStart.TimeOfDay.ToString & " and " & ImportBetweenEnd.TimeOfDay.ToString & " Continue import")
            Else
                WriteToLogFile("Import is NOT between " & ImportBetweenStart.TimeOfDay.ToString & " and " & ImportBetweenEnd.TimeOfDay.ToString & " do NOT import")
                Exit Sub
            End If
        End If

        StartImport()
    End Sub

    ''' <summary>Reads the profiles of Batch1 and imports the folder of each enabled one.</summary>
    Public Sub StartImport()
        ' CheckStartOK is a busy flag. Elapsed runs on the thread pool and can fire while a long
        ' import still runs, so the later tick returns instead of importing the same files. The
        ' flag is set back to 1 at the end, even after an error.
        If CheckStartOK = "1" Then
            WriteToLogFile("CheckStartOK = 1 then start import")
            CheckStartOK = "0"
        Else
            WriteToLogFile("CheckStartOK = 0, the last import still runs")
            Exit Sub
        End If

        Try
            WriteToLogFile("Try open batch.mdb")
            ' The table is read whole and the connection closed before any file is touched. Each
            ' enabled row is copied into shared globals that ImportFolder and ImportFile read, so
            ' all of them must be set before ImportFolder runs.
            cn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WorkingFolder & "\Batch.mdb;")
            cn.Open()
            db = New OleDbDataAdapter("select * from Batch1", cn)
            Dim ds As New DataSet()
            db.Fill(ds)
            cn.Close()
            For Each row As DataRow In ds.Tables(0).Rows
                If row("Enabled") = False Then
                    WriteToLogFile("Profile " & row("ProfileName") & " is disabled and not imported")
                    Continue For
                End If
                ProfileName = row("ProfileName")
                Globals.Path = row("Path")
                FileTypes = row("FileTypes")
                FormType = row("FormType")
                BatchDescription = row("BatchDescription")
                Separation = row("Separation")
                CSVfile = row("CSVfile")
                BatchFieldsEnabled = row("BatchFieldsEnabled")
                BatchFieldName01 = row("BatchFieldName01")
                BatchFieldValue01 = row("BatchFieldValue01")
                BatchFieldName02 = row("BatchFieldName02")
                BatchFieldValue02 = row("BatchFieldValue02")
                BatchFieldName03 = row("BatchFieldName03")
                BatchFieldValue03 = row("BatchFieldValue03")
                ImportFolder()
            Next
        Catch ex As Exception
            ' An error here ends the run, and the profiles after the failing one wait for the next
            ' tick.
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        CheckStartOK = "1"
    End Sub

    ''' <summary>Imports every file of the profile's Path; a file that fails goes to TMP.</summary>
    Sub ImportFolder()
        WriteToLogFile("Import profile " & ProfileName & " from " & Globals.Path)
        ' The login happens once, on the first profile imported, and m_oApp is kept for later
        ' profiles and ticks.
        If m_oImportLogin Is Nothing Then
            m_oImportLogin = New ImportLogin
            m_oApp = m_oImportLogin.Login(UserprofilUsername, UserProfilPassword)
        End If

        If unZIPenabled = "1" Then
            ' Archives are unpacked before the folder is listed, so their files are imported in
            ' this same pass.
            For Each zipFile As String In Directory.GetFiles(Globals.Path, "*.zip")
                unZIPfile(zipFile, System.IO.Path.GetFileName(zipFile), Globals.Path)
            Next
        End If

        For Each file As String In Directory.GetFiles(Globals.Path)
            GlobalFile = New FileInfo(file)
            FileExtension = GlobalFile.Extension
            'An index file is read with the file that it belongs to
            If CSVfile = "1" And UCase(FileExtension) = UCase("." & CSV_FileExtension) Then Continue For
            ' A failing file is logged and moved by MoveFilesToTMP, and the loop goes on with the
            ' next file.
            Try
                ImportFile()
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
                MoveFilesToTMP(GlobalFile.FullName, GlobalFile.Name)
            End Try
        Next

        ' When BatchCreated is 1, the batch is closed after the last file. With separations that
        ' don't close per file, all of the profile's files share the batch that the first one
        ' made.
        If BatchCreated = "1" Then CloseTheBatch()
    End Sub

    ''' <summary>Checks and imports GlobalFile into the open batch, creating the batch first.</summary>
    Sub ImportFile()
        Dim FileName As String = GlobalFile.Name
        ' CSV_Array is cleared so the previous file's index values aren't written into this file's
        ' document. The GUID is a fresh name for the files renamed below.
        CSV_Array = Nothing
        CSV_myGUID = Guid.NewGuid().ToString()

        ' This is a case-blind substring test. With FileTypes "PDF,TIFF", a .TIF file passes
        ' because TIF is inside TIFF. A file without an extension also passes, because any text
        ' contains the empty string.
        If Not UCase(FileTypes).Contains(UCase(FileExtension.TrimStart("."c))) Then
            WriteToLogFile("File type of " & FileName & " is not supported, move it to the error folder")
            My.Computer.FileSystem.MoveFile(GlobalFile.FullName, UnsupportedFilePath & ProfileName & "\" & FileName, True)
            ActionErrorFolder(SendemailToONOFF, StartaProgramONOFF, WriteToEventViewerONOFF, FileName, ProfileName, "File type is not supported")
            Exit Sub
        End If

        ' Cuts four characters, taken as a dot and a three-letter extension: C:\in\scan.pdf with
        ' CSV_FileExtension csv gives C:\in\scan.csv.
        Dim IndexFile As String = Left(GlobalFile.FullName, Len(GlobalFile.FullName) - 4) & "." & CSV_FileExtension
        If CSVfile = "1" And My.Computer.FileSystem.FileExists(IndexFile) Then
            ' CSV_Array is filled here and later written into the index fields. IndexFile then
            ' names the GUID-named index file, so the backup or delete step finds it.
            CSVsplitARRAY(GlobalFile.FullName)
            RenameCSVfile(GlobalFile.FullName, CSV_myGUID & FileExtension)
            IndexFile = Globals.Path & CSV_myGUID & "." & CSV_FileExtension
        End If

        If UCase(FileExtension) = ".PDF" Then
            If RecreatePDF = "1" Then RecreatePDFsub(Globals.Path, FileName)
            ' An encrypted PDF has an /Encrypt entry in its trailer, so the raw text is searched
            ' for it. With Move the file isn't imported; otherwise the import goes on after
            ' RemoveSecuredPDF.
            If CheckSecuredPDF = "1" And My.Computer.FileSystem.ReadAllText(GlobalFile.FullName).Contains("/Encrypt") Then
                WriteToLogFile(FileName & " is secured")
                RemoveSecuredPDF(Globals.Path, FileName, "")
                If CheckSecPDFmoveORbreak = "Move" Then Exit Sub
            End If
            ' AndAlso keeps ghostscript from running when the check is off. After a conversion,
            ' the GUID-named file is the one imported and then backed up or deleted.
            If CheckColorPDF = "1" AndAlso HasColour(GlobalFile.FullName) Then
                WriteToLogFile(FileName & " has colour")
                If CheckColPDFconvertORmove = "Convert" Then
                    ConvertColorPDF2BW(Globals.Path, FileName, BWThreshold)
                    GlobalFile = New FileInfo(Globals.Path & CSV_myGUID & FileExtension)
                Else
                    My.Computer.FileSystem.MoveFile(GlobalFile.FullName, UnsupportedFilePath & ProfileName & "\" & FileName, True)
                    Exit Sub
                End If
            End If
        End If

        ' The batch is made by the first file that passes every check, so an empty folder, or one
        ' whose files are all rejected, makes no batch. A batch field is set only when its name
        ' isn't empty.
        If BatchCreated <> "1" Then
            BatchName = BatchNameFunction("")
            WriteToLogFile("Create batch " & BatchName)
            m_oBatch = m_oApp.CreateBatch(FormType)
            m_oBatch.Name = BatchName
            If BatchFieldsEnabled = "1" Then
                If BatchFieldName01 <> "" Then m_oBatch.BatchFields(BatchFieldName01).Value = BatchFieldValue01
                If BatchFieldName02 <> "" Then m_oBatch.BatchFields(BatchFieldName02).Value = BatchFieldValue02
                If BatchFieldName03 <> "" Then m_oBatch.BatchFields(BatchFieldName03).Value = BatchFieldValue03
            End If
            BatchCreated = "1"
        End If

        WriteToLogFile("Import " & GlobalFile.FullName & " into batch " & BatchName)
        oPages = m_oApp.ImportFile(GlobalFile.FullName)
        ' Loose-pages separations leave the pages loose. Otherwise each file becomes one FormType
        ' document, with CSV_Array's values going into index fields 0, 1, 2 and so on, in order.
        If Not (Separation = "Loose pages" Or Separation = "1 File/Batch - loose pages") Then
            oFormType = m_oBatch.FormTypes(FormType)
            oDocument = m_oBatch.CreateDocument(oFormType)
            oDocument.InsertPages(oPages)
            If CSV_Array IsNot Nothing Then
                For i As Integer = 0 To UBound(CSV_Array)
                    oDocument.IndexFields(i).Value = CSV_Array(i)
                Next
            End If
        End If
        PageCount = oPages.Count
        File_Name = Format(Now, "yyyyMMddHHmmssfffffff") & FileName
        If Statistics = "1" Then StatisticsWrite(Now.ToShortDateString, Now.ToLongTimeString, ProfileName, BatchName, Globals.Path, File_Name, PageCount)

        ' The file and its index file are moved to the profile's backup folder, overwriting any
        ' file there, or deleted. An absent one, such as an index file that never existed, is
        ' skipped.
        For Each source As String In {GlobalFile.FullName, IndexFile}
            If Not My.Computer.FileSystem.FileExists(source) Then Continue For
            If BackUpYesNo = "1" Then
                My.Computer.FileSystem.MoveFile(source, BackUpFolder & ProfileName & "\" & System.IO.Path.GetFileName(source), True)
            Else
                My.Computer.FileSystem.DeleteFile(source)
            End If
        Next

        ' These separations close the batch after each file instead of at the end of ImportFolder.
        If Separation = "1 File/Batch" Or Separation = "1 File/Batch - loose pages" Then CloseTheBatch()
    End Sub

    ''' <summary>Whether a page of the PDF has colour: ghostscript's ink coverage shows cyan, magenta or yellow.</summary>
    Function HasColour(ByVal PdfFile As String) As Boolean
        Dim proc As New Process
        proc.StartInfo.FileName = WorkingFolder & "\gswin32c.exe"
        ' The inkcov device writes one line per page with the cyan, magenta, yellow and black
        ' coverage followed by CMYK OK; -sOutputFile=- sends it to standard output.
        proc.StartInfo.Arguments = " -q -dNOPAUSE -dBATCH -sDEVICE=inkcov -sOutputFile=- """ & PdfFile & """"
        proc.StartInfo.UseShellExecute = False
        proc.StartInfo.RedirectStandardOutput = True
        proc.StartInfo.CreateNoWindow = True
        proc.Start()
        Dim Coverage As String = proc.StandardOutput.ReadToEnd()
        proc.WaitForExit()
        proc.Close()
        Return Coverage.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Any(Function(line) line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Take(3).Any(Function(ink) Val(ink) > 0))
    End Function

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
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
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New AutoImport})
    End Sub

    'Required by the Windows Component Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Timer1.Enabled = False
        Me.ServiceName = "Autoimport - folder"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    Friend WithEvents Timer1 As System.Timers.Timer
End Class
