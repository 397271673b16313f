using System;
using System.Data.OleDb;
using System.IO;
using Mono.Data.Sqlite;

namespace RaltaZaFunctions.Tests
{
    /// <summary>
    /// Record-system databases for the OLE DB stand-in: SQLite files under $OLEDB_SERVER_DIR/&lt;server&gt;/,
    /// made by the tests with the tables and columns the library's queries read.
    /// </summary>
    internal static class Servers
    {
        /// <summary>
        /// Static field initializers run before the static constructor body, so Root already names
        /// a fresh folder when the constructor exports it.
        /// </summary>
        public static readonly string Root = Tools.TempDir();

        static Servers()
        {
            Environment.SetEnvironmentVariable("OLEDB_SERVER_DIR", Root);
            // The OLE DB stand-in registers its SQL functions with Mono.Data.Sqlite in the static constructor of its
            // SqlDialect; a file opened here meanwhile, by a test running beside, fails ("Collection was modified"), so
            // that registration comes first.
            System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(OleDbConnection).Assembly.GetType("System.Data.OleDb.SqlDialect").TypeHandle);
        }

        /// <summary>Creates &lt;server&gt;/&lt;catalog&gt;[.&lt;schema&gt;].db and runs the SQL in it.</summary>
        public static void Create(string server, string catalog, string schema, string sql)
        {
            string dir = Path.Combine(Root, server);
            Directory.CreateDirectory(dir);
            // For example, ("SRVID", "PLENARIO", "IDSYS") gives Root/SRVID/PLENARIO.IDSYS.db, and
            // a null schema gives Root/SRVID/PLENARIO.db; CreateDirectory does nothing if the
            // folder exists.
            string file = Path.Combine(dir, catalog + (schema == null ? "" : "." + schema) + ".db");
            // SQLite creates the file on Open when it is absent, and otherwise opens the existing
            // file, so the SQL then runs against whatever that file already holds.
            using (SqliteConnection c = new SqliteConnection("Data Source=" + file))
            {
                c.Open();
                // An empty script skips the command, so the call only leaves an empty database
                // file behind.
                if (sql != "")
                    using (SqliteCommand cmd = new SqliteCommand(sql, c))
                        cmd.ExecuteNonQuery();
            }
        }

        public static OleDbConnection SqlServer(string server, string catalog)
        {
            // The connection is returned unopened; the caller opens and disposes it.
            return new OleDbConnection("Provider=SQLOLEDB;Data Source=" + server + ";Initial Catalog=" + catalog + ";Integrated Security=SSPI;");
        }

        /// <summary>An Infodoc (Plenario) server SRVID, catalog PLENARIO, schema IDSYS: one doctor (PH, HPR 1234567)
        /// and one patient (100, Kari Nordmann, 01.03.1950) with one consultation on 10.03.2020.</summary>
        public static OleDbConnection Infodoc()
        {
            // Root is one shared string instance, so locking on it keeps tests running in parallel
            // from seeding the same files twice. The check looks for the file written last, so
            // seeding counts as done only once both files exist.
            lock (Root)
                if (!File.Exists(Path.Combine(Root, "SRVID", "PLENARIO.db")))
                {
                    // The schema script and the rows are joined into one text and run as a single
                    // command.
                    Create("SRVID", "PLENARIO", "IDSYS", Schema("InfodocServer/IDSYS.sql") + InfodocRows);
                    Create("SRVID", "PLENARIO", null, "");
                }
            return SqlServer("SRVID", "PLENARIO");
        }

        /// <summary>A stand-in schema of the repository (stubs/&lt;file&gt;).</summary>
        public static string Schema(string file)
        {
            return File.ReadAllText(StubFile(file));
        }

        /// <summary>The path of a stand-in file of the repository (stubs/&lt;file&gt;).</summary>
        public static string StubFile(string file)
        {
            // Walks up from the test assembly's folder until it reaches the folder holding
            // Suite.sln. If no folder up to the root holds that file, Parent becomes null and the
            // loop throws.
            DirectoryInfo dir = new DirectoryInfo(Path.GetDirectoryName(typeof(Servers).Assembly.Location));
            while (!File.Exists(Path.Combine(dir.FullName, "Suite.sln")))
                dir = dir.Parent;
            return Path.Combine(dir.FullName, "stubs", file);
        }

        /// <summary>
        /// The keys chain the rows together. Patient 100 has chart 5 with journal 50 (JOUKART).
        /// Note 5000 belongs to event 500 of journal 50. The note's Local_Id 7 and System_Id 1 lead
        /// through SYSEVENTLINK to event 900, session 300, user 10 and contact 1, the doctor.
        /// Invoice 1 (number 77) points to chart 5. Any edit to an id has to be made along the
        /// whole chain.
        /// </summary>
        private const string InfodocRows = @"
INSERT INTO INFTYPE (InfTypeID, Beskrivelse) VALUES (1, 'Pasient'), (2, 'Lege');
INSERT INTO REGKONTAKT (RegKontaktID, EtterNavn, ForNavn, MellomNavn, FodtDato, PersonNummer, Kjonn, Identifikasjon, Tittel, InfTypeID)
  VALUES (1, 'Hansen', 'Per', 'Olav', '1960-05-05 00:00:00', '11111', 'M', '1234567', 'Lege', 2),
         (100, 'Nordmann', 'Kari', '', '1950-03-01 00:00:00', '12345', 'K', '', '', 1);
INSERT INTO REGKONTAKTADR (RegKontaktID, Adresse, Post, EndretDato) VALUES (100, 'Storgata 1', '0150', '2019-01-01 00:00:00');
INSERT INTO SYSUSER (SysUserID, Signature, RegContact_ID, Flags) VALUES (10, 'PH', 1, 0);
INSERT INTO JOUKART (JouKartID, JourID, RegKontaktID, Lege) VALUES (5, 50, 100, 'PH');
INSERT INTO JOUKARTA (JouKartID, PAL) VALUES (5, 'PH');
INSERT INTO INFCONTACT (InfContactID, Name) VALUES (1, 'Konsultasjon');
INSERT INTO JOUHEND (JouHendID, Jou_Id, HendDatetm, ConsType_InfContact_Id) VALUES (500, 50, '2020-03-10 10:00:00', 1);
INSERT INTO JOUNOTAT (JouNotatId, JouHend_Id, Jou_Id, Local_Id, System_Id, NotatDateTm) VALUES (5000, 500, 50, 7, 1, '2020-03-10 10:00:00');
INSERT INTO SYSEVENTLINK (EventLocal_Id, EventSystem_Id, SysEvent_Id) VALUES (7, 1, 900);
INSERT INTO SYSEVENT (SysEventID, SysEventType, SysSession_Id) VALUES (900, 64, 300);
INSERT INTO SYSSESSION (SysSessionID, User_Id) VALUES (300, 10);
INSERT INTO JOURPPRESCRIPTION (JouNotat_Id, ATC, Name, Form, Strength, QuantityStr, NumberPackages, Paragraph, Reit, ProductNR, SepositDatetm, RpType, DSSN, DeliveryGroup)
  VALUES (5000, 'A10BA02', 'Metformin', 'Tablett', '500 mg', '100 stk', 1, '2', '3', '123456', NULL, 0, '', 'C'),
         (5000, 'C10AA01', 'Simvastatin', 'Tablett', '20 mg', '28 stk', 1, '2', '3', '654321', NULL, 1, '', 'C');
INSERT INTO JOULABSAMPLE (JouNotat_Id, SampleName, DisplayName, Result) VALUES (5000, 'HBA1C', 'HbA1c', '6,8 %');
INSERT INTO JOUDIAGNOSE (JouNotat_Id, Value, ValueText, Classification_JouInfType_Id) VALUES (5000, 'T90', 'Diabetes type 2', 33);
INSERT INTO JOUCHAPTERDEFINITION (JouChapterDefinitionID, Name, SortPriority) VALUES (1, 'Status', 1);
INSERT INTO JOUCHAPTERSINDEFINITION (JouChaptersInDefinitionId, JouChapterDefinition_Id) VALUES (11, 1);
INSERT INTO JOUTEXT (JouNotat_Id, JouChaptersInDefinition_Id, tekst) VALUES (5000, 11, 'Kontroll av diabetes.');
INSERT INTO JOUCORRESPONDENCE (JouCorrespondenceID, JouNotat_Id, Reason, RecipientAdr, Status, Title) VALUES (1, 5000, 'Henvisning', 'Sykehuset', 'Sendt', 'Til øyelege');
INSERT INTO JOUDRAFTTEXT (Jou_ID, Local_ID, DraftType, DraftText) VALUES (50, 1, 1, 'Gift, to barn');
INSERT INTO JOUSICKLEAVE (JouNotat_Id, Diagnosis, PeriodStartDate, Type) VALUES (5000, 'T90 Diabetes', '2020-03-10 00:00:00', '10.03.2020-20.03.2020, 50%');
INSERT INTO OEKFAKTURA (ID, FakturaNr, JourKartId, Ordredato, Signatur) VALUES (1, 77, 5, '2020-03-10 10:00:00', 'PH');
INSERT INTO OEKPOSTER (FakturaNR, Sumbelop, Belop) VALUES (77, 1, 150.0);
INSERT INTO OEKFAKTLINJE (FakturaID, Varenr, Antall, Pris) VALUES (1, '2ad', 1, 150.0);
INSERT INTO SYSINSTALLATION (SysInstallationID) VALUES (1);
INSERT INTO SYSINSTALLATIONSETTINGS (SysInstallation_Id, InstallationKey, InstallationValue) VALUES (1, 'DisplayName', 'Testbyen legekontor');
";
    }
}
