/*
 * Reads prescription data from a SQL Server database whose connection string is kept in the
 * registry, and turns each prescription version into a row of a DataTable that the caller
 * supplies. GetFMConnectionString supplies the connection for most queries. GetQuery builds the
 * main SELECT and adapts it to the Documents column names it finds, probing them through
 * ExecuteSQL. FMDatabaseExists and TestQueryWorking run that query once to see whether it
 * succeeds. GetFMdata then reads its results and parses each row's prescription XML, which is
 * stored either as text or as a length-prefixed gzip block decoded by DecompressData. No state is
 * kept between calls, and the methods that query open their own connections.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Data.Odbc;
using System.IO;
using System.IO.Compression;

using RaltaZa.Functions.Utilities;
using Microsoft.Win32;
using System.Xml;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    public static class FMNorway
    {
		/// <summary>
		/// Returns false without touching the database when the registry value is absent. Otherwise
		/// the result depends only on whether the full prescription query runs without error, so a
		/// missing database, a failed login or a timeout also give false.
		/// </summary>
		public static bool FMDatabaseExists(string PatientID, string CareProvider, DateTime FromDateFM, DateTime ToDateFM)
		{
			object FMPath = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Theriak\eResept Forskrivningsmodul\Server", "DatabaseConnectionString", null);
			if(FMPath != null)return TestQueryWorking(PatientID, CareProvider, FromDateFM, ToDateFM);
				return false;
			
		}

		/// <summary>
		/// Returns the registry value as text, or an empty string when it is absent. An empty
		/// string makes SqlConnection.Open throw, which TestQueryWorking turns into false and
		/// ExecuteSQL into -1.
		/// </summary>
		public static string GetFMConnectionString()
		{
			object FMPath = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Theriak\eResept Forskrivningsmodul\Server", "DatabaseConnectionString", null);
			if(FMPath != null)return FMPath.ToString();
			return "";
		}

		/// <summary>
		/// Returns the earliest CreateTime among prescription versions of type 'eRp'. When no row
		/// matches, MIN yields DBNull, the cast to DateTime throws and null is returned. Errors
		/// while opening the connection happen outside the try and reach the caller.
		/// </summary>
		public static DateTime? GetFirstFMDate()
		{
			SqlConnection ConnForFM = new SqlConnection(GetFMConnectionString());

			string strSQL = @"SELECT MIN(CreateTime) FROM Prescriptions INNER JOIN
                              PrescriptionVersions ON PrescriptionVersions.PrescriptionId = Prescriptions.Id
                              WHERE PrescriptionType = 'eRp'";
			SqlCommand cmdFM = new SqlCommand(strSQL, ConnForFM);
			ConnForFM.Open();
			cmdFM.CommandTimeout = 300;
			DateTime CreatedTime = new DateTime();
            
			try
			{
				CreatedTime = (DateTime)cmdFM.ExecuteScalar();
				return CreatedTime;
			}
			catch (Exception)
			{
				return null;
			}
		}

        /// <summary>
        /// Runs the complete GetQuery statement with ExecuteNonQuery, discarding any rows, and
        /// reports only whether it completed within the ten-minute timeout. Any exception gives
        /// false, and the connection is closed in every case.
        /// </summary>
        public static bool TestQueryWorking(string PatientID, string CareProvider, DateTime FromDateFM, DateTime ToDateFM)
        {
            SqlConnection ConnForFM = new SqlConnection(GetFMConnectionString());

            SqlCommand cmdFM = new SqlCommand(GetQuery(PatientID, CareProvider, FromDateFM, ToDateFM), ConnForFM);
            cmdFM.CommandTimeout = 60 * 10;
            try
            {
                ConnForFM.Open();
                cmdFM.ExecuteNonQuery();
            }
            catch (Exception)
            {
                return false;
            }
            finally
            {
                ConnForFM.Close();
            }
            return true;
        }

		/// <summary>
		/// PatientID and CareProviderID are SQL condition fragments, not plain values: the word
		/// inside each is rewritten to the joined column name. For example "CareProviderID = 'u1'"
		/// becomes "Users.UserName = 'u1'". An empty fragment adds no condition.
		/// </summary>
		public static string GetQuery(string PatientID, string CareProviderID, DateTime FromDateFM, DateTime ToDateFM)
		{
            bool isTest = false;

			// Both bounds are written as yyyyMMdd literals, so 1 March 2020 becomes '20200301',
			// and both comparisons are inclusive.
			string strWhere = "WHERE (PrescriptionVersions.CreateTime>='" + FromDateFM.ToString("yyyyMMdd") + "' AND PrescriptionVersions.CreateTime<='" + ToDateFM.ToString("yyyyMMdd") + "')";
			if (PatientID != "") strWhere += " AND (" + PatientID.Replace("PatientID", "XXX") + ")";
			if (CareProviderID != "") strWhere += " AND (" + CareProviderID.Replace("CareProviderID", "Users.UserName") + ")";
			// The aliases XMLData, XMLDataCompressed and Compression are the names GetFMdata
			// reads, so the replacements below must keep them. The filters keep only active
			// versions of undeleted prescriptions with a LastVibItemId, exclude type 'iRp', and
			// order the rows per patient by creation time.
			string strSQL = @"SELECT " + (isTest? "TOP 1 " : "") + @"
                Users.UserName,
                Prescriptions.ATC,
                XXX.XXX,
                FNR.FNR,
                PrescriptionVersions.CreateTime,
                PrescriptionVersions.RecalledRfComment, --Reason for recalling (Seponering/Forny)
                PrescriptionVersions.RecalledRfDate, --Contains dates for Seponering and Forny
                PrescriptionVersions.ReplacedByNewHeadDate,
                PrescriptionVersions.PrescriptionType,
                PrescriptionVersions.Dssn,
                PrescriptionVersions.ReseptStatus,
                PrescriptionSortedStrength.StrengthValue,
                PrescriptionSortedStrength.StrengthUnit,
                Documents.data_uncompressed AS XMLData,
                Documents.data_compressed AS XMLDataCompressed,
                Prescriptions.MedicationId,
                Documents.Compression
                 FROM Prescriptions
                 INNER JOIN Treatments ON Prescriptions.TreatmentId=Treatments.Id
                INNER JOIN Patients ON Treatments.PatientId=Patients.Id
                INNER JOIN (Select PatientID, IdentityValue as XXX FROM PatientIdents WHERE IdentityType like 'XXX') XXX ON XXX.PatientId=Patients.Id
                INNER JOIN (Select PatientID, IdentityValue as FNR FROM PatientIdents WHERE IdentityType like 'FNR') FNR ON FNR.PatientId=Patients.Id
                 INNER JOIN PrescriptionVersions ON PrescriptionVersions.PrescriptionId=Prescriptions.Id 
                 INNER JOIN Users ON Users.Id=Prescriptions.RequestedBy
                 INNER JOIN PrescriptionSortedStrength ON PrescriptionSortedStrength.PrescriptionVersionsId=PrescriptionVersions.Id
                 INNER JOIN Documents ON Documents.Id = PrescriptionVersions.M1DocumentId AND Documents.Type = 'M1' " + strWhere + @" AND Prescriptions.IsDeleted is null AND prescriptionversions.IsActive = 1 
                AND PrescriptionVersions.PrescriptionType not like 'iRp' and not Prescriptions.LastVibItemId is NULL
                ORDER BY XXX.PatientId, PrescriptionVersions.CreateTime";
			// The Documents columns are named differently between schemas, so INFORMATION_SCHEMA
			// is probed in order. data_compressed keeps the query as written, and DataCompressed
			// renames both document columns. Data alone drops the compressed column and reports a
			// constant Compression of '0', which GetFMdata reads as plain text. ExecuteSQL returns
			// -1 on failure, so a failed probe counts as an absent column.
			string strColumns = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Documents' AND COLUMN_NAME IN('data_compressed')";
			int iColumns = ExecuteSQL(strColumns, GetFMConnectionString());
			if (iColumns > 0)
				return strSQL;
			else if (ExecuteSQL("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Documents' AND COLUMN_NAME IN('DataCompressed')", GetFMConnectionString()) > 0)
				return strSQL.Replace("data_uncompressed", "DataUncompress").Replace("data_compressed", "DataCompressed");
			else if (ExecuteSQL("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Documents' AND COLUMN_NAME IN('Data')", GetFMConnectionString()) > 0)
				return strSQL.Replace("Documents.data_compressed AS XMLDataCompressed,","")
                             .Replace("Documents.data_uncompressed", "Documents.Data")
                             .Replace("Documents.Compression","'0' AS Compression");
            else
			{
				// Reached when no probe matched, including when every probe failed; it differs
				// from strSQL only in using DataUncompressed and DataCompressed.
				string strSQL2 = @"SELECT  " + (isTest ? "TOP 1 " : "") + @"
                Users.UserName,
                Prescriptions.ATC,
                XXX.XXX,
                FNR.FNR,
                PrescriptionVersions.CreateTime,
                PrescriptionVersions.RecalledRfComment, --Reason for recalling (Seponering/Forny)
                PrescriptionVersions.RecalledRfDate, --Contains dates for Seponering and Forny
                PrescriptionVersions.ReplacedByNewHeadDate,
                PrescriptionVersions.PrescriptionType,
                PrescriptionVersions.Dssn,
                PrescriptionVersions.ReseptStatus,
                PrescriptionSortedStrength.StrengthValue,
                PrescriptionSortedStrength.StrengthUnit,
                Documents.DataUncompressed AS XMLData,
                Documents.DataCompressed AS XMLDataCompressed,
                Prescriptions.MedicationId,
                Documents.Compression
                 FROM Prescriptions
                 INNER JOIN Treatments ON Prescriptions.TreatmentId=Treatments.Id
                INNER JOIN Patients ON Treatments.PatientId=Patients.Id
                INNER JOIN (Select PatientID, IdentityValue as XXX FROM PatientIdents WHERE IdentityType like 'XXX') XXX ON XXX.PatientId=Patients.Id
                INNER JOIN (Select PatientID, IdentityValue as FNR FROM PatientIdents WHERE IdentityType like 'FNR') FNR ON FNR.PatientId=Patients.Id
                 INNER JOIN PrescriptionVersions ON PrescriptionVersions.PrescriptionId=Prescriptions.Id 
                 INNER JOIN Users ON Users.Id=Prescriptions.RequestedBy
                 INNER JOIN PrescriptionSortedStrength ON PrescriptionSortedStrength.PrescriptionVersionsId=PrescriptionVersions.Id
                 INNER JOIN Documents ON Documents.Id = PrescriptionVersions.M1DocumentId AND Documents.Type = 'M1' " + strWhere + @" AND Prescriptions.IsDeleted is null AND prescriptionversions.IsActive = 1 
                AND PrescriptionVersions.PrescriptionType not like 'iRp' and not Prescriptions.LastVibItemId is NULL
                ORDER BY XXX.PatientId, PrescriptionVersions.CreateTime";
				return strSQL2;
			}
		}

		/// <summary>
		/// Reads the first value of column a from table testg on a local database and passes it
		/// through DecompressData.
		/// </summary>
		public static void Doooo()
		{
			SqlConnection conn = new SqlConnection("Data Source=(local);Initial Catalog=R4_40000;Integrated Security=SSPI");
			conn.Open();
			SqlCommand command = new SqlCommand("SELECT top 1 a FROM testg", conn);
			byte[] value = (byte[])command.ExecuteScalar();
			conn.Close();
			DecompressData(value);
		}

		/// <summary>
		/// Decodes a block whose first four bytes hold the uncompressed length as an Int32 in
		/// machine byte order and whose remaining bytes are a gzip stream. Decompressed bytes fill
		/// a buffer of that length, which is then decoded as UTF-8. For example, a prefix of 1200
		/// gives a 1200-byte buffer. Input shorter than four bytes makes BitConverter throw.
		/// </summary>
		public static string DecompressData(byte[] data)
		{
			Encoding encoding = Encoding.UTF8;
			using (System.IO.MemoryStream stream = new System.IO.MemoryStream())
			{
				int length = BitConverter.ToInt32(data, 0);
				// The prefix is left out and the stream rewound, so GZipStream starts at the first
				// compressed byte.
				stream.Write(data, 4, data.Length - 4);
				byte[] buffer = new byte[length];
				stream.Position = 0;
				using (GZipStream gzip = new GZipStream(stream, CompressionMode.Decompress))
				{
					// A single Read may return fewer bytes than requested, so reading repeats
					// until the buffer is full or the stream ends.
					int offset = 0, read;
					while (offset < buffer.Length && (read = gzip.Read(buffer, offset, buffer.Length - offset)) > 0) offset += read;
				}
				return encoding.GetString(buffer);
			}
		}

        /// <summary>
        /// Appends a row to returnTable for each query row whose prescription XML is readable,
        /// carries an ATC code and has dates accepted by ValidSQLDateTime, then returns the same
        /// table. returnTable must already contain every column written below, and strSQL must come
        /// from GetQuery because the reader columns are taken by its names. Both reads share one
        /// connection.
        /// </summary>
        public static DataTable GetFMdata(DataTable returnTable, string strSQL)
        {
			// Maps a Varenr to "NavnFormStyrke#Pakningsstr EnhetPakning", built from the latest
			// package records, so matching prescriptions can take their name and package size from
			// these records.
			Dictionary<string, string> PkIDson = new Dictionary<string,string>();
			SqlConnection ConnForFM = new SqlConnection(GetFMConnectionString());
			try
			{
				ConnForFM.Open();

				string strSQLnorpkids = "SELECT [Xml] FROM [dbo].[FestRecords] where [TYPE] like 'OppfLegemiddelpakning' and IsLatest = 1"; 
				SqlCommand fmnorpkidssqlCmd = new SqlCommand(strSQLnorpkids, ConnForFM);
				// This reader is disposed before the main query starts, since a connection
				// normally allows only one open reader at a time.
				using (SqlDataReader fmnorpkrdr = fmnorpkidssqlCmd.ExecuteReader())
				{
					while (fmnorpkrdr.Read())
					{
						XmlDocument xd = new XmlDocument();
						String XMLString = "";
						XMLString = fmnorpkrdr[0].ToString();
						xd.LoadXml(XMLString);

						XmlElement lpak = xd.ChildNodes[0]["Legemiddelpakning"];
						string varenr = "";
						string pkstr = "";
						string enhfs = "";
						string styrke = "";
						string navnfs = "";
						// Only records that have both Legemiddelpakning and Pakningsinfo enter the
						// map. A Pakningsinfo without Pakningsstr or EnhetPakning, or a repeated
						// Varenr in Add, throws and ends the whole method.
						if (lpak != null)
						{
							varenr = lpak["Varenr"].InnerText;
							styrke = lpak["NavnFormStyrke"].InnerText;                            
							lpak = xd.ChildNodes[0]["Legemiddelpakning"]["Pakningsinfo"];
							if (lpak != null)
							{
								pkstr = lpak["Pakningsstr"].InnerText;
								enhfs = lpak["EnhetPakning"].Attributes["V"].Value;
								// For example NavnFormStyrke "N", Pakningsstr "20" and
								// EnhetPakning V "X" give "N#20 X".
								navnfs = styrke + "#" + pkstr + " " + enhfs;
								PkIDson.Add(varenr, navnfs);
							}
						}
					}

				}
				SqlCommand fmsqlCmd = new SqlCommand(strSQL, ConnForFM);
				
				//Define variables for frequently used values
				string PatientID = "";
				string CareProviderID = "";
				DateTime xDate = new DateTime(1900,1,1);
				DateTime StopDate = new DateTime(1900, 1, 1);
				string MedText = "";
				string MedNameShort = "";
				string Strength = "";
				string StrengthRave = "";
				string StrengthVialDir = "";
				string PkStr = "";
				int PkNum = 1;
				int REIT = 1;
				string RefCode = "";
				string DSSN = "";
				int ContactID = 0;
				string ATCCode = "";
				string ATCCode2 = "";
				string PkId = "";
				long PkIdLong = 0;
				fmsqlCmd.CommandTimeout = 3600;
				bool useMerkeNavn = false;
				bool isFastlege = false;
				string FNR = "";
				string Gender = "";
				using (SqlDataReader rdr = fmsqlCmd.ExecuteReader())
				{
					while (rdr.Read())
					{
						// Every per-row value is reset here, so nothing carries over from the
						// previous row, including a row that ended at continue.
						PkNum = 1;
						REIT = 1;
						PatientID = "";
						CareProviderID = "";
						xDate = new DateTime(1900, 1, 1);
						StopDate = new DateTime(1900, 1, 1);
						MedText = "";
						MedNameShort = "";
						Strength = "";
						StrengthRave = "";
						StrengthVialDir = "";
						PkStr = "";
						RefCode = "";
						DSSN = "";
						ContactID = 1;
						ATCCode = "";
						ATCCode2 = "";
						PkId = "";
						PkIdLong = 0;
						FNR = "";
						Gender = "";
						
						if (rdr["XXX"] != System.DBNull.Value) PatientID = rdr["XXX"].ToString().StripNewlinesAndApostrophes();
						if (rdr["FNR"] != System.DBNull.Value) FNR = rdr["FNR"].ToString().StripNewlinesAndApostrophes();
						// An 11-character FNR is reduced to a gender and a birth year. An odd
						// digit at index 8 gives M and an even one gives F. FNR is then replaced
						// by 01, 01, a four-digit year and five zeros. For example 12037512345 has
						// '3' at index 8 and '1' at index 6, giving Gender M and FNR
						// 0101197500000. Values of any other length are kept as they are, and
						// Gender stays empty.
						if (FNR.Length == 11)
						{
							if (FNR.Substring(8, 1) == "1" | FNR.Substring(8, 1) == "3" | FNR.Substring(8, 1) == "5" | FNR.Substring(8, 1) == "7" | FNR.Substring(8, 1) == "9")
							{
								Gender = "M";
							}
							else
							{
								Gender = "F";
							}
							// Index-6 digits 5 to 9 choose 20xx, except a 9 with a year of 40 or
							// above, which stays 19xx. So digit 7 with year 05 gives 2005, and
							// digit 9 with year 45 gives 1945.
							if ((FNR.Substring(6, 1) == "5" | FNR.Substring(6, 1) == "6" | FNR.Substring(6, 1) == "7" | FNR.Substring(6, 1) == "8" | FNR.Substring(6, 1) == "9") && !(FNR.Substring(6, 1) == "9" && string.CompareOrdinal(FNR.Substring(4, 2), "40") >= 0))
							{
								FNR = "010120" + FNR.Substring(4, 2) + "00000";
							}
							else
							{
								FNR = "010119" + FNR.Substring(4, 2) + "00000";
							}
						}
						if (rdr["UserName"] != System.DBNull.Value) CareProviderID = rdr["UserName"].ToString().StripNewlinesAndApostrophes();
						if (rdr["CreateTime"] != System.DBNull.Value) xDate = Convert.ToDateTime(rdr["CreateTime"]);
						// The time of day is dropped so that only the date remains; a null
						// CreateTime leaves 1 January 1900.
						xDate = new DateTime(xDate.Year, xDate.Month, xDate.Day);

						XmlDocument xd = new XmlDocument();
						string XMLString = "";

						// Text is used when Compression is null or 0 and XMLData is non-empty. The
						// gzip block is decoded when Compression is 1. Any other row is skipped
						// and adds nothing.
						if ((rdr["Compression"] == System.DBNull.Value || rdr["Compression"].ToString() == "0") && rdr["XMLData"] != DBNull.Value && rdr["XMLData"].ToString().Length > 0)
							XMLString = rdr["XMLData"].ToString();
						else if (rdr["Compression"] != DBNull.Value && rdr["Compression"].ToString() == "1")
						{
							byte[] rowdataInByteArr = (byte[])rdr["XMLDataCompressed"];
							XMLString = DecompressData(rowdataInByteArr);
						}
						else
							continue;

						xd.LoadXml(XMLString);
						// These are the unprefixed element names. The fallback below swaps in the
						// prefixed forms, because XmlElement's string indexer matches an element's
						// qualified name, prefix included.
						string F = "Forskrivning";
						string LPF = "Legemiddelpakning";
						string B = "Bruk";
						string A = "Antall";
						string Z = "Varenr";
						string Reit = "Reiterasjon";
						string T = "Atc";
						string Nav = "NavnFormStyrke";
						
						// Tries the unprefixed layout first. If its last element is missing, it
						// tries the layout whose elements carry m1: and fs: prefixes.
						XmlElement forspayment = xd.ChildNodes[0]["Document"]["RefDoc"]["Content"]["Resept"]["ReseptDokLegemiddel"];
						if (forspayment == null)
						{
							forspayment = xd.ChildNodes[0]["Document"]["RefDoc"]["Content"]["Resept"]["m1:ReseptDokLegemiddel"];
							F = "fs:Forskrivning";
							LPF = "fs:Legemiddelpakning";
							B = "fs:Bruk";
							A = "m1:Antall";
							Z = "fs:Varenr";
							Reit = "m1:Reiterasjon";
							T = "fs:Atc";
							Nav = "fs:NavnFormStyrke";
						}

						// The package element is searched in three places: Legemiddelpakning under
						// the current name, then LegemiddelMerkevare, then an unprefixed
						// Legemiddelpakning. LPF keeps the last name tried, and the later Varenr
						// and NavnFormStyrke lookups use it. PkStr becomes size plus unit, for
						// example "20 X".
						if (forspayment.HasChildNodes)
						{
							if (forspayment[F] != null)
							{
								if (forspayment[F][LPF] != null)
								{
									if (forspayment[F][LPF][T] != null) ATCCode = forspayment[F][LPF][T].Attributes["V"].Value;
									if (forspayment[F][LPF]["PakningsinfoResept"] != null)
									{
										if (forspayment[F][LPF]["PakningsinfoResept"]["Pakningsstr"] != null) PkStr = forspayment[F][LPF]["PakningsinfoResept"]["Pakningsstr"].InnerText;
										if (forspayment[F][LPF]["PakningsinfoResept"]["EnhetPakning"] != null)
										{
											StrengthVialDir = forspayment[F][LPF]["PakningsinfoResept"]["EnhetPakning"].Attributes["V"].Value;
											PkStr = PkStr + " " + StrengthVialDir;
										}
									}
								}
								else
								{
									LPF = "LegemiddelMerkevare";
									if (forspayment[F][LPF] != null)
									{
										if (forspayment[F][LPF][T] != null) ATCCode = forspayment[F][LPF][T].Attributes["V"].Value; 
										if (forspayment[F][LPF]["PakningsinfoResept"] != null)
										{
											if (forspayment[F][LPF]["PakningsinfoResept"]["Pakningsstr"] != null) PkStr = forspayment[F][LPF]["PakningsinfoResept"]["Pakningsstr"].InnerText;
											if (forspayment[F][LPF]["PakningsinfoResept"]["EnhetPakning"] != null)
											{
												StrengthVialDir = forspayment[F][LPF]["PakningsinfoResept"]["EnhetPakning"].Attributes["V"].Value;
												PkStr = PkStr + " " + StrengthVialDir;
											}
										}
									}
									else
									{
										LPF = "Legemiddelpakning";
										if (forspayment[F][LPF] != null)
										{
											if (forspayment[F][LPF]["Atc"] != null) ATCCode = forspayment[F][LPF]["Atc"].Attributes["V"].Value;
											if (forspayment[F][LPF]["PakningsinfoResept"] != null)
											{
												if (forspayment[F][LPF]["PakningsinfoResept"]["Pakningsstr"] != null) PkStr = forspayment[F][LPF]["PakningsinfoResept"]["Pakningsstr"].InnerText;
												if (forspayment[F][LPF]["PakningsinfoResept"]["EnhetPakning"] != null)
												{
													StrengthVialDir = forspayment[F][LPF]["PakningsinfoResept"]["EnhetPakning"].Attributes["V"].Value;
													PkStr = PkStr + " " + StrengthVialDir;
												}
											}
										}
									}
								}
							}
						}
						// A version without an ATC code produces no row; it only sets isFastlege.
						if (ATCCode == "")
						{
							if (!isFastlege)
							{
								isFastlege = true;
							}
						}
						else
						{
							string VenrNR = "";
							if (forspayment[F][LPF][Z] != null)
							{
								VenrNR = forspayment[F][LPF][Z].InnerText;
							}
							else
							{
								if (forspayment[F][LPF]["Varenr"] != null)
								{
									VenrNR = forspayment[F][LPF]["Varenr"].InnerText;
								}
							}
							bool isTranserable = false;
							bool isCorrectTag = false;
							if (forspayment.HasChildNodes)
							{
								if (forspayment[F] != null)
								{
									if (forspayment[F][B] != null)
									{
										// Standing is true only when Bruk's V attribute is exactly
										// "1". Without a Bruk element it stays false and
										// useMerkeNavn is set.
										isTranserable = forspayment[F][B].Attributes["V"].Value == "1";
										isCorrectTag = true;
									}
									
								}
							}
							if (!isCorrectTag)
							{
								if (!useMerkeNavn)
								{
									useMerkeNavn = true;
								}
							}
							// StrengthRave briefly holds the Antall text, which is used below for
							// PkNum, before it is reused for the strength unit. REIT is
							// Reiterasjon plus one, so 2 gives 3. A non-integer Reiterasjon makes
							// Parse throw and ends the method.
							StrengthRave = forspayment[A].InnerText;
							REIT = Int32.Parse(forspayment[Reit].InnerText)+1;
							if (forspayment[F][LPF][Nav] != null)
							{
								MedText = forspayment[F][LPF][Nav].InnerText;
							}
							else
							{
								if (forspayment[F][LPF]["NavnFormStyrke"] != null)
								{
									MedText = forspayment[F][LPF]["NavnFormStyrke"].InnerText;
								}
							}
							if (MedText.Length > 100)
								MedText = MedText.Remove(100);
							try
							{
								// With a one-word MedText the index 1 throws, and the catch falls
								// back to the first word alone.
								MedNameShort = MedText.Split(' ')[0] + " " + MedText.Split(' ')[1];
							}
							catch
							{
								MedNameShort = MedText.Split(' ')[0];
							}
							
							if (MedNameShort.Length > 30)
								MedNameShort = MedNameShort.Remove(30);
							if (isTranserable) StopDate = new DateTime(1900, 1, 1);
							// StopDate stays 1 January 1900 unless the version was recalled.
							// Seponering takes RecalledRfDate, while Forny prefers
							// ReplacedByNewHeadDate and falls back to RecalledRfDate. The chosen
							// date is then cut to its day.
							if (rdr["RecalledRfComment"] != System.DBNull.Value)
							{
								string RecalledRfComment = rdr["RecalledRfComment"].ToString();

								if (RecalledRfComment == "Seponering")
									StopDate = (DateTime)rdr["RecalledRfDate"];
								else if (RecalledRfComment == "Forny" && rdr["ReplacedByNewHeadDate"] != DBNull.Value)
									StopDate = (DateTime)rdr["ReplacedByNewHeadDate"];
								else if (RecalledRfComment == "Forny" && rdr["RecalledRfDate"] != DBNull.Value)
									StopDate = (DateTime)rdr["RecalledRfDate"];

								StopDate = new DateTime(StopDate.Year, StopDate.Month, StopDate.Day);
							}
							if (rdr["medicationID"] != DBNull.Value)
							{
								PkId = rdr["medicationID"].ToString();
							}
							if(StringManipulation.IsNumeric(VenrNR))
							{
								PkIdLong = long.Parse(VenrNR);
							}
							try
							{
								// PkNum is the Antall count, with 1 used when it is not an integer
								// or is 0. For example "3" gives 3 and "2.5" gives 1.
								if (!Int32.TryParse(StrengthRave, out PkNum))
									PkNum = 1;
								if (PkNum == 0)
									PkNum = 1;
							}
							catch (Exception)
							{
							}
							// With both value and unit present, Strength becomes the value
							// followed by the unit, for example "500" and "mg" give "500mg", cut
							// to 20 characters.
							if (rdr["StrengthValue"] != DBNull.Value) 
								Strength = rdr["StrengthValue"].ToString().Trim().StripNewlinesAndApostrophes();//value
							StrengthRave = Strength;
							if (rdr["StrengthUnit"] != DBNull.Value)
								StrengthRave = rdr["StrengthUnit"].ToString().StripNewlinesAndApostrophes();//unit
							Strength += StrengthRave;
							if (Strength.Length > 20)
								Strength = Strength.Substring(0, 20);
							if (StrengthRave.Length > 20)
								StrengthRave = StrengthRave.Substring(0, 20);
							if (PkNum == 0)
								PkNum = 1;

							if (rdr["Dssn"] != DBNull.Value)
								DSSN = rdr["Dssn"].ToString().Trim().StripNewlinesAndApostrophes();
							if (DSSN.Length > 20)
								DSSN = DSSN.Substring(0, 20);

							if (RaltaZa.Functions.Utilities.StringManipulation.ValidSQLDateTime(xDate) && RaltaZa.Functions.Utilities.StringManipulation.ValidSQLDateTime(StopDate))
							{
								string PkIdNav = "";
								string Navn = "";
								// When MedicationId matches a Varenr in the package map, the text
								// before '#' replaces MedText and the text after it replaces
								// PkStr, each only when non-empty. For example "N#20 X" gives
								// MedText N and PkSize "20 X".
								if (PkIDson.ContainsKey(PkId)) //replace Noregs NPL lenker
								{
									string strnavnpk = PkIDson[PkId];
									Navn = strnavnpk.Split('#')[0];
									PkIdNav = strnavnpk.Split('#')[1];
									if (Navn != "") MedText = Navn;
									if (PkIdNav != "") PkStr = PkIdNav;
								}
								DataRow newRowForPrescriptions = returnTable.NewRow();
								newRowForPrescriptions["PatientID"] = PatientID;
								newRowForPrescriptions["xDate"] = xDate;
								newRowForPrescriptions["CareProviderID"] = CareProviderID;
								newRowForPrescriptions["Signature"] = CareProviderID;
								newRowForPrescriptions["ATC"] = ATCCode;
								newRowForPrescriptions["PkID"] = PkId;
								// Stores the Reiterasjon value itself; anything below 1 is written
								// as 0.
								newRowForPrescriptions["REIT"] = (REIT - 1);
                                if (REIT - 1 < 1) newRowForPrescriptions["REIT"] = 0;
								if (MedText.Length > 30) MedText = MedText.Substring(0, 30);
								newRowForPrescriptions["MedText"] = MedText;
								newRowForPrescriptions["MedType"] = "";
								newRowForPrescriptions["Strength"] = Strength;
								newRowForPrescriptions["PkSize"] = PkStr;
								newRowForPrescriptions["PkNum"] = PkNum;
								newRowForPrescriptions["RefCode"] = RefCode;
								newRowForPrescriptions["DSSN"] = DSSN;
								newRowForPrescriptions["ContactID"] = -1;
								newRowForPrescriptions["Standing"] = isTranserable.ToString();
								newRowForPrescriptions["FNR"] = FNR;
								newRowForPrescriptions["Gender"] = Gender;
								returnTable.Rows.Add(newRowForPrescriptions);
							}
						}
					}
				}
				
			}
			catch (Exception)
			{
				// Rethrows with the original stack trace kept.
				throw;
			}

            return returnTable;
        }

		/// <summary>
		/// Returns the first column of the first row as an int. It returns -1 when opening,
		/// executing or the int cast fails, for example when the result is null or is not an int.
		/// GetQuery relies on this -1 to treat a failed column probe as a missing column. The
		/// connection is closed and disposed in every case.
		/// </summary>
		public static int ExecuteSQL(string SQLQuery, string raveConnectionString)
		{
			SqlConnection conn = new SqlConnection(raveConnectionString);
			SqlCommand cmd = new SqlCommand(SQLQuery, conn);
			int iValue = -1;
			try
			{
                cmd.CommandTimeout = 10800;
				conn.Open();
				iValue = (int)cmd.ExecuteScalar();
			}
			catch (Exception)
			{
			}
			finally
			{

				conn.Close();

				conn.Dispose();
			}
			return iValue;
		}

        /// <summary>
        /// Returns whether float.TryParse accepts s under the current culture, so "-4" and "1e3"
        /// give true while null or an empty string give false.
        /// </summary>
        public static bool IsNumeric(string s)
        {
            float output;
            return float.TryParse(s, out output);
        }

    }
}
