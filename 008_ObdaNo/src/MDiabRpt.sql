-- MDiabRpt.mdb, the empty report base that the installer puts in the Dormelix folder and ByggBase copies to
-- Data\MDR_<sign>.mdb for each run (shared by 008 and 002). Plainest form: the tables and columns the code
-- reads and writes (ByggBase adds Samtykke, DiabType and Fastlege itself). Through the DAO/OLE DB stand-ins the
-- .mdb is a SQLite file: sqlite3 MDiabRpt.mdb < MDiabRpt.sql
CREATE TABLE tblDiabDiagRpt (PasID INTEGER, DiagDato DATETIME, SkjemaLaget DATETIME, skjemaendret DATETIME,
  SkjemaAvsluttet DATETIME, Ekstern BIT NOT NULL DEFAULT 0, OperatorID INTEGER, PasNavn TEXT(40), PasFdato DATETIME, PasAlder INTEGER,
  PasKjonn TEXT(1), KtrSystBT INTEGER, KtrDiasBT INTEGER, LabHoyde REAL, LabVekt REAL);
CREATE INDEX PasID ON tblDiabDiagRpt (PasID);
CREATE TABLE tblDiabSkjemaRpt (PasID INTEGER, PasInit TEXT(10), PasFdato DATETIME, PasKjonn TEXT(1),
  SkjemaEndret DATETIME, SkjemaAvsluttet DATETIME, DiabType INTEGER, DiagAar INTEGER,
  KtrOye TEXT(10), KtrFotPuls TEXT(10), KtrFotSaar TEXT(10), KtrFotSens TEXT(10), KtrSelvMonit TEXT(10),
  KtrRoykAntall INTEGER, KtrSystBT INTEGER, KtrDiasBT INTEGER, KtrAlvorligHypoglyk TEXT(10), KtrInsInj INTEGER,
  KtrMonit_uke INTEGER, KtrSMDager INTEGER, KompAmput TEXT(10), KompHjerne TEXT(10), KompKoronar TEXT(10),
  KompLaserbeh TEXT(10), KompRetinopat TEXT(10), KompTidlFotsaar TEXT(10), LabFastGluc TEXT(10), LabHbA1c TEXT(10),
  LabHdl TEXT(10), LabHoyde TEXT(10), LabKol TEXT(10), LabKreatinin TEXT(10), LabMiAlb TEXT(10), LabTgl TEXT(10),
  LabVekt TEXT(10), MedBiguan BIT, MedDyslipidaemia BIT, MedGlucosidase BIT, MedInsulin BIT, MedP12 BIT, MedSU BIT,
  OpplEgenJust TEXT(10), OpplFotstell TEXT(10), OpplHypoglyk TEXT(10), OpplKompl TEXT(10), OpplKost TEXT(10),
  OpplPasOrg TEXT(10));
