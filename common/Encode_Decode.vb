''' <summary>
''' The mail passwords in the registry are stored as base64 text; base64Decode gives the plain text.
''' Compiled into 003, 004 and 005.
''' </summary>
Module Encode_Decode
    Public Function base64Decode(ByVal encoded As String) As String
        Return System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(encoded))
    End Function
End Module
