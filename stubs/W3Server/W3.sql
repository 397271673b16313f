-- Stand-in for the W3 record system's SQL Server database (reached through the OLE DB stand-in as
-- $OLEDB_SERVER_DIR/<SQLserverName>/<DatabaseName>.db): the tables and columns that the suite's WinMed3 reads use
-- (RaltaZaFunctions, W2convert, VelgLab, Diabskjema, the sender). Ids are GUID text.
-- A date may be written as yyyyMMdd, 'yyyy-MM-dd' or 'yyyy-MM-dd HH:mm:ss': the stand-in compares it as a date with the
-- queries' date literals (Date>='20240101'). sqlite3 <DatabaseName>.db < W3.sql
CREATE TABLE Analyses (patientId TEXT(36), Date DATETIME, analysisId TEXT(36), analysisName TEXT(100), result TEXT(50), signature TEXT(10));
CREATE TABLE AnalyseName (AnalysisId TEXT(36), AnalysisName TEXT(100));
CREATE TABLE Patients (patientId TEXT(36), Lastname TEXT(50), Firstname TEXT(50), birthDate DATETIME, personalId TEXT(5), gender TEXT(1),
  postalNo TEXT(4), listedDoc TEXT(10), listedPatient TEXT(5), STATUS TEXT(10));
CREATE TABLE Patient (Id TEXT(36), Firstname TEXT(50), Lastname TEXT(50), dob DATETIME, personalno TEXT(5), sex TEXT(1));
CREATE TABLE OPERATOR (ID INTEGER, SIGNATURE TEXT(10), LASTNAME TEXT(50), FIRSTNAME TEXT(50), HEALTHNO TEXT(10), op_status INTEGER, userType TEXT(20));
CREATE TABLE Users (id INTEGER, dob DATETIME, personalno TEXT(5), addressRootEntityId INTEGER);
CREATE TABLE [Identity] (addressRootEntityId INTEGER, identifierTypeId INTEGER, identifier TEXT(20));
CREATE TABLE Position (userid INTEGER);
CREATE TABLE UserPosition (positionId INTEGER, initials TEXT(10));
CREATE TABLE Practice (name TEXT(100), address TEXT(100), PostalNO TEXT(4), PostalName TEXT(50));
CREATE TABLE Contacts (contactId TEXT(36), patientId TEXT(36), Date DATETIME, userSign TEXT(10), signature TEXT(10), TYPE TEXT(20));
CREATE TABLE Diagnoses (patientId TEXT(36), Date DATETIME, diagnoseCode TEXT(10), diagnoseName TEXT(100), diagnoseType TEXT(10),
  usersign TEXT(10), signature TEXT(10), contactId TEXT(36));
CREATE TABLE JournalNote (contactId TEXT(36), patientId TEXT(36), noteDate DATETIME, keyword TEXT(50), note TEXT, usersign TEXT(10), signature TEXT(10));
CREATE TABLE Referral (PatientId TEXT(36), Date DATETIME, usersign TEXT(10), Signature TEXT(10), Destination TEXT(100), Reciever TEXT(100),
  Type TEXT(20), ContactId TEXT(36));
CREATE TABLE Sickleave (patientId TEXT(36), Date DATETIME, Usersign TEXT(10), Signature TEXT(10), DIAGNOSE TEXT(10), FULLFROMDATE DATETIME,
  FULLTODATE DATETIME, PARTFROMDATE DATETIME, PARTTODATE DATETIME, PARTPERCENT INTEGER, ContactId TEXT(36));
CREATE TABLE Prescriptions (patientId TEXT(36), Date DATETIME, usersign TEXT(10), signature TEXT(10), ATCcode TEXT(7), iter INTEGER, MedName TEXT(100),
  type TEXT(20), Strength TEXT(20), medicineID TEXT(20), Number TEXT(20), numberPacks INTEGER, RefPoint TEXT(10), contactId TEXT(36));
CREATE TABLE CurrentMed (patientId TEXT(36), Date DATETIME, startdate DATETIME, EndDate DATETIME, usersign TEXT(10), signature TEXT(10), atcCode TEXT(7),
  medName TEXT(100), type TEXT(20), strength TEXT(20), number TEXT(20), ddd TEXT(20), contactId TEXT(36), Bruk TEXT(1));
CREATE TABLE FestV2Prescription (id TEXT(36), atcCode TEXT(7), name TEXT(100), format TEXT(20), strength TEXT(20), no TEXT(20), dosage TEXT(100),
  externalId TEXT(20), usageType INTEGER, associatedPrescriptionId TEXT(36));
CREATE TABLE FestV2DrugInUse (prescriptionId TEXT(36), created DATETIME, discontinuedDate DATETIME, deleted INTEGER);
CREATE TABLE Datarow (id TEXT(36), journalid TEXT(36), contactid TEXT(36), responsibleInitials TEXT(10), createPositionId INTEGER, datarowDate DATETIME);
CREATE TABLE Journal (id TEXT(36), patientid TEXT(36));
CREATE TABLE NAVBillDetail (OrderId INTEGER, PatientID TEXT(36), ContactDate DATETIME, responsiblePositionId INTEGER);
CREATE TABLE ProductPrTypePrOrder (OrderId INTEGER, ProductCode TEXT(10), NumOrdered INTEGER, TotalSum DOUBLE, customerOwnerAccountNo TEXT(10));
CREATE TABLE NumOrderedPrProudctPrOrder (OrderId INTEGER, code TEXT(10), NumOrdered INTEGER);
CREATE TABLE SumSaleAccountPrOrder (OrderId INTEGER, TotalSum DOUBLE);
