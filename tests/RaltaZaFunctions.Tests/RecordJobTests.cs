/*
 * Runs the remaining record readers on patient 100's data in the Infodoc database and checks one
 * telling column of the first row each. Recalls are read from an Opus database that one test
 * creates itself. The last test checks which connection type Generic hands out per record system,
 * and that the OleDb one comes back closed but usable by a reader.
 */
using System;
using System.Data;
using System.Linq;
using System.Data.Odbc;
using System.Data.OleDb;
using RaltaZa.Enumerations;
using RaltaZa.Functions.EPRDatabaseRelated;
using Xunit;

namespace RaltaZaFunctions.Tests
{
    /// <summary>The other record-system jobs, each on the consultation of the Infodoc stand-in database.</summary>
    public class RecordJobTests
    {
        private static readonly DateTime From = new DateTime(2020, 1, 1), To = new DateTime(2020, 12, 31);
        /// <summary>
        /// The filter form every reader here takes: a column of the library's own schema, rewritten
        /// per record system.
        /// </summary>
        private const string Kari = "PatientID = 100";

        [Fact]
        public void ContactsCarryTypeAndSignature()
        {
            DataRow row = Contact.GetContactData(EPRtypes.Infodoc, Kari, "", From, To, "", Servers.Infodoc(), null, new DataSet()).Tables["Contact"].Rows[0];
            Assert.Equal("PH", row["Signature"]);
            Assert.Equal("5000", row["ContactID"]);
        }

        [Fact]
        public void JournalNotesCarryTheChapterText()
        {
            DataTable notes = PatientNote.GetPatientNoteData(EPRtypes.Infodoc, Kari, "", From, To, "", Servers.Infodoc(), null, new DataSet()).Tables["PatientNote"];
            Assert.Contains(notes.Rows.Cast<DataRow>(), r => r["Note"].ToString().Contains("Kontroll av diabetes."));
        }

        [Fact]
        public void PatientHistoryCarriesTheSocialHistory()
        {
            // The social history is seeded on patient 50, not on Kari.
            DataRow row = PatientHistory.GetPatientHistoryData(EPRtypes.Infodoc, "PatientID = 50", "", From, To, Servers.Infodoc(), null, new DataSet()).Tables["PatientHistory"].Rows[0];
            Assert.Equal("Gift, to barn", row["FamSocial"]);
        }

        [Fact]
        public void StandingPrescriptionsAreTheOnesOfTypeOne()
        {
            DataTable standing = StandingPrescription.GetStandingPrescriptionData(EPRtypes.Infodoc, Kari, "", From, To, "", Servers.Infodoc(), null, new DataSet()).Tables["StandingPrescription"];
            // Of Kari's two prescriptions simvastatin is of type 1 (standing), metformin of type 0.
            Assert.Equal(new[] { "C10AA01" }, standing.Rows.Cast<DataRow>().Select(r => r["ATC"]));
        }

        [Fact]
        public void BillingProductsCarryCodeAndPrice()
        {
            DataRow row = Product.GetProductData(EPRtypes.Infodoc, Kari, "", From, To, "", Servers.Infodoc(), null, new DataSet()).Tables["Product"].Rows[0];
            // The product code is compared as stored, lower-case letters included.
            Assert.Equal("2ad", row["ProductCode"]);
        }

        [Fact]
        public void SickLeaveCarriesItsPeriod()
        {
            DataRow row = SickLeave.GetSickLeaveData(EPRtypes.Infodoc, Kari, "", From, To, "", Servers.Infodoc(), null, new DataSet()).Tables["SickLeave"].Rows[0];
            Assert.Equal("T90", row["DiagCode"]);
            // Percent1 comes back as the string "50", like the other columns compared as text
            // here.
            Assert.Equal("50", row["Percent1"]);
        }

        [Fact]
        public void CorrespondenceLogCarriesTheReferral()
        {
            DataRow row = Correspondence.GetCorrespondenceLog(EPRtypes.Infodoc, Kari, "", From, To, "", Servers.Infodoc(), null, new DataSet()).Tables["CorrespondenceLog"].Rows[0];
            Assert.Equal("Sykehuset", row["CorrText"]);
        }

        [Fact]
        public void PracticeNameComesFromTheInstallationSettings()
        {
            DataRow row = HealthCenter.GetHealthCenterInfo(EPRtypes.Infodoc, Servers.Infodoc(), null, new DataSet()).Tables["HealthCenter"].Rows[0];
            Assert.Equal("Testbyen legekontor", row["Name"]);
        }

        [Fact]
        public void RecallsComeFromOpus()
        {
            // Recall rows carry only Employee_ID; the [User] table maps employee 3 to the
            // signature AB. Patient 8's recall, with no dates, is kept out by the filter.
            Servers.Create("SRVOPUS", "OPUS", null, @"CREATE TABLE Recall(Patient_ID INTEGER, Employee_ID INTEGER, RecallInterval TEXT, LastRecall DATETIME, NextRecall DATETIME);
                CREATE TABLE [User](Employee_ID INTEGER, UserID TEXT);
                INSERT INTO Recall VALUES (7, 3, '12 mnd', '2020-02-01 00:00:00', '2021-02-01 00:00:00'), (8, 3, '6 mnd', NULL, NULL);
                INSERT INTO [User] VALUES (3, 'AB');");
            DataTable recalls = Recall.GetRecallData(EPRtypes.Opus, "PatientID = 7", "", From, To, "", Servers.SqlServer("SRVOPUS", "OPUS"), null, new DataSet()).Tables["Recall"];
            Assert.Single(recalls.Rows);
            Assert.Equal("AB", recalls.Rows[0]["Signature"]);
            // NextRecall is a string starting yyyyMMdd: 1 February 2021 gives "20210201".
            Assert.StartsWith("20210201", (string)recalls.Rows[0]["NextRecall"]);
        }

        [Fact]
        public void ConnectionsOpenForTheRecordSystemThatHasThem()
        {
            // Called for what it sets up under SRVID and PLENARIO; its own connection is not used.
            Servers.Infodoc();
            OleDbConnection conn = Generic.SetOleDbconnection(EPRtypes.Infodoc, "SRVID", "PLENARIO", "u", "p");
            // SetOleDbconnection hands back the connection unopened, and GetPatientData still
            // reads through it.
            Assert.Equal(ConnectionState.Closed, conn.State);
            Assert.Equal(1, Patient.GetPatientData(EPRtypes.Infodoc, Kari, "", From, To, conn, null, new DataSet(), false).Tables["Patient"].Rows.Count);
            // Only Vision reads through ODBC
            Assert.Null(Generic.SetOdbcConnection(EPRtypes.Infodoc, "SRVID", "PLENARIO", null, null));
            OdbcConnection odbc = Generic.SetOdbcConnection(EPRtypes.Vision, "VISION", "", null, null);
            // For Vision the connection string names the Microsoft ODBC for Oracle driver, and the
            // connection is returned closed.
            Assert.Contains("Microsoft ODBC for Oracle", odbc.ConnectionString);
            Assert.Equal(ConnectionState.Closed, odbc.State);
        }
    }
}
