-- Stand-in for the System X record system's Interbase database (the server and its database are not to be had):
-- the tables and columns that the report viewer's SX routines read (modFellesRappInnsend SX*), plainest form.
-- Through the OLE DB stand-in it is a SQLite file: $OLEDB_SERVER_DIR/<host>/<name>.db for DBFil "host:...\<name>.gdb",
-- $OLEDB_SERVER_DIR/local/<name>.db for a plain path.   sqlite3 SX.db < SX.sql
-- Dates are stored as 'yyyy-MM-dd HH:mm:ss' text; the programs' 'dd.MM.yyyy' literals are compared as dates.
CREATE TABLE BRUKERE (USERID INTEGER, INIT VARCHAR(10));
CREATE TABLE KARTOTEK (ID INTEGER, DOC_ID INTEGER, FLEGE VARCHAR(10), ENAVN VARCHAR(40), FNAVN VARCHAR(40),
  FDATO DATE, KJOENN VARCHAR(1), PERSNR VARCHAR(5));
CREATE TABLE DIAGNOSE (ID INTEGER, DATO DATE, ICPCNR VARCHAR(10), DOC_ID INTEGER);
CREATE TABLE LABREQ (REKNR INTEGER, INIT VARCHAR(10), DOC_ID INTEGER);
CREATE TABLE LABANA (ID INTEGER, REKNR INTEGER, ANANR INTEGER, ANARESULT VARCHAR(20), DATO DATE);
