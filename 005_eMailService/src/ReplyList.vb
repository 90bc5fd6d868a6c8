''' <summary>
''' Looks up an email address in the DoNotReplyList table of WorkingFolder\Batch.mdb and returns the
''' string "True" or "False" for whether that address is flagged for the success case or the failure
''' case.
''' </summary>
Module ReplyList

    Public Function CheckReplyList(email As String, SuccessFailed As String) As String

        CheckReplyList = Nothing
        Dim DAReplyList As System.Data.OleDb.OleDbDataAdapter

        Dim cn As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WorkingFolder & "\Batch.mdb;")


        cn.Open()

        ' Any value other than exactly "Success" checks the Reply_Failed column instead.
        If SuccessFailed = "Success" Then

            DAReplyList = New System.Data.OleDb.OleDbDataAdapter("select * from DoNotReplyList where Reply_email = ? AND Reply_Success = 'True'", cn)
        Else

            DAReplyList = New System.Data.OleDb.OleDbDataAdapter("select * from DoNotReplyList where Reply_email = ? AND Reply_Failed = 'True'", cn)

        End If
        ' OleDb binds ? markers by position, so the parameter name is ignored; a Nothing email is
        ' sent as an empty string.
        DAReplyList.SelectCommand.Parameters.AddWithValue("@Reply_email", If(email, String.Empty))

        Dim ds As New DataSet

        'Fill dataset

        WriteToLogFile("fill Dataset")
        DAReplyList.Fill(ds)

        Dim row As DataRow
        Dim t As DataTable
        t = ds.Tables(0)

        WriteToLogFile("Start getting index rows")
        For Each row In t.Rows
            '
            ' Each datarow is a separte person record.
            '
            If row("Reply_email") = email Then
                WriteToLogFile("Reply email = " & email)
                cn.Close()
                Return "True"
            End If

        Next
        ' Reached when no row matched, including an empty result.
        WriteToLogFile("If no match in the ReplyList")
        cn.Close()
        Return "False"
    End Function

End Module
