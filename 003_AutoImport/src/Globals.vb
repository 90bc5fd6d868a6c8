' Holds the process-wide state of the folder import. This covers settings read from the registry,
' the shared database and capture session objects, and per-file and per-batch values that other
' code sets and reads. The registry-backed fields are filled when the module is first accessed, so
' later registry edits are not seen until the process restarts. Most settings come from the
' Configuration key under Wow6432Node, which is the key a 32-bit process sees on 64-bit Windows,
' and a few come from its Folder subkey. Most other fields start empty and are overwritten as work
' moves on.
Imports System.Data.OleDb
Imports Kofax.AscentCaptureModule

Module Globals


    ''' <summary>
    ''' Shared OleDb connection and adapter. Both start as Nothing, so code that uses them must
    ''' assign them first or check them for Nothing.
    ''' </summary>
    Public cn As OleDbConnection = Nothing
    Public db As OleDbDataAdapter = Nothing

    ''' <summary>
    ''' Login and application objects of the capture session. They stay Nothing until set elsewhere,
    ''' so any batch work depends on them having been assigned first.
    ''' </summary>
    Public m_oImportLogin As ImportLogin


    Public m_oApp As Application

    ''' <summary>
    ''' Batch being worked on. Together with oFormType, oPages and oDocument below, it forms one
    ''' working set of capture objects, and each of these starts as Nothing.
    ''' </summary>
    Public m_oBatch As Batch

    Public ErrorFileName As String

    Public ErrorFileFullName As String

    ''' <summary>
    ''' Declared without a type, so it is Object and keeps whatever the registry returns: a String
    ''' for a text value, an Integer for a DWORD value, or Nothing when the key or value is absent.
    ''' </summary>
    Public SyncTime = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "SyncTime", Nothing)

    ''' <summary>
    ''' Every registry read here passes Nothing as its default, so a missing key or value yields
    ''' Nothing. For String fields it stays Nothing, so calling string methods on them throws unless
    ''' the value is checked first.
    ''' </summary>
    Public BackUpFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "Back-Upfolder", Nothing)
    Public BackUpYesNo As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpYesNo", Nothing)
    ''' <summary>
    ''' Integer fields convert the registry value implicitly. A missing value becomes 0, a DWORD
    ''' converts directly, and a numeric string such as "30" parses to 30. Non-numeric text throws
    ''' during module initialization, which makes the first access to the module fail.
    ''' </summary>
    Public DayBackUp As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "DayBackUp", Nothing)
    Public DeleteLogFilesAfter As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "DeleteLogFilesAfter", Nothing)
    Public UserprofilUsername As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "UserprofilUsername", Nothing)
    Public UserProfilPassword As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "UserprofilPassword", Nothing)
    Public WorkingFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "WorkingFolder", Nothing)
    ''' <summary>
    ''' Kept as text, unlike the Integer size limits below, so it must be converted before it can be
    ''' compared with a count.
    ''' </summary>
    Public MaxDocumentInBatch As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MaxDocumentInBatch", Nothing)
    ''' <summary>
    ''' Size bounds are Integer, so a text value too large for Integer throws on conversion, and a
    ''' missing value gives 0.
    ''' </summary>
    Public MaxFileSize As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MaxFileSize", Nothing)
    Public MinFileSize As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MinFileSize", Nothing)
    Public BatchNaming As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BatchNaming", Nothing)
    Public FileLength As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "FileLength", Nothing)
    Public LoggingToFile As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "LoggingToFile", Nothing)
    Public LogPath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "LogPath", Nothing)
    Public RestartCount As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "RestartCount", Nothing)
    ''' <summary>
    ''' Not read from the registry. It starts at 0 in each process, unlike RestartCount above, which
    ''' is loaded from the registry.
    ''' </summary>
    Public ReloginCounter As Integer = 0
    Public Separation As String

    ''' <summary>
    ''' Qualified in full, which keeps this capture type apart from the String field FormType
    ''' declared further down.
    ''' </summary>
    Public oFormType As Kofax.AscentCaptureModule.FormType = Nothing

    Public oPages As Pages = Nothing

    Public oDocument As Document = Nothing
    Public UnsupportedFilePath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "UnsupportedFilePath", Nothing)
    ''' <summary>
    ''' From here on, per-file and per-batch values are plain fields with no initial value. A value
    ''' left over from earlier work stays in place until code assigns a new one.
    ''' </summary>
    Public File_CreationTime As String

    Public File_Name As String
    Public BatchName As String
    Public PUID As String
    Public FormType As String
    Public Path As String
    Public FileType As String
    Public BatchDescription As String
    Public SubFolder As String
    Public NewBatchSubfolder As String

    Public Convert2BW As String
    Public ConvertThreshold As String
    Public BatchCreated As String
    Public SubFolderChangeCreate As String
    Public PageCount As Integer
    Public SetIndexField As String
    Public Indexfield_Name As String
    Public Indexfield_Value As String
    Public NewFilenameResize As String
    Public FullPathOrgFilenameResize As String
    Public GlobalFile As System.IO.FileInfo
    Public CSV_myGUID As String
    ''' <summary>
    ''' Typed Object, so whatever is stored here is used late-bound, and a wrong type shows up only
    ''' at run time.
    ''' </summary>
    Public CSV_Array As Object
    Public FileExtension As String
    Public AI_BatchID As String
    Public AI_DocID As String
    Public LastFolderinSUBdir As String

    Public Prio As String
    '************************************************'
    Public Statistics As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "Statistics", Nothing)
    ''' <summary>
    ''' Created once per process. Together with sSource, sLog and sMachine it supplies the source
    ''' name, log name and machine for writing events; "." is the EventLog name for the local
    ''' computer.
    ''' </summary>
    Public dlog As New System.Diagnostics.EventLog ' Initialisierung EventLog()
    Public sSource As String = "Auto Import"
    Public sLog As String = "Application"
    Public sMachine As String = "."
    '***********************************************'


    ' Standardeinstellungsvariablen aus der Registrierung
    Public CheckStartOK As String = "1"
    ''' <summary>
    ''' Image settings are read like the rest. A DPI value missing from the registry becomes 0.
    ''' </summary>
    Public NormalizeONOFF As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "NormalizeONOFF", Nothing)
    Public LessDPI As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "LessDPI", Nothing)
    Public MoreDPi As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MoreDPI", Nothing)
    Public ResizeDPI As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ResizeDPI", Nothing)
    Public MoveWrongFileType As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MoveWrongFileType", Nothing)
    Public ImportBetween As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ImportBetween", Nothing)
    ''' <summary>
    ''' Convert.ToDateTime turns a missing value (Nothing) into DateTime.MinValue instead of
    ''' throwing. A string is parsed with the current culture, so a text such as "07:00" gives the
    ''' current day at 07:00.
    ''' </summary>
    Public ImportBetweenStart As DateTime = Convert.ToDateTime(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ImportBetweenStart", Nothing))
    Public ImportBetweenEnd As DateTime = Convert.ToDateTime(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ImportBetweenEnd", Nothing))
    Public CheckPDF As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "CheckPDF", Nothing)
    Public RecreatePDF As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "RecreatePDF", Nothing)
    ''' <summary>
    ''' Converted to Double on load. A missing value becomes 0, and a number stored as text is
    ''' parsed.
    ''' </summary>
    Public PDFversionFF As Double = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "PDFversion", Nothing)
    Public CheckPDFmoveORdelete As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "CheckPDFmoveORdelete", Nothing)
    Public CheckModifiedTime As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "CheckModifiedTime", Nothing)
    Public CheckModifiedTimeSEC As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "CheckModifiedTimeSEC", Nothing)




    ''' <summary>
    ''' Profile values from here to FilesInFolder are not loaded in this module. They start as
    ''' Nothing, or 0 for the Integer, and must be assigned before use.
    ''' </summary>
    Public FileTypes As System.String

    Public CSVfile As system.string
    Public ProfileName As system.string
    Public BatchFieldsEnabled As system.string
    ''' <summary>
    ''' Three fixed name/value pairs instead of a collection, so handling a further batch field
    ''' would need new fields here.
    ''' </summary>
    Public BatchFieldName01 As system.string
    Public BatchFieldValue01 As system.string
    Public BatchFieldName02 As system.string
    Public BatchFieldValue02 As system.string
    Public BatchFieldName03 As system.string
    Public BatchFieldValue03 As system.string
    Public FilesInFolder As Integer
   

    ''' <summary>
    ''' Index-file delimiter, extension and delete-or-move setting, read from the registry. A
    ''' missing value leaves the field Nothing, so it must be checked before it is used to split or
    ''' match files.
    ''' </summary>
    Public CSV_splitCHAR As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "IndexFileDelimiter", Nothing)
    Public CSV_FileExtension As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "IndexFileExtension", Nothing)
    Public CSV_FileDelMove As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "IndexFileDelMove", Nothing)

    Public ConvertFiles As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ConvertFiles", Nothing)
    Public ConvertFiletypes As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ConvertFileTypes", Nothing)
    Public unZIPenabled As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "unZIPenabled", Nothing)

    Public CheckSecuredPDF As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "CheckSecuredPDF", Nothing)
    Public CheckSecPDFmoveORbreak As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "CheckSecPDFmoveORbreak", Nothing)
    Public CheckColorPDF As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "CheckColorPDF", Nothing)
    Public CheckColPDFconvertORmove As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "CheckColPDFconvertORmove", Nothing)
    Public BWThreshold As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BWThreshold", Nothing)

    ''' <summary>
    ''' Hard-coded string flag starting at "0", like CheckStartOK above, and not a Boolean.
    ''' </summary>
    Public DoNotImport As String = "0"

    ''' <summary>
    ''' These notification switches come from the Folder subkey, while the SMTP server settings
    ''' listed with them are read from Configuration itself.
    ''' </summary>
    Public SendemailToONOFF As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\Folder", "SendemailToONOFF", Nothing)
    Public SendemailToAddress As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\Folder", "SendemailToAddress", Nothing)
    Public StartaProgramONOFF As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\Folder", "StartaProgramONOFF", Nothing)
    Public StartaProgramUNC As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\Folder", "StartaProgramUNC", Nothing)
    Public WriteToEventViewerONOFF As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\Folder", "WriteToEventViewerONOFF", Nothing)
    Public OutgoingSMTPsrv As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPsrv", Nothing)
    Public OutgoingSMTPport As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPport", Nothing)
    Public AuthenticationYESNO As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "AuthenticationYESNO", Nothing)
    Public OutgoingSMTPencryption As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPencryption", Nothing)
    Public OutgoingSMTPusername As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPusername", Nothing)
    Public OutgoingSMTPpassword As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPpassword", Nothing)
    Public OutgoingSMTPfromAddress As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPfromAddress", Nothing)
    ''' <summary>
    ''' Reads the same Folder value as SendemailToAddress, so both fields start with equal text but
    ''' are separate variables afterwards.
    ''' </summary>
    Public OutgoingSMTPfolderToAddress As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\Folder", "SendemailToAddress", Nothing)
    Public FreqTime As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\Folder", "FreqTime", Nothing)
    ''' <summary>
    ''' Assigning Nothing to a DateTime gives its default, DateTime.MinValue, not a null. Code must
    ''' therefore compare against that value to tell whether the field has been set.
    ''' </summary>
    Public FreqDateTime As DateTime = Nothing

    Public DelChar As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "DelChar", Nothing)


End Module
