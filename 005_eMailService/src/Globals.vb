''' <summary>
''' Holds the program's shared settings and run state as public module fields. Most values are read
''' once from the 32-bit registry view under HKLM, when the module is first touched. Most come from
''' the Configuration key; three come from the sibling email key. Because every lookup passes
''' Nothing as its default, a missing key or value leaves a String field as Nothing. A missing value
''' also gives 0 for the Integer and DateTime.MinValue for the two dates. The remaining fields start
''' empty or fixed and are read and written by whatever code uses the module.
''' </summary>
Module Globals

#Region "Global Variables"
    ''' <summary>
    ''' Each GetValue runs only once, so changing the registry has no effect on a running process
    ''' until it restarts.
    ''' </summary>
    Public WorkingFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "WorkingFolder", Nothing)
    Public eMailSyncTime As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "e-MailSyncTime", Nothing)
    Public DeleteMailOnSRV As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "DeleteMailOnSRV", Nothing)
    Public BackUpeMailPath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailPath", Nothing)
    ''' <summary>
    ''' The Object from the registry is converted late-bound to Integer. Nothing gives 0, a stored
    ''' "30" gives 30, and a non-numeric string throws. That throw happens inside module
    ''' initialization, so the first access to any field in the module fails.
    ''' </summary>
    Public BackUpeMailDeleteAfter As Integer = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailDeleteAfter", Nothing)
    Public EnableAutoReply As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "EnableAutoReply", Nothing)
    Public AutoReplySuccess As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "AutoReplySuccess", Nothing)
    Public AutoReplyFailure As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "AutoReplyFailure", Nothing)
    Public ReplyForward As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ReplyForward", Nothing)
    Public ReplyForwardFixedAddress As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ReplyForwardFixedAddress", Nothing)
    Public ReplyForwardNoErrorFiletypes As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ReplyForwardNoErrorFiletypes", Nothing)
    Public AuthenticationYESNO As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "AuthenticationYESNO", Nothing)
    Public eMailBodytextChoise As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "eMailBodytextChoise", Nothing)
    Public OutgoingSMTPsrv As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPsrv", Nothing)
    Public OutgoingSMTPport As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPport", Nothing)
    Public OutgoingSMTPencryption As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPencryption", Nothing)
    Public OutgoingSMTPfromAddress As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPfromAddress", Nothing)
    Public OutgoingSMTPusername As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPusername", Nothing)
    Public OutgoingSMTPpassword As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "OutgoingSMTPpassword", Nothing)
    Public MoveiMAPemail As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MoveiMAPemail", Nothing)
    Public MoveiMAPemailPath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MoveiMAPemailPath", Nothing)
    Public SaveUnknownAttachment As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "SaveUnknownAttachment", Nothing)
    Public SaveUnknownAttachmentPath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "SaveUnknownAttachmentPath", Nothing)
    Public emailFileName As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "emailFileName", Nothing)
    ''' <summary>
    ''' The field name differs from the registry value it reads, which is CreateIndexFile, so search
    ''' for that name when tracing the setting.
    ''' </summary>
    Public MailIndex As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "CreateIndexFile", Nothing)
    Public AcceptSelfSigned As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "AcceptSelfSigned", Nothing)
    ''' <summary>
    ''' This value and the next two are read from the email subkey rather than Configuration, so
    ''' editing them under Configuration changes nothing.
    ''' </summary>
    Public BypassSLL As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\email", "BypassSLL", Nothing)
    Public emailErrorFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\email", "emailErrorFolder", Nothing)
    Public EWSversion As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\email", "EWSversion", Nothing)
    Public eMailServer As String
    Public eMailUsername As String
    Public eMailPassword As String
    Public eMailPort As String
    Public eMailAttachmentPath As String
    Public eMailSSLonoff As String
    Public eMailattachmentFile As String
    Public eMailType As String
    Public emailProfileName As String
    Public InboxAlt As String
    Public InboxFolder As String
    Public eMailfilter As String
    Public emailDeleteMove As String
    Public emailDeleteMoveBox As String
    Public DownloadOption As String
    Public UseSharedMailbox As String
    Public SharedMailboxEmail As String
    Public eMailDelOldBackupFiles As String
    Public eMailDelOldBackupDays As String
    ''' <summary>
    ''' Unlike the registry fields, this starts as the literal "1" and does not depend on
    ''' configuration.
    ''' </summary>
    Public CheckStartOK As String = "1"
    ''' <summary>
    ''' This is a shared mutable counter starting at 0. Nothing here resets it between runs, so any
    ''' reset must be done by the code that uses it.
    ''' </summary>
    Public AttachmentFileCount As Integer = 0
    ''' <summary>
    ''' These two texts are fixed in code rather than read from the registry, so changing the
    ''' wording means editing these lines.
    ''' </summary>
    Public AttachmentFileStatusOK As String = "File is ok and imported"
    Public AttachmentFileStatusNG As String = "Wrong filetype, file is not imported"
    ''' <summary>
    ''' The shared Graph client is declared but not built here, so it is Nothing until assigned.
    ''' </summary>
    Public GraphClient As Microsoft.Graph.GraphServiceClient
    Public ImportBetweenEmail As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ImportBetweenEmail", Nothing)
    ''' <summary>
    ''' Convert.ToDateTime turns a missing value (Nothing) into DateTime.MinValue rather than
    ''' throwing. A stored string is parsed with the current culture, so for example "01/02/2024"
    ''' depends on the machine's date order. An unparseable string throws during module
    ''' initialization.
    ''' </summary>
    Public ImportBetweenStartEmail As DateTime = Convert.ToDateTime(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ImportBetweenStartEmail", Nothing))
    Public ImportBetweenEndEmail As DateTime = Convert.ToDateTime(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ImportBetweenEndEmail", Nothing))
    Public GraphScope As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "GraphScope", Nothing)
    Public GraphAuthorityFormat As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "GraphAuthorityFormat", Nothing)
    Public GraphBaseUrl As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "GraphBaseUrl", Nothing)
    Public LoggingToFile As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "LoggingToFile", Nothing)
    Public LoggingForemail As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "LoggingForemail", Nothing)
    Public LogPath As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "LogPath", Nothing)
    ''' <summary>
    ''' These three are fixed texts, not registry values. "." is the usual name for the local
    ''' computer.
    ''' </summary>
    Public sSource As String = "Auto Import - email"
    Public sLog As String = "Application"
    Public sMachine As String = "."
    Public OutgoingSMTPtoAddress As String
    Public OutgoingSMTPsubject As String
    Public OutgoingSMTPbody As String
    Public OutgoingSMTPsentdate As String
    Public MailtoAddress As String
    Public BodyTEXTchoise As String
    Public MailUID As String
    Public TMPUIDfolder As String
    Public DelBackupFilesDateTime As DateTime
    Public SuccessMail As String
    ''' <summary>
    ''' Declared without a type, so under Option Strict Off it is an Object. It is Nothing until
    ''' assigned and is late-bound on each use.
    ''' </summary>
    Public AttachmentFilesList
    ''' <summary>
    ''' Read from Configuration like most settings. If the value is absent, the field is Nothing
    ''' rather than an empty string.
    ''' </summary>
    Public DelChar As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "DelChar", Nothing)

#End Region

End Module
