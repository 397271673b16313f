/*
 * Checks that WinMed3 journal notes are grouped into one PatientNote row per contact. The notes of
 * that contact are joined in order, each under its keyword.
 */
using System;
using System.Data;
using RaltaZa.Enumerations;
using RaltaZa.Functions.EPRDatabaseRelated;
using Xunit;

namespace RaltaZaFunctions.Tests
{
    /// <summary>Journal notes of WinMed3 (and Infodoc): the notes written at one time make one row per contact.</summary>
    public class PatientNoteTests
    {
        [Fact]
        public void EachContactsRowCarriesItsOwnNotes()
        {
            // Contact 701 has two notes of patient 1 written at the same time, 702 one later note,
            // and 703 belongs to patient 2.
            Servers.Create("SRVNOTE", "W3", null, @"
                CREATE TABLE JournalNote(contactId INTEGER, keyword TEXT, patientId INTEGER, noteDate DATETIME, usersign TEXT, signature TEXT, note TEXT);
                INSERT INTO JournalNote (contactId, keyword, patientId, noteDate, usersign, signature, note) VALUES
                    (701, 'Anamnese', 1, '2020-03-10 10:00:00', 'AB', 'AB', 'Tørst'), (701, 'Funn', 1, '2020-03-10 10:00:00', 'AB', 'AB', 'BT 150/90'),
                    (702, 'Funn', 1, '2020-06-02 09:00:00', 'AB', 'AB', 'BT 135/80'), (703, 'Funn', 2, '2020-06-02 09:00:00', 'AB', 'AB', 'Sår');");
            // Each call opens a fresh connection to the same database, so the two filters below
            // read the same rows.
            Func<string, DataTable> notes = patient => PatientNote.GetPatientNoteData(EPRtypes.WinMed3, patient, "", new DateTime(2020, 1, 1), new DateTime(2020, 12, 31), "",
                Servers.SqlServer("SRVNOTE", "W3"), null, new DataSet()).Tables["PatientNote"];
            DataTable rows = notes("PatientID = 1");
            Assert.Equal(2, rows.Rows.Count);
            // Notes are joined as keyword, colon, <BR>, text, with <BR> between notes: Anamnese
            // then Funn for contact 701.
            Assert.Equal(new object[] { "701", "Anamnese:<BR>Tørst<BR>Funn:<BR>BT 150/90" }, new[] { rows.Rows[0]["ContactID"], rows.Rows[0]["Note"] });
            Assert.Equal(new object[] { "702", "Funn:<BR>BT 135/80" }, new[] { rows.Rows[1]["ContactID"], rows.Rows[1]["Note"] });
            // Patient 2's one note makes one row; the filter keeps patient 1's contacts out.
            Assert.Single(notes("PatientID = 2").Rows);
        }
    }
}
