-- Statistics.mdb as a SQLite file for the Jet stand-in: one row a file that 003_AutoImport imported
-- (StatisticsWrite). Make it with: sqlite3 WorkingFolder/Statistics.mdb < schema/Statistics.sql
CREATE TABLE FolderStat (
    ImportDate TEXT,
    ImportTime TEXT,
    BatchProfileName TEXT,
    BatchName TEXT,
    Importfolder TEXT,
    FileName TEXT,
    PageCount TEXT
);
