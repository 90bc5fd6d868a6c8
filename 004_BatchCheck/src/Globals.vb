''' <summary>
''' Settings, read once from the registry at the first use. The watch folder, error folder, delete
''' flag and outgoing mail settings are this service's own (Configuration\BatchQueue); the watch
''' and error folders end with a path separator.
''' </summary>
Module Globals
    ''' <summary>
    ''' Module fields are filled on the first use of Globals. Each is a registry read under
    ''' Wow6432Node, the 32-bit view of HKEY_LOCAL_MACHINE\Software on 64-bit Windows. An absent
    ''' value gives Nothing, and the Object that GetValue returns is converted to String.
    ''' </summary>
    Public WorkingFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "WorkingFolder", Nothing)
    Public LoggingToFile As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "LoggingToFile", Nothing)
    Public UserprofilUsername As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "UserprofilUsername", Nothing)
    Public UserProfilPassword As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "UserprofilPassword", Nothing)
    ''' <summary>
    ''' The values from here on come from the BatchQueue subkey rather than Configuration itself, so
    ''' the same names under Configuration are not read.
    ''' </summary>
    Public watchfolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "WatchFolder", Nothing)
    Public ErrorFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "ErrorFolder", Nothing)
    Public DeleteWatchFile As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "DeleteWatchFile", Nothing)
    Public OutgoingSMTPsrv As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "OutgoingSMTPsrv", Nothing)
    ''' <summary>
    ''' The port is kept as text, like every setting in this module.
    ''' </summary>
    Public OutgoingSMTPport As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "OutgoingSMTPport", Nothing)
    Public OutgoingSMTPencryption As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "OutgoingSMTPencryption", Nothing)
    Public OutgoingSMTPusername As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "OutgoingSMTPusername", Nothing)
    Public OutgoingSMTPfromAddress As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "OutgoingSMTPfromAddress", Nothing)
    ''' <summary>
    ''' InProgress and BatchListMail are working state, not read from the registry. InProgress
    ''' starts as the text "0", and BatchListMail stays Nothing until assigned.
    ''' </summary>
    Public InProgress As String = "0"
    Public BatchListMail As String
    Public sSource As String = "Auto Import - BatchCheck"
    ''' <summary>
    ''' "Application" is a standard Windows event log, and "." means the local machine in the
    ''' EventLog API.
    ''' </summary>
    Public sLog As String = "Application"
    Public sMachine As String = "."
End Module
