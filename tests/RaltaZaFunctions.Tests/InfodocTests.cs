/*
 * Runs each record reader of the library against the Infodoc database that Servers.Infodoc() sets
 * up and returns a connection to. It checks the first row's columns, and the filters and date
 * limits that cut rows out. One test goes through Generic.GetPatientRecords, which connects by
 * server and catalog name, and writes the result as XML. Another resolves a caption string to the
 * IDs the other tests read.
 */
using System;
using System.Data;
using System.IO;
using RaltaZa.Enumerations;
using RaltaZa.Functions.EPRDatabaseRelated;
using Xunit;

namespace RaltaZaFunctions.Tests
{
    /// <summary>The record-system jobs on an Infodoc stand-in server database (the tables 008 reads among them).</summary>
    public class InfodocTests
    {
        /// <summary>
        /// The whole of 2020; the seeded patient data falls inside it and the 2021 query below
        /// falls outside it.
        /// </summary>
        private static readonly DateTime From = new DateTime(2020, 1, 1), To = new DateTime(2020, 12, 31);

        [Fact]
        public void CareProvidersCarryTheirHprNumber()
        {
            // Care providers are read with empty filters and a range from 1900 to today, so the
            // seeded provider is found whatever its dates.
            DataSet ds = CareProvider.GetCareProviderData(EPRtypes.Infodoc, "", "", new DateTime(1900, 1, 1), DateTime.Today, Servers.Infodoc(), null, new DataSet());
            DataRow row = ds.Tables["CareProvider"].Rows[0];
            Assert.Equal("PH", row["Signature"]);
            Assert.Equal("1234567", row["HPR"]);
            Assert.Equal("10", row["InternalCareProviderID"]);
        }

        [Fact]
        public void PatientsCarryBirthDateGenderAndRegularDoctor()
        {
            DataSet ds = Patient.GetPatientData(EPRtypes.Infodoc, "", "", From, To, Servers.Infodoc(), null, new DataSet(), false);
            DataRow row = ds.Tables["Patient"].Rows[0];
            Assert.Equal("100", row["PatientID"]);
            Assert.Equal("19500301", row["DOB"]);
            Assert.Equal("PH", row["CareProviderID"]);
        }

        [Fact]
        public void PrescriptionsOfOnePatientCarryAtcAndSignature()
        {
            DataSet ds = Prescription.GetPrescriptionData(EPRtypes.Infodoc, "PatientID = 100", "", From, To, "", Servers.Infodoc(), null, new DataSet());
            DataRow row = ds.Tables["Prescription"].Rows[0];
            Assert.Equal("A10BA02", row["ATC"]);
            Assert.Equal("PH", row["Signature"]);
            // Patient 101 has no prescription in the range, so the PatientID filter must give an
            // empty table rather than all rows.
            Assert.Equal(0, Prescription.GetPrescriptionData(EPRtypes.Infodoc, "PatientID = 101", "", From, To, "", Servers.Infodoc(), null, new DataSet()).Tables["Prescription"].Rows.Count);
        }

        [Fact]
        public void AnalysesComeFromTheLabSamplesWithinTheDates()
        {
            DataSet ds = Analysis.GetAnalysisData(EPRtypes.Infodoc, "PatientID = 100", "", From, To, "", Servers.Infodoc(), null, new DataSet());
            DataRow row = ds.Tables["Analysis"].Rows[0];
            Assert.Equal("HbA1c", row["AnalysisName"]);
            Assert.Equal("6,8 %", row["Result"]);
            // Dates come back as strings that begin with yyyyMMdd, then the hour: 10 March 2020 at
            // 10 o'clock gives "20200310 10".
            Assert.StartsWith("20200310 10", (string)row["Date"]);
            Assert.Equal("PH", row["Signature"]);
            // With 2021 as the range, the 2020 sample is outside the dates and no analysis row is
            // left.
            Assert.Empty(Analysis.GetAnalysisData(EPRtypes.Infodoc, "", "", new DateTime(2021, 1, 1), new DateTime(2021, 12, 31), "", Servers.Infodoc(), null, new DataSet()).Tables["Analysis"].Rows);
        }

        [Fact]
        public void DiagnosesShowTheDiabetesCodeInIcpc2()
        {
            DataSet ds = Diagnose.GetDiagnoseData(EPRtypes.Infodoc, "PatientID = 100", "", From, To, "", Servers.Infodoc(), null, new DataSet());
            Assert.Equal("ICPC-2", ds.Tables["Diagnose"].Rows[0]["DiagVersion"]);
            Assert.True(Diagnose.PatientHasDiabetes(EPRtypes.Infodoc, "PatientID = 100", Servers.Infodoc()));
        }

        [Fact]
        public void OnePatientsWholeRecordIsWrittenAsXml()
        {
            // The returned connection is discarded. The call is made for the database it sets up,
            // which GetPatientRecords then reaches through the names SRVID and PLENARIO.
            Servers.Infodoc();
            DataSet ds = Generic.GetPatientRecords(EPRtypes.Infodoc, "PatientID = 100", "", "", From, To, "", "SRVID", "PLENARIO", "u", "p");
            Assert.Equal(1, ds.Tables["Analysis"].Rows.Count);
            Assert.Equal(1, ds.Tables["Contact"].Rows.Count);
            string file = Path.Combine(Tools.TempDir(), "epr.xml");
            Assert.True(Generic.WriteToXMLfile(EPRtypes.Infodoc, ds, file));
            string xml = File.ReadAllText(file);
            Assert.Contains("<Analyses><Analysis>", xml);
            Assert.Contains("<ATC>A10BA02</ATC>", xml);

            // An or-filter that also names a patient without records still gives patient 100's
            // single contact, not a duplicate or an empty set.
            ds = Generic.GetPatientRecords(EPRtypes.Infodoc, "PatientID = 999 or PatientID = 100", "", "", From, To, "", "SRVID", "PLENARIO", "u", "p");
            Assert.Equal(1, ds.Tables["Contact"].Rows.Count);
        }

        [Fact]
        public void CaptionResolvesToPatientAndCareProvider()
        {
            // The caption's #-separated fields resolve to the patient ID, the internal
            // care-provider ID and the signature, the same 100, 10 and PH the first tests read.
            string[] ids = Generic.ResolveEPRcaptionString(EPRtypes.Infodoc, "Plenario#Per Olav Hansen#Kari Nordmann#19500301#12345", Servers.Infodoc());
            Assert.Equal(new[] { "100", "10", "PH" }, ids);
        }
    }
}
