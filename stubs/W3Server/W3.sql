-- Stand-in for the W3 record system's SQL Server database (reached through the OLE DB stand-in as
-- $OLEDB_SERVER_DIR/<SQLserverName>/<DatabaseName>.db): the tables and columns VelgLab reads.
-- A date may be written as yyyyMMdd, 'yyyy-MM-dd' or 'yyyy-MM-dd HH:mm:ss': the stand-in compares it as a date with the
-- queries' date literals (Date>='20240101'). sqlite3 <DatabaseName>.db < W3.sql
CREATE TABLE Analyses (analysisId TEXT(36), Date TEXT(8));
CREATE TABLE AnalyseName (AnalysisId TEXT(36), AnalysisName TEXT(100));
