/*
 * Checks that Opus prescriptions and standing prescriptions get their ATC codes by medicine name.
 * Opus() seeds a journal line with a prescription text, and a health record whose medication is
 * given both as free text and through a medicament link. Both tests call Opus(), so it rebuilds
 * the same rows every time.
 */
using System;
using System.Data;
using System.Data.OleDb;
using RaltaZa.Enumerations;
using RaltaZa.Functions.EPRDatabaseRelated;
using Xunit;

namespace RaltaZaFunctions.Tests
{
    /// <summary>Opus' prescriptions: the medicines named in the journal texts, their ATC codes from the shipped FestATC.csv.</summary>
    public class OpusTests
    {
        private static readonly DateTime From = new DateTime(2020, 1, 1), To = new DateTime(2020, 12, 31);

        private static OleDbConnection Opus()
        {
            // CREATE TABLE IF NOT EXISTS and the DELETEs let this run once per test without the
            // second call duplicating rows.
            Servers.Create("SRVOPUSRX", "OPUS", null, @"
                CREATE TABLE IF NOT EXISTS Journal(PID INTEGER, Dato DATETIME, [USER_ID] TEXT, Tekst TEXT, Kode TEXT);
                CREATE TABLE IF NOT EXISTS Health(HealthID INTEGER, Patient_ID INTEGER, RegDate DATETIME, [USER_ID] TEXT, UseOfMedication TEXT, Notes TEXT);
                CREATE TABLE IF NOT EXISTS UseOfMedicament(Health_ID INTEGER, Medicament_ID INTEGER);
                CREATE TABLE IF NOT EXISTS Medicament(MedicamentID INTEGER, MedicamentName TEXT);
                DELETE FROM Journal; DELETE FROM Health; DELETE FROM UseOfMedicament; DELETE FROM Medicament;
                INSERT INTO Journal (PID, Dato, [USER_ID], Tekst, Kode) VALUES (7, '2020-03-10 10:00:00', 'AB', 'Resept: Metformin 500 mg 1x2', '22200');
                INSERT INTO Health (HealthID, Patient_ID, RegDate, [USER_ID], UseOfMedication, Notes) VALUES (1, 7, '2020-03-10 10:00:00', 'AB', 'Glargin 20 E', '');
                INSERT INTO UseOfMedicament (Health_ID, Medicament_ID) VALUES (1, 2);
                INSERT INTO Medicament (MedicamentID, MedicamentName) VALUES (2, 'Simvastatin');");
            return Servers.SqlServer("SRVOPUSRX", "OPUS");
        }

        [Fact]
        public void PrescriptionsTakeTheirAtcFromTheFestFile()
        {
            // The journal text "Resept: Metformin 500 mg 1x2" gives MedText "Metformin" only, with
            // A10BA02 as its code and AB, the journal's USER_ID, as signature.
            DataRow row = Prescription.GetPrescriptionData(EPRtypes.Opus, "PatientID = 7", "", From, To, "", Opus(), null, new DataSet()).Tables["Prescription"].Rows[0];
            Assert.Equal(new object[] { "Metformin", "A10BA02", "AB" }, new[] { row["MedText"], row["ATC"], row["Signature"] });
        }

        [Fact]
        public void StandingPrescriptionsTakeTheirAtcFromTheFestFile()
        {
            DataTable rows = StandingPrescription.GetStandingPrescriptionData(EPRtypes.Opus, "PatientID = 7", "", From, To, "", Opus(), null, new DataSet()).Tables["StandingPrescription"];
            // Simvastatin comes from the Medicament row linked through UseOfMedicament and comes
            // first; Glargin comes from the free-text UseOfMedication of the same health record.
            Assert.Equal(new[] { "Simvastatin C10AA01", "Glargin A10AE04" }, new[] { rows.Rows[0]["MedText"] + " " + rows.Rows[0]["ATC"], rows.Rows[1]["MedText"] + " " + rows.Rows[1]["ATC"] });
        }
    }
}
