-- Batch.mdb as a SQLite file for the Jet stand-in (stubs/Jet): only the tables and columns the
-- parts read or write. Make it with: sqlite3 WorkingFolder/Batch.mdb < schema/Batch.sql
-- Import profiles: 001_Convert reads Path and Enabled, 003_AutoImport all of them.
CREATE TABLE Batch1 (
    ProfileName TEXT,
    Path TEXT,
    Enabled BOOLEAN,
    FileTypes TEXT,
    FormType TEXT,
    BatchDescription TEXT,
    Separation TEXT,
    CSVfile TEXT,
    BatchFieldsEnabled TEXT,
    BatchFieldName01 TEXT,
    BatchFieldValue01 TEXT,
    BatchFieldName02 TEXT,
    BatchFieldValue02 TEXT,
    BatchFieldName03 TEXT,
    BatchFieldValue03 TEXT
);

-- Mail profiles of 005_eMailService (StartDownload); booleans are 0 or 1.
CREATE TABLE eMail (
    ProfileName TEXT,
    Enabled BOOLEAN,
    SRVtype TEXT,
    MailServer TEXT,
    Port INTEGER,
    SSL BOOLEAN,
    UserName TEXT,
    Password TEXT,
    UseSharedMailbox BOOLEAN,
    SharedMailboxEmail TEXT,
    InboxFolder TEXT,
    Filter TEXT,
    DelMove BOOLEAN,
    DeleteMoveBox TEXT,
    DelOldBackupFiles BOOLEAN,
    DelOldBackupDays INTEGER,
    FilePath TEXT,
    FileType TEXT,
    DownloadOption TEXT
);

-- Senders who get no auto-reply of a kind (ReplyList.CheckReplyList): 'True' or 'False'.
CREATE TABLE DoNotReplyList (
    Reply_email TEXT,
    Reply_Success TEXT,
    Reply_Failed TEXT
);
