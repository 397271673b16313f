/*
 * Checks the rules the readers rest on. Filter columns are rewritten to each record system's own
 * columns. The whole patient record is read from each system's server schema, and Winmed2 tables
 * are joined. FM data is unpacked and its query built. A caption that matches no one or is
 * malformed is handled, as are the error paths of the raw OleDb and ODBC helpers.
 */
using System;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.IO;
using System.IO.Compression;
using System.Text;
using RaltaZa.Enumerations;
using RaltaZa.Functions.EPRDatabaseRelated;
using RaltaZa.Functions.Utilities;
using Xunit;

namespace RaltaZaFunctions.Tests
{
    /// <summary>The rules the jobs rest on: filters rewritten per record system, FM data, caption parsing, error paths.</summary>
    public class RuleTests
    {
        private static readonly DateTime From = new DateTime(2020, 1, 1), To = new DateTime(2020, 12, 31);

        /// <summary>
        /// Builds the WinMed3 database only when its .db file is missing, so repeated calls and
        /// later tests reuse the same rows. Patient 1 has HbA1c in 2020 and 2019 and diagnosis T90;
        /// patient 2 has cholesterol signed CD and diagnosis R74.
        /// </summary>
        private static OleDbConnection WinMed3()
        {
            string catalog = "W3";
            if (!File.Exists(Path.Combine(Servers.Root, "SRVW3", catalog + ".db")))
                Servers.Create("SRVW3", catalog, null, Servers.Schema("W3Server/W3.sql") + @"
                    INSERT INTO Analyses (patientId, date, analysisId, analysisName, result, signature) VALUES (1, '2020-05-02 08:00:00', 'HBA1C', 'HbA1c', '7,1', 'AB'), (1, '2019-05-02 08:00:00', 'HBA1C', 'HbA1c', '8,0', 'AB'),
                        (2, '2020-06-01 08:00:00', 'KOL', 'Kolesterol', '5,2', 'CD');
                    INSERT INTO Diagnoses (patientId, date, diagnoseCode, diagnoseName, diagnoseType, usersign, signature, contactId) VALUES (1, '2020-05-02 08:00:00', 'T90', 'Diabetes', 'icpc-2', 'AB', 'AB', 11), (2, '2020-06-01 08:00:00', 'R74', 'Forkjølelse', 'icpc-2', 'CD', 'CD', 12);");
            return Servers.SqlServer("SRVW3", catalog);
        }

        [Fact]
        public void WinMed3FiltersAreRewrittenToItsColumns()
        {
            // AnalysisCode is rewritten to WinMed3's analysisId. Of patient 1's two HbA1c rows the
            // 2019 one lies outside From and To, so only 7,1 is left.
            DataTable rows = Analysis.GetAnalysisData(EPRtypes.WinMed3, "PatientID = 1", "", From, To, "AnalysisCode = 'HBA1C'", WinMed3(), null, new DataSet()).Tables["Analysis"];
            Assert.Single(rows.Rows);
            Assert.Equal("7,1", rows.Rows[0]["Result"]);
            Assert.Equal("AB", rows.Rows[0]["Signature"]);
            // A care-provider filter alone picks patient 2's analysis, signed CD.
            Assert.Single(Analysis.GetAnalysisData(EPRtypes.WinMed3, "", "CareProviderID = 'CD'", From, To, "", WinMed3(), null, new DataSet()).Tables["Analysis"].Rows);

            DataTable diagnoses = Diagnose.GetDiagnoseData(EPRtypes.WinMed3, "", "", From, To, "DiagCode = 'T90'", WinMed3(), null, new DataSet()).Tables["Diagnose"];
            Assert.Single(diagnoses.Rows);
            // The stored type "icpc-2" comes back as "ICPC-2".
            Assert.Equal("ICPC-2", diagnoses.Rows[0]["DiagVersion"]);
            // Patient 1 has T90 and counts as diabetic; patient 2, with only R74, does not.
            Assert.True(Diagnose.PatientHasDiabetes(EPRtypes.WinMed3, "PatientID = 1", WinMed3()));
            Assert.False(Diagnose.PatientHasDiabetes(EPRtypes.WinMed3, "PatientID = 2", WinMed3()));
        }

        /// <summary>A patient's records, every read of the library, on each record system's stand-in server schema.</summary>
        [Theory]
        [InlineData(EPRtypes.WinMed3, "W3Server/W3.sql", "SRVW3R", "W3R", "SRVW3R", "W3R", @"
            INSERT INTO Patients (patientId, Lastname, Firstname, birthDate, personalId) VALUES ('1', 'Nordmann', 'Kari', '1950-03-01', '12345');
            INSERT INTO Diagnoses (patientId, Date, diagnoseCode, diagnoseType, signature) VALUES ('1', '20200502', 'T90', 'icpc-2', 'AB');
            INSERT INTO Analyses (patientId, Date, analysisId, analysisName, result) VALUES ('1', '2020-05-02 08:00:00', 'HBA1C', 'HbA1c', '7,1');")]
        [InlineData(EPRtypes.SystemX, "SystemXServer/SX.sql", "sxsrv", "SX", "", @"sxsrv:D:\SystemX\SX.gdb", @"
            INSERT INTO BRUKERE (USERID, INIT) VALUES (7, 'AB');
            INSERT INTO KARTOTEK (ID, ENAVN, FNAVN, FDATO, PERSNR) VALUES (1, 'Nordmann', 'Kari', '1950-03-01', '12345');
            INSERT INTO DIAGNOSE (ID, DATO, ICPCNR, VER, USERID, INIT) VALUES (1, '2020-12-31 00:00:00', 'T90', 2, 7, 'AB');
            INSERT INTO LABANA (ID, DATO, ANANR, ANALYSIS, ANARESULT) VALUES (1, '2020-05-02', 101, 'HbA1c', '7,1');")]
        public void PatientRecordsAreReadFromEachRecordSystemsServerSchema(EPRtypes system, string schema, string server, string catalog, string location, string name, string rows)
        {
            Servers.Create(server, catalog, null, Servers.Schema(schema) + rows);
            DataSet records = Generic.GetPatientRecords(system, "PatientID = 1", "", "", From, To, "", location, name, "", "");
            // The record set always has 15 tables, whether or not the seeded rows fill them.
            Assert.Equal(15, records.Tables.Count);
            Assert.Equal("Nordmann", records.Tables["Patient"].Rows[0]["LastName"]);
            Assert.Single(records.Tables["Diagnose"].Rows);
            Assert.Single(records.Tables["Analysis"].Rows);
            OleDbConnection conn = Generic.SetOleDbconnection(system, location, name, "", "");
            // No standing prescription is seeded, yet the reader must still return its table.
            Assert.NotNull(StandingPrescription.GetStandingPrescriptionData(system, "", "", From, To, "", conn, null, new DataSet()).Tables["StandingPrescription"]);
        }

        [Fact]
        public void Winmed2AnalysesJoinTheirNamesWithFoxProDates()
        {
            // Test results, and the names of test types in Tbl00020; the name row for type 9 is
            // inserted twice. Tbl00008 holds contacts, in 2020 and 2021.
            Servers.Create("local", "Data", null, @"
                CREATE TABLE TBL00023(PASIENTID INTEGER, DATOSVAR DATETIME, PRØVEID INTEGER, SVAR TEXT);
                CREATE TABLE Tbl00020(ID INTEGER, NAVN TEXT);
                INSERT INTO TBL00023 VALUES (4, '2020-02-03 00:00:00', 9, '6,5'), (4, '2021-02-03 00:00:00', 9, '6,9');
                INSERT INTO Tbl00020 VALUES (9, 'HbA1c'), (9, 'HbA1c');
                CREATE TABLE Tbl00008(PASIENTID INTEGER, DATO DATETIME, KLOKKE TEXT, SIGNATUR TEXT, TYPE TEXT);
                INSERT INTO Tbl00008 VALUES (4, '2020-02-03 00:00:00', '10:15', 'AB', 'K'), (4, '2021-02-03 00:00:00', '10:15', 'AB', 'K');");
            // The FoxPro connection is built here from provider and folder rather than through
            // Servers; the assertions below need it to read the tables created just above.
            OleDbConnection conn = new OleDbConnection("Provider=VFPOLEDB.1;Data Source=C:\\Winmed\\Data\\;Mode=Read|Share Deny None;Collating Sequence=general");
            DataTable rows = Analysis.GetAnalysisData(EPRtypes.Winmed2, "PatientID = 4", "", From, To, "", conn, null, new DataSet()).Tables["Analysis"];
            // The 2021 result is outside the dates, and the duplicated name row must not double
            // the 2020 one, so exactly one row with 6,5 is left.
            Assert.Single(rows.Rows);
            Assert.Equal("HbA1c", rows.Rows[0]["AnalysisName"]);
            Assert.Equal("6,5", rows.Rows[0]["Result"]);
            // Of the two contacts only the 2020 one falls within the dates.
            Assert.Single(Contact.GetContactData(EPRtypes.Winmed2, "PatientID = 4", "", From, To, "", conn, null, new DataSet()).Tables["Contact"].Rows);
        }

        [Fact]
        public void FmDataDecompressesAndItsQueryTakesTheCareProvider()
        {
            // Packed FM data is a 4-byte length of the text, in BitConverter's byte order,
            // followed by the gzip stream of the UTF-8 text.
            byte[] text = Encoding.UTF8.GetBytes("<M1><Forskrivning>Metformin</Forskrivning></M1>");
            MemoryStream packed = new MemoryStream();
            packed.Write(BitConverter.GetBytes(text.Length), 0, 4);
            // leaveOpen is true so that disposing the GZipStream writes the gzip trailer into
            // packed without closing it, and packed can still be read after.
            using (GZipStream gzip = new GZipStream(packed, CompressionMode.Compress, true))
                gzip.Write(text, 0, text.Length);
            Assert.Equal("<M1><Forskrivning>Metformin</Forskrivning></M1>", FMNorway.DecompressData(packed.ToArray()));

            // The CareProviderID filter becomes a condition on Users.UserName, and From is written
            // as the literal '20200101'.
            string sql = FMNorway.GetQuery("", "CareProviderID = 'PH'", From, To);
            Assert.Contains("Users.UserName = 'PH'", sql);
            Assert.Contains("'20200101'", sql);
            // No e-prescription server is named in the registry here
            Assert.False(FMNorway.FMDatabaseExists("", "", From, To));
            // With no e-prescription server known, the connection string is empty.
            Assert.Equal("", FMNorway.GetFMConnectionString());
        }

        [Fact]
        public void CaptionWithoutPersonalNumberMatchesThePatientByName()
        {
            // An empty personal number still finds Kari by name and birth date: 100, 10 and PH.
            string[] ids = Generic.ResolveEPRcaptionString(EPRtypes.Infodoc, "Plenario#Per Olav Hansen#Kari Nordmann#19500301#", Servers.Infodoc());
            Assert.Equal(new[] { "100", "10", "PH" }, ids);
            // Unknown names and personal number give three empty strings, not an exception.
            ids = Generic.ResolveEPRcaptionString(EPRtypes.Infodoc, "Plenario#Ola Ukjent#Kari Nordmann#19500301#54321", Servers.Infodoc());
            Assert.Equal(new[] { "", "", "" }, ids);
            // A caption with no # separators throws IndexOutOfRangeException.
            Assert.Throws<IndexOutOfRangeException>(() => Generic.ResolveEPRcaptionString(EPRtypes.Infodoc, "Plenario", Servers.Infodoc()));
        }

        [Fact]
        public void RawQueriesThrowOrReturnNullAsEachHelperSays()
        {
            OleDbConnection conn = Servers.Infodoc();
            // A failing query throws, and the connection must be closed again afterwards, so the
            // next query on it can succeed.
            Assert.ThrowsAny<Exception>(() => OleDBRelated.GetOleDbData("SELECT Nothing FROM IDSYS.Mangler", conn));
            Assert.Equal(ConnectionState.Closed, conn.State);
            Assert.Equal(1, OleDBRelated.GetOleDbData("SELECT Signature FROM IDSYS.SYSUSER", conn).Rows.Count);
            string box = null;
            // For a bad driver, GetOdbcData shows a form and then returns null. The WinForms timer
            // ticks while that form's modal loop runs, records the caption of the visible form and
            // closes it, so the call can return.
            using (System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 })
            {
                timer.Tick += (s, e) => { foreach (System.Windows.Forms.Form f in System.Windows.Forms.Application.OpenForms) if (f.Visible) { box = f.Text; f.Close(); break; } };
                timer.Start();
                Assert.Null(OdbcRelated.GetOdbcData("SELECT 1", new OdbcConnection("Driver={Mangler};")));
            }
            Assert.Equal("ODBC Error", box);
        }
    }
}
