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
        public static readonly string Root = Tools.TempDir();

        static Servers()
        {
            Environment.SetEnvironmentVariable("OLEDB_SERVER_DIR", Root);
        }

        /// <summary>Creates &lt;server&gt;/&lt;catalog&gt;[.&lt;schema&gt;].db and runs the SQL in it.</summary>
        public static void Create(string server, string catalog, string schema, string sql)
        {
            string dir = Path.Combine(Root, server);
            Directory.CreateDirectory(dir);
            string file = Path.Combine(dir, catalog + (schema == null ? "" : "." + schema) + ".db");
            using (SqliteConnection c = new SqliteConnection("Data Source=" + file))
            {
                c.Open();
                using (SqliteCommand cmd = new SqliteCommand(sql, c))
                    cmd.ExecuteNonQuery();
            }
        }

        public static OleDbConnection SqlServer(string server, string catalog)
        {
            return new OleDbConnection("Provider=SQLOLEDB;Data Source=" + server + ";Initial Catalog=" + catalog + ";Integrated Security=SSPI;");
        }

        /// <summary>An Infodoc (Plenario) server SRVID, catalog PLENARIO, schema IDSYS: one doctor (PH, HPR 1234567)
        /// and one patient (100, Kari Nordmann, 01.03.1950) with one consultation on 10.03.2020.</summary>
        public static OleDbConnection Infodoc()
        {
            if (!File.Exists(Path.Combine(Root, "SRVID", "PLENARIO.db")))
            {
                Create("SRVID", "PLENARIO", null, "CREATE TABLE Dummy(x);");
                Create("SRVID", "PLENARIO", "IDSYS", InfodocSql);
            }
            return SqlServer("SRVID", "PLENARIO");
        }

        private const string InfodocSql = @"
CREATE TABLE REGKONTAKT(RegKontaktID INTEGER, EtterNavn TEXT, ForNavn TEXT, MellomNavn TEXT, FodtDato DATETIME, PersonNummer TEXT,
  Kjonn TEXT, Identifikasjon TEXT, Tittel TEXT, InfTypeID INTEGER);
CREATE TABLE INFTYPE(InfTypeID INTEGER, Beskrivelse TEXT);
CREATE TABLE REGKONTAKTADR(RegKontaktID INTEGER, Adresse TEXT, Post TEXT, EndretDato DATETIME);
CREATE TABLE SYSUSER(SysUserID INTEGER, Signature TEXT, RegContact_ID INTEGER, Flags INTEGER);
CREATE TABLE JOUKART(JouKartID INTEGER, JourID INTEGER, RegKontaktID INTEGER, Lege TEXT);
CREATE TABLE JOUKARTA(JouKartID INTEGER, PAL TEXT);
CREATE TABLE JOUHEND(JouHendID INTEGER, Jou_Id INTEGER, HendDatetm DATETIME, ConsType_InfContact_Id INTEGER);
CREATE TABLE JOUNOTAT(JouNotatId INTEGER, JouHend_Id INTEGER, Jou_Id INTEGER, Local_Id INTEGER, System_Id INTEGER, NotatDateTm DATETIME);
CREATE TABLE SYSEVENTLINK(EventLocal_Id INTEGER, EventSystem_Id INTEGER, SysEvent_Id INTEGER);
CREATE TABLE SYSEVENT(SysEventID INTEGER, SysEventType INTEGER, SysSession_Id INTEGER);
CREATE TABLE SYSSESSION(SysSessionID INTEGER, User_Id INTEGER);
CREATE TABLE INFCONTACT(InfContactID INTEGER, Name TEXT);
CREATE TABLE JOURPPRESCRIPTION(JouNotat_Id INTEGER, ATC TEXT, Name TEXT, Form TEXT, Strength TEXT, QuantityStr TEXT, NumberPackages INTEGER,
  Paragraph TEXT, Reit TEXT, ProductNR TEXT, SepositDatetm DATETIME, RpType INTEGER, DSSN TEXT, DeliveryGroup TEXT);
CREATE TABLE JOULABSAMPLE(JouNotat_Id INTEGER, SampleName TEXT, DisplayName TEXT, Result TEXT);
CREATE TABLE JOUDIAGNOSE(JouNotat_Id INTEGER, Value TEXT, ValueText TEXT, Classification_JouInfType_Id TEXT);
CREATE TABLE JOUTEXT(JouNotat_Id INTEGER, JouChaptersInDefinition_Id INTEGER, tekst TEXT);
CREATE TABLE JOUCHAPTERSINDEFINITION(JouChaptersInDefinitionId INTEGER, JouChapterDefinition_Id INTEGER);
CREATE TABLE JOUCHAPTERDEFINITION(JouChapterDefinitionID INTEGER, Name TEXT, SortPriority INTEGER);
CREATE TABLE JOUCORRESPONDENCE(JouCorrespondenceID INTEGER, JouNotat_Id INTEGER, Reason TEXT, RecipientAdr TEXT, Status TEXT, Title TEXT);
CREATE TABLE JOUDRAFTTEXT(Jou_ID INTEGER, Local_ID INTEGER, DraftType INTEGER, DraftText TEXT);
CREATE TABLE JOUSICKLEAVE(JouNotat_Id INTEGER, Diagnosis TEXT, PeriodStartDate DATETIME, Type TEXT);
CREATE TABLE OEKFAKTURA(ID INTEGER, FakturaNr INTEGER, JourKartId INTEGER, Ordredato DATETIME, Signatur TEXT);
CREATE TABLE OEKPOSTER(FakturaNR INTEGER, Sumbelop INTEGER, Belop REAL);
CREATE TABLE OEKFAKTLINJE(FakturaID INTEGER, Varenr TEXT, Antall INTEGER, Pris REAL);
CREATE TABLE SYSINSTALLATION(SysInstallationID INTEGER);
CREATE TABLE SYSINSTALLATIONSETTINGS(SysInstallation_Id INTEGER, InstallationKey TEXT, InstallationValue TEXT);

INSERT INTO INFTYPE VALUES (1, 'Pasient'), (2, 'Lege');
INSERT INTO REGKONTAKT VALUES (1, 'Hansen', 'Per', 'Olav', '1960-05-05 00:00:00', '11111', 'M', '1234567', 'Lege', 2);
INSERT INTO REGKONTAKT VALUES (100, 'Nordmann', 'Kari', '', '1950-03-01 00:00:00', '12345', 'K', '', '', 1);
INSERT INTO REGKONTAKTADR VALUES (100, 'Storgata 1', '0150', '2019-01-01 00:00:00');
INSERT INTO SYSUSER VALUES (10, 'PH', 1, 0);
INSERT INTO JOUKART VALUES (5, 50, 100, 'PH');
INSERT INTO JOUKARTA VALUES (5, 'PH');
INSERT INTO INFCONTACT VALUES (1, 'Konsultasjon');
INSERT INTO JOUHEND VALUES (500, 50, '2020-03-10 10:00:00', 1);
INSERT INTO JOUNOTAT VALUES (5000, 500, 50, 7, 1, '2020-03-10 10:00:00');
INSERT INTO SYSEVENTLINK VALUES (7, 1, 900);
INSERT INTO SYSEVENT VALUES (900, 64, 300);
INSERT INTO SYSSESSION VALUES (300, 10);
INSERT INTO JOURPPRESCRIPTION VALUES (5000, 'A10BA02', 'Metformin', 'Tablett', '500 mg', '100 stk', 1, '2', '3', '123456', NULL, 0, '', 'C');
INSERT INTO JOULABSAMPLE VALUES (5000, 'HBA1C', 'HbA1c', '6,8 %');
INSERT INTO JOUDIAGNOSE VALUES (5000, 'T90', 'Diabetes type 2', '33');
INSERT INTO JOUCHAPTERDEFINITION VALUES (1, 'Status', 1);
INSERT INTO JOUCHAPTERSINDEFINITION VALUES (11, 1);
INSERT INTO JOUTEXT VALUES (5000, 11, 'Kontroll av diabetes.');
INSERT INTO JOUCORRESPONDENCE VALUES (1, 5000, 'Henvisning', 'Sykehuset', 'Sendt', 'Henvisning til øyelege');
INSERT INTO JOUDRAFTTEXT VALUES (50, 1, 1, 'Gift, to barn');
INSERT INTO JOUSICKLEAVE VALUES (5000, 'T90 Diabetes', '2020-03-10 00:00:00', '10.03.2020-20.03.2020, 50%');
INSERT INTO OEKFAKTURA VALUES (1, 77, 5, '2020-03-10 10:00:00', 'PH');
INSERT INTO OEKPOSTER VALUES (77, 1, 150.0);
INSERT INTO OEKFAKTLINJE VALUES (1, '2ad', 1, 150.0);
INSERT INTO SYSINSTALLATION VALUES (1);
INSERT INTO SYSINSTALLATIONSETTINGS VALUES (1, 'DisplayName', 'Testbyen legekontor');
";
    }
}
