Module SharedFunctions
    ''' <summary>
    ''' The user name, without its domain, of the owner of a file of the import folder (Path).
    ''' </summary>
    Function UsernameFromFileName(ByVal FileName As String) As String
        Dim Owner As String = System.IO.File.GetAccessControl(Globals.Path & FileName).GetOwner(GetType(System.Security.Principal.NTAccount)).Value
        Return Owner.Substring(Owner.LastIndexOf("\"c) + 1)
    End Function
End Module
