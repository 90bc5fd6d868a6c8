''' <summary>
''' Builds a file-name stem for the current mail from OutgoingSMTPtoAddress or OutgoingSMTPsubject,
''' as the emailFileName pattern chooses, then appends the current minute and the first five
''' characters of a new GUID. The address is split at its first "@" as in CreateMailIndexFile, and
''' the parts are joined with DelChar. An unknown pattern, an exception or an empty result falls
''' back to the minute plus the GUID alone. Because the lazy +? pattern matches one character at a
''' time, each character other than a letter, digit, ".", "@", "_", "#" or space becomes its own
''' "_", so "a//b" gives "a__b".
''' </summary>
Module UniqueGUID
    Public Function myGUID() As String
        'Extract HostAndDomain and applyfucion to the Popbox name for the indexfile
        Dim at_position = InStr(OutgoingSMTPtoAddress, "@")
        Dim afteratPart As String = Mid(OutgoingSMTPtoAddress, at_position + 1, Len(OutgoingSMTPtoAddress))
        Dim BeforeatPart As String = Left(OutgoingSMTPtoAddress, Math.Max(Len(OutgoingSMTPtoAddress) - (Len(OutgoingSMTPtoAddress) - at_position + 1), 0))
        Dim UniqueIDname As String
        Try
            If emailFileName = "{All After @}" Then
                UniqueIDname = afteratPart & DelChar & Now.Minute & Left(Guid.NewGuid.ToString(), 5)
            ElseIf emailFileName = "{All Before @}" Then
                UniqueIDname = BeforeatPart & DelChar & Now.Minute & Left(Guid.NewGuid.ToString(), 5)
            ElseIf emailFileName = "{Email Subject}" Then
                WriteToLogFile("{Email Subject} = " & OutgoingSMTPsubject)
                UniqueIDname = OutgoingSMTPsubject & DelChar & Now.Minute & Left(Guid.NewGuid.ToString(), 5)
            ElseIf emailFileName = "{Full email address}" Then
                WriteToLogFile("{Full email address} = " & OutgoingSMTPtoAddress)
                UniqueIDname = OutgoingSMTPtoAddress & DelChar & Now.Minute & Left(Guid.NewGuid.ToString(), 5)
            ElseIf emailFileName = "{All Before @}#{All After @}" Then
                WriteToLogFile("{All Before @}#{All After @} = " & BeforeatPart & DelChar & afteratPart)
                UniqueIDname = BeforeatPart & DelChar & afteratPart & DelChar & Now.Minute & Left(Guid.NewGuid.ToString(), 5)
            Else
                UniqueIDname = Now.Minute & Left(Guid.NewGuid.ToString(), 5)
            End If
        Catch ex As Exception
            UniqueIDname = Now.Minute & Left(Guid.NewGuid.ToString(), 5)
        End Try
        'Check if empty
        If UniqueIDname = "" Then UniqueIDname = Now.Minute & Left(Guid.NewGuid.ToString(), 5)
        'Replace Illegal Characters
        UniqueIDname = System.Text.RegularExpressions.Regex.Replace(UniqueIDname, "[^0-9a-zA-Z.@_# ]+?", "_")
        WriteToLogFile("GUID = " & UniqueIDname)
        Return (UniqueIDname)
    End Function
End Module
