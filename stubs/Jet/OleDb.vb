' Stand-in for Jet (System.Data.OleDb) under Mono, where OleDb is not implemented.
' Only the members the parts call; the file named by Data Source= is a SQLite file made from
' schema/*.sql, and the work is done by Mono.Data.Sqlite. Compiled into each part on non-Windows.
Imports System.Data
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim source As String = Regex.Match(connectionString, "Data Source=([^;]*)").Groups(1).Value
            Inner = New SqliteConnection("Data Source=" & source.Replace("\"c, IO.Path.DirectorySeparatorChar) & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Inner As SqliteCommand
        Public ReadOnly Parameters As OleDbParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Inner = New SqliteCommand(commandText, connection.Inner)
            Parameters = New OleDbParameterCollection(Inner)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly command As SqliteCommand

        Friend Sub New(ByVal command As SqliteCommand)
            Me.command = command
        End Sub

        ' Jet binds "?" by position and ignores the name, so the parameter is added unnamed.
        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqliteParameter
            Dim parameter As New SqliteParameter With {.Value = value}
            command.Parameters.Add(parameter)
            Return parameter
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public ReadOnly SelectCommand As OleDbCommand

        Public Sub New(ByVal selectCommandText As String, ByVal connection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, connection)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return New SqliteDataAdapter(SelectCommand.Inner).Fill(dataSet)
        End Function
    End Class
End Namespace
