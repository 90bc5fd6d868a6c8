Imports Microsoft.Win32
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One WorkingFolder and one set of registry settings for the whole run (the parts read their
''' settings once), made before any part's Globals is first used.
''' </summary>
Public Module TestEnvironment
    Public Const ConfigKey As String = "HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration"
    Public WorkingFolder As String

    ''' <summary>Called by each test class before it touches a part.</summary>
    Public Sub Prepare()
        If WorkingFolder IsNot Nothing Then Return
        WorkingFolder = Path.Combine(Path.GetTempPath(), "backend-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(WorkingFolder, "Logs"))
        Directory.CreateDirectory(Path.Combine(WorkingFolder, "TMP"))
        Registry.SetValue(ConfigKey, "WorkingFolder", WorkingFolder)
        Registry.SetValue(ConfigKey, "LoggingToFile", "1")
        Registry.SetValue(ConfigKey, "ConvertFiles", "1")
        Execute(Path.Combine(WorkingFolder, "Batch.mdb"), File.ReadAllText(DataFile("Batch.sql")))
    End Sub

    Public Function DataFile(ByVal name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    ''' <summary>Runs SQL with positional values on a SQLite file (made if missing).</summary>
    Public Sub Execute(ByVal database As String, ByVal sql As String, ParamArray values() As Object)
        Using cn As New SqliteConnection("Data Source=" & database)
            cn.Open()
            Using cmd As New SqliteCommand(sql, cn)
                For Each value As Object In values
                    cmd.Parameters.Add(New SqliteParameter With {.Value = value})
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A new empty folder under the WorkingFolder.</summary>
    Public Function NewFolder(ByVal name As String) As String
        Dim folder As String = Path.Combine(WorkingFolder, name & "-" & Guid.NewGuid().ToString("N").Substring(0, 6))
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
