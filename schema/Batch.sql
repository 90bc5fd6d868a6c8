-- Batch.mdb as a SQLite file for the Jet stand-in (stubs/Jet): only the tables and columns the
-- parts read or write. Make it with: sqlite3 WorkingFolder/Batch.mdb < schema/Batch.sql
CREATE TABLE Batch1 (
    Path TEXT,
    Enabled BOOLEAN
);
