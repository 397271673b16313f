-- Stand-in for the IDSYS schema of Infodoc Plenario's SQL Server database (the record system; not to be had here).
-- Only the tables and columns that the suite's Infodoc queries read (008's modFellesRappInnsend, RaltaZaFunctions, 004's start).
-- Through the OLE DB stand-in, "Provider=SQLOLEDB;Data Source=SRV;Initial Catalog=DB" reads IDSYS.X from the SQLite
-- file $OLEDB_SERVER_DIR/SRV/DB.IDSYS.db (beside an empty DB.db): sqlite3 DB.IDSYS.db < IDSYS.sql.
-- DATETIME columns hold 'yyyy-MM-dd HH:mm:ss' text. No keys are declared: DataTable.Load would take a key column of an outer join as non-null.
CREATE TABLE REGKONTAKT (RegKontaktID INTEGER, InfTypeID INTEGER, Identifikasjon TEXT, Tittel TEXT,
  EtterNavn TEXT, ForNavn TEXT, MellomNavn TEXT, Navn TEXT, FodtDato DATETIME, PersonNummer TEXT, Kjonn TEXT);
CREATE TABLE REGKONTAKTADR (RegKontaktID INTEGER, Adresse TEXT, Post TEXT, EndretDato DATETIME);
CREATE TABLE INFTYPE (InfTypeID INTEGER, Beskrivelse TEXT);
CREATE TABLE SYSUSER (SysUserID INTEGER, Signature TEXT, RegContact_ID INTEGER, Flags INTEGER);
CREATE TABLE JOUKART (JouKartID INTEGER, RegKontaktID INTEGER, JourID INTEGER, Lege TEXT);
CREATE TABLE JOUKARTA (JouKartID INTEGER, PAL TEXT);
CREATE TABLE JOUHEND (JouHendID INTEGER, Jou_Id INTEGER, HendDateTm DATETIME, ConsType_InfContact_Id INTEGER);
CREATE TABLE JOUNOTAT (JouNotatId INTEGER, JouHend_Id INTEGER, Jou_Id INTEGER, Local_Id INTEGER, System_Id INTEGER, NotatDateTm DATETIME);
CREATE TABLE JOUDIAGNOSE (JouNotat_Id INTEGER, VALUE TEXT, ValueText TEXT, Classification_JouInfType_Id INTEGER);
CREATE TABLE JOULABSAMPLE (JouNotat_Id INTEGER, SampleName TEXT, DisplayName TEXT, Result TEXT);
CREATE TABLE JOURPPRESCRIPTION (JouNotat_Id INTEGER, ATC TEXT, Name TEXT, Form TEXT, Strength TEXT, QuantityStr TEXT,
  NumberPackages TEXT, Paragraph TEXT, Reit TEXT, ProductNR TEXT, SepositDatetm DATETIME, RpType INTEGER, DSSN TEXT, DeliveryGroup TEXT,
  RpFlags TEXT, expirationdate TEXT);
CREATE TABLE INFCONTACT (InfContactID INTEGER, Name TEXT);
CREATE TABLE SYSEVENTLINK (EventLocal_Id INTEGER, EventSystem_Id INTEGER, SysEvent_Id INTEGER);
CREATE TABLE SYSEVENT (SysEventID INTEGER, SysEventType INTEGER, SysSession_Id INTEGER);
CREATE TABLE SYSSESSION (SysSessionId INTEGER, User_Id INTEGER);
CREATE TABLE SYSINSTALLATION (SysInstallationID INTEGER, CustomerNr INTEGER);
CREATE TABLE SYSINSTALLATIONSETTINGS (SysInstallation_Id INTEGER, InstallationKey TEXT, InstallationValue TEXT);
CREATE TABLE OEKFAKTURA (JourKartID INTEGER, signatur TEXT, ID INTEGER, FakturaNr INTEGER, Ordredato DATETIME,
  VaremottakerID INTEGER);
CREATE TABLE OEKPOSTER (FakturaNR INTEGER, Sumbelop INTEGER, Belop DOUBLE);
CREATE TABLE OEKFAKTLINJE (FakturaID INTEGER, Varenr TEXT, Antall INTEGER, Pris DOUBLE);
CREATE TABLE JOUTEXT (JouNotat_Id INTEGER, JouChaptersInDefinition_Id INTEGER, tekst TEXT);
CREATE TABLE JOUCHAPTERSINDEFINITION (JouChaptersInDefinitionId INTEGER, JouChapterDefinition_Id INTEGER);
CREATE TABLE JOUCHAPTERDEFINITION (JouChapterDefinitionID INTEGER, Name TEXT, SortPriority INTEGER);
CREATE TABLE JOUCORRESPONDENCE (JouCorrespondenceID INTEGER, JouNotat_Id INTEGER, Reason TEXT, RecipientAdr TEXT, Status TEXT, Title TEXT);
CREATE TABLE JOUDRAFTTEXT (Jou_ID INTEGER, Local_ID INTEGER, DraftType INTEGER, DraftText TEXT);
CREATE TABLE JOUSICKLEAVE (JouNotat_Id INTEGER, Diagnosis TEXT, PeriodStartDate DATETIME, Type TEXT);
