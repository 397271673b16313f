-- Nokl2skj.mdb, the diabetes register's database that every program of the suite opens (DAO and OLE DB Jet),
-- installed as <ServerDir>\Dormelix\Data\Nokl2skj.mdb. Plainest form: the tables and columns the programs read
-- and write, and the register's lab groups. Tables the programs create themselves when missing (tmpLab_<sign>,
-- tmpLx_<sign>, tblSkjulDialog) are left out. Through the DAO/OLE DB stand-ins an .mdb is a SQLite file:
--   sqlite3 Nokl2skj.mdb < Nokl2skj.sql
CREATE TABLE tblPeldevioDiab (SkjemaID INTEGER PRIMARY KEY, PasID TEXT(50), SenterID LONG, OperatorID TEXT(50),
  SkjemaLaget DATETIME, SkjemaEndret DATETIME, SkjemaAvsluttet DATETIME, LegeSign TEXT(10), HPRnr TEXT(20),
  Versjon TEXT(20), EPJversjon TEXT(20), SkjemaValg TEXT(1), Ekstern YESNO, Samtykke TEXT(10), DiabType TEXT(10),
  DiagAar TEXT(10), Kurs TEXT(10), Hoyde TEXT(10), Risiko TEXT(10), KtrBT TEXT(50), KtrVekt TEXT(50), KtrBMI TEXT(50),
  KtrMidje TEXT(50), KtrFotpuls TEXT(10), KtrVibra TEXT(10), KtrEgenktr TEXT(10), KtrRoyk TEXT(10), KtrMosjon TEXT(10),
  KtrOye TEXT(10), KtrIndremed TEXT(10), ArvForeldreBarn TEXT(10), ArvHjerteslekt TEXT(10), ArvEtnisk TEXT(10),
  BehKost TEXT(10), BehMet TEXT(10), BehSU TEXT(10), BehGlit TEXT(10), BehInkr TEXT(10), BehAndreD TEXT(10),
  BehAndreD_Start TEXT(10), BehIns TEXT(10), BehTromb TEXT(10), BehWarfarin TEXT(10), BehLipid TEXT(10),
  BehACE TEXT(10), BehAntallBT TEXT(10), KplHjerte TEXT(10), KplKoronarDebut TEXT(10), KplAtrieflimmer TEXT(10),
  KplHjerne TEXT(10), KplHjerneslagDebut TEXT(10), KplRetinopati TEXT(10), KplLaser TEXT(10), KplSyn TEXT(10),
  KplNyrepat TEXT(10), KplNevropati TEXT(10), KplSirkulasjon TEXT(10), KplAmputasjon TEXT(10), KplSaar TEXT(10),
  KplHypoglyk TEXT(10), MalHbA1c TEXT(10), MalKolRatio TEXT(10), MalLDL TEXT(10), MalTrigl TEXT(10), MalBT TEXT(10),
  MalVekt TEXT(10), S1 TEXT(10), S2 TEXT(10), S3 TEXT(10), S4 TEXT(10), O1 TEXT(10), O2 TEXT(10), O3 TEXT(10),
  O4 TEXT(10), O5 TEXT(10), O6 TEXT(10), Fkort TEXT(10), GLP1 TEXT(10), DPP4 TEXT(10), SGLT2 TEXT(10),
  InsulinAdm TEXT(30), AmputasjonDebut TEXT(10), FedmeKirurgi TEXT(10), FasteMedisiner TEXT(200),
  NDV_HENV_ENDO TEXT(10), NDV_HENV_OYE TEXT(10), NDV_MANGEL_AARSAK TEXT(60), NDV_KOMMENTAR TEXT(250),
  EPI_ENDO TEXT(10), EPI_OYE TEXT(10), SKJEMA_BRUKT TEXT(10), NDV_HENV_INDR TEXT(10), EPI_INDR TEXT(10));
CREATE INDEX PasID ON tblPeldevioDiab (PasID);
CREATE TABLE tblDagensDiabSkjema (LegeID TEXT(10), PasID TEXT(50), SistAapnet DATETIME);
CREATE TABLE tblInnstillinger (BrukerID TEXT(6), PasientID TEXT(50), Funksjon TEXT(20), Aar INTEGER, Status INTEGER,
  Dato DATETIME);
CREATE TABLE tblSenterInfo (SenterID LONG, Logins TEXT(255));
CREATE TABLE tblVersjon (Versjon TEXT(20), VerOK TEXT(1));
CREATE TABLE tblGjeldendeAar (GjeldendeAar TEXT(4), DatoRapp DATETIME);
CREATE TABLE tblsatsdiab (SkjemaAvsluttet DATETIME, LegeSign TEXT(10));
CREATE TABLE tblAarsRapp (GjeldendeAar TEXT(4), LegeSign TEXT(10), AntBeskjedRapp INTEGER, DatoMeldLege DATETIME,
  DatoRapp DATETIME);
-- Lab register (VelgLab): the office's tests, their names, and their links to the register's lab groups.
CREATE TABLE tblBrukerAnalyser (Signatur TEXT(10), ProveID TEXT(20), Antall LONG);
CREATE TABLE tblLabTxt (ProveID TEXT(20), Navn TEXT(30));
CREATE TABLE tblValgGruppeLab (Labgruppe SHORT, Signatur TEXT(10), Navn TEXT(50), ProveID TEXT(20));
-- The register's lab groups, in Labgruppe order (VelgLab shows them by row position).
CREATE TABLE tblLabGrupper (Navn TEXT(50), Labgruppe SHORT);
INSERT INTO tblLabGrupper (Navn, Labgruppe) VALUES ('HbA1c', 1), ('Gruppe 2', 2), ('HDL-kolesterol', 3),
  ('Kolesterol', 4), ('U-albumin', 5), ('Kreatinin', 6), ('Triglyserider', 7), ('Vekt', 8), ('Høyde', 9),
  ('LDL-kolesterol', 10), ('Gruppe 11', 11), ('Gruppe 12', 12), ('U-albumin/kreatinin-ratio', 13);
