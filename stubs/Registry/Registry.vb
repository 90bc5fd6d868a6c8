' Stand-in for My.Computer.Registry's GetValue and SetValue under Mono. Mono's registry reads a
' key's values.xml once and keeps it in memory while any handle to that key is open, and
' Microsoft.Win32.Registry.GetValue/SetValue never close theirs, so a running service would never
' see what another program writes later (ConvertReady, CheckStartOK). Here each call opens the key
' under HKEY_LOCAL_MACHINE (the only hive the parts use), reads or writes the value and closes the
' key again. Compiled into 001_Convert and 005_eMailService on non-Windows.
Namespace My

    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property Registry As New LocalMachineRegistry()
    End Class

    Friend Class LocalMachineRegistry
        Private Const Hive As String = "HKEY_LOCAL_MACHINE\"

        ''' <summary>Nothing when the key is missing, defaultValue when only the value is.</summary>
        Public Function GetValue(ByVal keyName As String, ByVal valueName As String, ByVal defaultValue As Object) As Object
            Using key As Global.Microsoft.Win32.RegistryKey = Global.Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyName.Substring(Hive.Length))
                If key Is Nothing Then Return Nothing
                Return key.GetValue(valueName, defaultValue)
            End Using
        End Function

        Public Sub SetValue(ByVal keyName As String, ByVal valueName As String, ByVal value As Object)
            Using key As Global.Microsoft.Win32.RegistryKey = Global.Microsoft.Win32.Registry.LocalMachine.CreateSubKey(keyName.Substring(Hive.Length))
                key.SetValue(valueName, value)
            End Using
        End Sub
    End Class

End Namespace
