/*
 * Static helpers with no shared state that clean free text (tags, RTF, newlines, apostrophes,
 * separators in codes) and test whether values parse as numbers or dates or fit SQL Server's
 * datetime range. They also translate between the two columns of a lookup DataTable, count
 * weekdays between dates, and map medication names to ATC codes. ConvertRTFToPlaintext passes its
 * result through StripNewlinesAndApostrophes. Each ATC lookup depends on a builder:
 * GetATCcodeFromMedicationName scans the array from BuildATCodeArray, and GetATCcodeFromFEST reads
 * the dictionary that BuildATCdictionary loads from a tab-separated file beside the assembly.
 * Callers build each collection once and pass it into every lookup.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Data.SqlTypes;
using System.Data;
using System.IO;
using System.Reflection;

namespace RaltaZa.Functions.Utilities
{
    public static class StringManipulation
    {
        /// <summary>
        /// Maps a value in column 0 of Inits to the column 1 value of the first matching row. The
        /// input may carry a "CareProviderID = '...'" fragment, and that prefix and all apostrophes
        /// are removed before comparing, so "CareProviderID = '42'" is matched as "42" against each
        /// trimmed column 0 value. Column 1 is returned untrimmed. When no row matches, the
        /// original, unstripped operatorID is returned rather than the cleaned one. A null
        /// operatorID throws before the loop.
        /// </summary>
        public static string OperatorIDtoInit(string operatorID, DataTable Inits)
        {
            string tmpID = operatorID.ToString().Replace("CareProviderID = ", "").Replace("'", "");
            foreach (DataRow row in Inits.Rows)
            {
                if (row[0].ToString().Trim() == tmpID)
                    return row[1].ToString();
            }
            return operatorID;
        }

        /// <summary>
        /// Works in the opposite direction from OperatorIDtoInit over the same table layout. It
        /// returns column 0, as stored, of the first row whose trimmed column 1 equals DocSign
        /// exactly. DocSign itself is neither trimmed nor case-folded, so " AB" or "ab" will not
        /// match a row holding "AB". A miss returns an empty string, not the input.
        /// </summary>
        public static string InitToOperatorID(string DocSign, DataTable Inits)
        {
            foreach (DataRow row in Inits.Rows)
            {
                if (row[1].ToString().Trim() == DocSign)
                    return row[0].ToString();
            }
            return "";
        }

        /// <summary>
        /// Removes every span from a '&lt;' to the nearest following '&gt;', including spans that
        /// cross line breaks, so "&lt;b&gt;Hi&lt;/b&gt;" becomes "Hi". The lazy quantifier stops at
        /// the first '&gt;', which keeps the text between two tags. Plain text such as "a &lt; b
        /// &gt; c" also loses " b " with its brackets, leaving "a  c".
        /// </summary>
        public static string StripTags(string text)
        {
            return Regex.Replace(text, @"<(.|\n)*?>", string.Empty);
        }

        /// <summary>
        /// The explicit conversion to SqlDateTime throws when the value lies outside the range SQL
        /// Server's datetime type can hold, so success of the cast is the test. DateTime.MinValue,
        /// for instance, returns false. The converted value itself is not used.
        /// </summary>
        public static bool ValidSQLDateTime(DateTime date)
        {
            try
            {
                SqlDateTime validDate = (SqlDateTime)date;
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Converts the value to a string and parses it as a double with NumberStyles.Any and the
        /// current culture. Currency symbols, thousands separators, exponents, parentheses and
        /// surrounding whitespace are therefore accepted, and whether "12,5" passes depends on the
        /// machine's culture. A null value becomes an empty string and returns false.
        /// </summary>
        public static bool IsNumeric(object ValueToCheck)
        {
            double OutValue = 0;
            string InValue = System.Convert.ToString(ValueToCheck);
            bool IsValid = double.TryParse(InValue, System.Globalization.NumberStyles.Any, null, out OutValue);
            return IsValid;
        }

        /// <summary>
        /// Replaces NUL characters with spaces before trimming, so NUL padding is trimmed like
        /// space padding. It then deletes every line feed and apostrophe. Example: "It's\n ok\0"
        /// becomes "It's\n ok" after the trim, then "It's ok", then "Its ok". Only "\n" is removed,
        /// so a "\r\n" pair leaves the "\r" in place. A null input throws.
        /// </summary>
        public static string StripNewlinesAndApostrophes(string text)
        {
            StringBuilder OutText = new StringBuilder();
            OutText.Append(text.Replace('\0', ' ').Trim());
            OutText.Replace("\n", "");
            OutText.Replace("'", "");
            return OutText.ToString();
        }

        /// <summary>
        /// Returns the first run of two or more digits, the separator and two or more digits, with
        /// spaces removed, or "" when none is found. At most one space is allowed on each side of
        /// the separator. With Separator "/", the text "was 120 / 80 today" yields "120/80", while
        /// "120  / 80" (two spaces) and "9/80" (one digit) find nothing.
        /// </summary>
        public static string strWashBP(string Text, string Separator)
        {
            // The backslash placed before Separator escapes its first character, so a
            // single-character separator such as "." or "/" is matched literally rather than as a
            // regex operator.
            MatchCollection M = Regex.Matches(Text, @"\d{2,}\ ?\"+Separator+" ?\\d{2,}");
            if (M.Count > 0) 
                return M[0].Value.Replace(" ", "");
            else 
                return "";
        }

        /// <summary>
        /// Trims the code and deletes spaces, hyphens, dots and commas, so "J45.9 " and "J45-9"
        /// both become "J459". Letter case is left unchanged, and a null input throws.
        /// </summary>
        public static string WashICD10(string text)
        {
            text = text.Trim();
            text = text.Replace(" ", "").Replace("-", "").Replace(".", "").Replace(",", "");
            return text;
        }

        /// <summary>
        /// Reports whether Convert.ToDateTime accepts the value. Strings are parsed with the
        /// current culture, so the same text can pass on one machine and fail on another. Any
        /// exception, including an invalid cast from a non-date type, yields false. The parsed
        /// value is discarded.
        /// </summary>
        public static bool IsDate(object ObjectToCheck)
        {
            try
            {
                DateTime d = System.Convert.ToDateTime(ObjectToCheck);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Loads the RTF into a temporary WinForms RichTextBox, which the using block disposes. It
        /// reads the control's Text to get the plain content and passes that through
        /// StripNewlinesAndApostrophes. If assigning Rtf throws, for example for text that is not
        /// valid RTF, the exception is swallowed. In that case the raw input is returned, still
        /// containing any markup, newlines and apostrophes.
        /// </summary>
        public static string ConvertRTFToPlaintext(string rtfString)
        {
            // PlainString starts as the input so the catch path has a value to return.
            string PlainString = rtfString;
            try
            {
                using (RichTextBox RTB = new RichTextBox())
                {
                    RTB.Rtf = rtfString;
                    PlainString = StripNewlinesAndApostrophes(RTB.Text);
                }
            }
            catch (Exception)
            {
            }
            return PlainString;
        }

        /// <summary>
        /// Extracts the first number in the text and returns it with a dot as the decimal
        /// separator. It returns "" when no number is found or when the input is null, because the
        /// null throws inside the try and is caught. Commas become dots before matching, so "Temp
        /// 37,5 C" yields "37.5", and "-3.2" stays "-3.2". Only the first match counts: "1,2,3"
        /// becomes "1.2.3" and yields "1.2".
        /// </summary>
        public static string GetRegexValueWithoutLogging(string InString)
        {
            try
            {
                string strValue = Convert.ToString(InString).Replace(",", ".");
                // The first alternative matches digits with an optional single separator followed
                // by more digits. The second matches a separator followed by digits with no
                // integer part, so ".5" is accepted. The optional leading '-' applies to both
                // alternatives, so "-.5" matches whole.
                Regex regexObj = new Regex(@"-?(\d+((\.|\,){0,1}\d+)?|(\.|\,){0,1}\d+)");// Allow for negativ values
                strValue = regexObj.Match(strValue).Value;
                return strValue.Replace(",", ".").Replace(" ", "").TrimEnd('.');
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Counts weekdays (Monday to Friday) from startDate through endDate, both ends included.
        /// It adds the partial first week, the whole Sunday-to-Saturday weeks in between and the
        /// partial last week. Example, Monday to Friday of the same week: weekStart = min(6-1,5) =
        /// 5 and weekEnd = min(5,5) = 5. Both dates then move to Sundays seven days apart in
        /// reverse, so fullWeekCount = -1 and the result is -5 + 5 + 5 = 5.
        /// </summary>
        public static int Weekdays(DateTime startDate, DateTime endDate)
        {
            // Counts weekdays from startDate through the following Saturday as 6 minus the
            // DayOfWeek number (Sunday 0 to Saturday 6). The cap at 5 makes a Sunday start count
            // five rather than six, and a Saturday start gives 0.
            int weekStart = Math.Min(6 - (int)startDate.DayOfWeek, 5);
            // Counts weekdays from the Sunday on or before endDate through endDate as the
            // DayOfWeek number itself. The cap at 5 makes a Saturday end count five.
            int weekEnd = Math.Min((int)endDate.DayOfWeek, 5);

            // Moves startDate to the first Sunday after it and endDate back to the Sunday on or
            // before it, dropping the time of day. Whole days between these Sundays divided by 7
            // then count the weeks not covered by weekStart and weekEnd. Within a single week the
            // difference is -7, and the resulting -5 cancels the days counted twice. Monday to the
            // next Monday gives 0 full weeks, 5 + 1 = 6.
            startDate = startDate.AddDays(6 - (int)startDate.DayOfWeek + 1).Date;
            endDate = endDate.AddDays(-1 * (int)endDate.DayOfWeek).Date;

            int fullWeekCount = (endDate - startDate).Days / 7;

            return (fullWeekCount * 5) + weekStart + weekEnd;
        }

        /// <summary>
        /// Scans an array of "code#name" entries and returns the code of the first entry whose name
        /// equals the input, ignoring case, or "" when none does. The whole string is compared, so
        /// "Ibuprofen 400 mg" finds nothing while "ibuprofen" gives "M01A". A name listed under two
        /// codes returns the earlier one: "Fluoxetin" sits at index 212 with N06AB and at 317 with
        /// N06A, and returns N06AB.
        /// </summary>
        public static string GetATCcodeFromMedicationName(string MedicationName, string[] ATCmed)
        {
            // https://www.whocc.no/atc_ddd_index/
            for (int i = 0; i < ATCmed.Length; i++)
            {
                // With RemoveEmptyEntries, an entry needs text on both sides of '#'. Without a
                // name part there is no MED[1], and the indexing throws IndexOutOfRangeException.
                // A null array slot throws NullReferenceException here.
                string[] MED = ATCmed[i].Split(new string[] { "#" }, StringSplitOptions.RemoveEmptyEntries);
                // ToLower uses the current culture on both sides of the comparison.
                if (MedicationName.ToLower() == MED[1].ToLower())
                {
                    return MED[0];
                }
            }
            return "";
        }

        /// <summary>
        /// Builds the fixed table that GetATCcodeFromMedicationName scans: each string is a code, a
        /// '#', and a medication name. Several spellings of one name appear as separate entries.
        /// Entry order matters because the lookup returns the first match.
        /// </summary>
        public static string[] BuildATCodeArray()
        {
            // The array length must equal the highest index used plus one. Assigning past index
            // 360 without raising the size throws IndexOutOfRangeException, and an unassigned
            // index stays null and makes the lookup throw.
            string[] atcList = new string[361];
            // Codes vary in length, from four characters such as M01A to seven such as N06AA09.
            // The lookup returns the stored code string as it is, without normalizing its length.
            atcList[0] = "J01AA#Doksycyklin";
            atcList[1] = "J01AA#Doxycyklin";
            atcList[2] = "J01AA#Doxylin";
            atcList[3] = "J01AA#Dumoxin";
            atcList[4] = "J01AA#Vibramycin";
            atcList[5] = "J01AA#Lymecyklin";
            atcList[6] = "J01AA#Tetralysal";
            atcList[7] = "J01AA#Oxytetracyklin";
            atcList[8] = "J01AA#Oxytetral";
            atcList[9] = "J01AA#Tetracyklin";
            atcList[10] = "J01CA#ampicillin";
            atcList[11] = "J01CA#Pentrexyl";
            atcList[12] = "J01CA#Pondocillin";
            atcList[13] = "J01CA#Amoxicillin";
            atcList[14] = "J01CA#Amoxillin";
            atcList[15] = "J01CA#Imacillin";
            atcList[16] = "J01CA#Mecillinam";
            atcList[17] = "J01CA#Selexid";
            atcList[18] = "J01CE#penicillin";
            atcList[19] = "J01CE#apocillin";
            atcList[20] = "J01CE#weifapenin";
            atcList[21] = "J01CE#femepen";
            atcList[22] = "J01CF#kloxacillin";
            atcList[23] = "J01CF#Diclocil";
            atcList[24] = "J01CF#cloxacillin";
            atcList[25] = "J01CF#ekvacillin";
            atcList[26] = "J01CR#piperacillin";
            atcList[27] = "J01CR#Tazocin";
            atcList[28] = "J01EE#trimetoprim sulfa";
            atcList[29] = "J01EE#trimetoprim-sulfa";
            atcList[30] = "J01EE#Bactrim";
            atcList[31] = "J01FA#erytromycin";
            atcList[32] = "J01FA#erythromycin";
            atcList[33] = "J01FA#Abboticin";
            atcList[34] = "J01FA#erymax";
            atcList[35] = "J01FA#ery-max";
            atcList[36] = "J01FA#ery max";
            atcList[37] = "J01FA#spiramycin";
            atcList[38] = "J01FA#Rovamycin";
            atcList[39] = "J01FA#klaritromycin";
            atcList[40] = "J01FA#claritromycin";
            atcList[41] = "J01FA#Klacid";
            atcList[42] = "J01FA#Azitromycin";
            atcList[43] = "J01FA#Azitromax";
            atcList[44] = "J01FA#telitromycin";
            atcList[45] = "J01FA#Ketek";
            atcList[46] = "J01FF#Klindamycin";
            atcList[47] = "J01FF#Clindamycin";
            atcList[48] = "J01FF#Dalacin";
            atcList[49] = "J01DB#Cefaleksin";
            atcList[50] = "J01DB#Cefalexin";
            atcList[51] = "J01DB#Keflex";
            atcList[52] = "J01MA#floxacin";
            atcList[53] = "J01MA#floksacin";
            atcList[54] = "J01MA#Tarivid";
            atcList[55] = "J01MA#Ciproxin";
            atcList[56] = "J01XC#fusidinsyre";
            atcList[57] = "J01XC#fucidin";
            atcList[58] = "J01XD#metronidazol";
            atcList[59] = "J01XD#Flagyl";
            atcList[60] = "J01AA#Doksycyclin";
            atcList[61] = "J01AA#Doxycyclin";
            atcList[62] = "N06AA09#Sarotex";
            atcList[63] = "N06AA09#Amitriptyline";
            atcList[64] = "N06AA12#Sinequan";
            atcList[65] = "N06AA12#Doxepin";
            atcList[66] = "N06AA06#Surmontil";
            atcList[67] = "N06AA06#Trimipramin";
            atcList[68] = "R06AB02#Deksklorpheniramin";
            atcList[69] = "R06AB02#Phenamin";
            atcList[70] = "R06AB02#Polaramin";
            atcList[71] = "R06AD02#Prometazin";
            atcList[72] = "R06AD02#Phenergan";
            atcList[73] = "R06AD01#Alimemazin";
            atcList[74] = "R06AD01#Vallergan";
            atcList[75] = "N05BB01#Hydroxyzine";
            atcList[76] = "N05BB01#Atarax";
            atcList[77] = "N05AA01#Klorpromazin";
            atcList[78] = "N05AA01#Largactil";
            atcList[79] = "N05AF03#Klorprotixen";
            atcList[80] = "N05AF03#Truxal";
            atcList[81] = "N05AA02#Levomepromazin";
            atcList[82] = "N05AA02#Nozinan";
            atcList[83] = "N05AB04#Stemetil";
            atcList[84] = "N05AB04#Proklorperazin";
            atcList[85] = "N05CD02#Nitrazepam";
            atcList[86] = "N05CD02#Apodorm";
            atcList[87] = "N05CD02#Mogadon";
            atcList[88] = "N05CD03#Flunitrazepam";
            atcList[89] = "N05CD03#Flunipam";
            atcList[90] = "N05CD03#Rohypnol";
            atcList[91] = "M03BA02#Carisoprodol";
            atcList[92] = "M03BA02#Somadril";
            atcList[93] = "N02AC54#Propoksyfen";
            atcList[94] = "N02AC54#Aporex";
            atcList[95] = "N02AB02#Petidin";
            atcList[96] = "N02AG02#Ketobemidon";
            atcList[97] = "N02AG02#Ketogan";
            atcList[98] = "R03DA04#Teofyllin";
            atcList[99] = "R03DA04#Nuelin";
            atcList[100] = "R03DA04#Theo-Dur";
            atcList[101] = "R03DA04#TheoDur";
            atcList[102] = "C08DA01#Verapamil";
            atcList[103] = "C08DA01#Isoptin";
            atcList[104] = "C08DA01#Veracard";
            atcList[105] = "C08DB01#Diltiazem";
            atcList[106] = "C08DB01#Cardizem";
            atcList[107] = "C07AA05#Propranolol";
            atcList[108] = "C07AA05#Inderal";
            atcList[109] = "C07AA05#Pranolol";
            atcList[110] = "C07AA06#Timolol";
            atcList[111] = "C07AA06#Blocadren";
            atcList[112] = "C07AA07#Sotalol";
            atcList[113] = "C07AA07#Sotacor";
            atcList[114] = "C07AB02#Metoprolol";
            atcList[115] = "C07AB02#Selo-Zok";
            atcList[116] = "C07AB02#Seloken";
            atcList[117] = "C07AB03#Atenolol";
            atcList[118] = "C07AB03#Tenormin";
            atcList[119] = "C07AB03#Uniloc";
            atcList[120] = "C07AB07#Bisoprolol";
            atcList[121] = "C07AB07#Emconcor";
            atcList[122] = "C07AB09#Esmolol";
            atcList[123] = "C07AB09#Brevibloc";
            atcList[124] = "C07AG01#Labetolol";
            atcList[125] = "C07AG01#Trandate";
            atcList[126] = "C07AG02#Karvedilol";
            atcList[127] = "C07AG02#Carvedilol";
            atcList[128] = "C07AG02#Kredex";
            atcList[129] = "C07AG02#Trandate";
            atcList[130] = "C07BB07#Lodoz";
            atcList[131] = "C09AA01#Kaptopril";
            atcList[132] = "C09AA01#Captopril";
            atcList[133] = "C09AA01#Capoten";
            atcList[134] = "C09AA02#Enalapril";
            atcList[135] = "C09AA02#Renitec";
            atcList[136] = "C09AA03#Lisinopril";
            atcList[137] = "C09AA03#Vivatec";
            atcList[138] = "C09AA03#Zestril";
            atcList[139] = "C09AA05#Ramipril";
            atcList[140] = "C09AA05#Triatec";
            atcList[141] = "C09AA10#Trandolapril";
            atcList[142] = "C09AA10#Gopten";
            atcList[143] = "C09BA02#Enalapril comp";
            atcList[144] = "C09BA02#Enalapril/hydro";
            atcList[145] = "C09BA02#Renitec comp";
            atcList[146] = "C09BA02#Lisinopril hydro";
            atcList[147] = "C09BA02#Lisinopril/hydro";
            atcList[148] = "C09BA02#Vivatec comp";
            atcList[149] = "C09BA03#Zestoretic";
            atcList[150] = "C09CA01#Losartan";
            atcList[151] = "C09CA01#Cozaar";
            atcList[152] = "C09CA02#Eprosartan";
            atcList[153] = "C09CA02#Teveten";
            atcList[154] = "C09CA03#Valsartan";
            atcList[155] = "C09CA03#Diovan";
            atcList[156] = "C09CA04#Irbesartan";
            atcList[157] = "C09CA04#Aprovel";
            atcList[158] = "C09CA06#Kandesartan";
            atcList[159] = "C09CA06#Atacand";
            atcList[160] = "C09CA07#Telmisartan";
            atcList[161] = "C09CA07#Micardis";
            atcList[162] = "C09CA08#Olmesartan";
            atcList[163] = "C09CA08#Olmetec";
            atcList[164] = "C09DA01#Cozaar comp";
            atcList[165] = "C09DA02#Teveten comp";
            atcList[166] = "C09DA03#Diovan comp";
            atcList[167] = "C09DA04#CoAprovel";
            atcList[168] = "C09DA06#Atacand plus";
            atcList[169] = "C09DA07#MicardisPlus";
            atcList[170] = "M01A#Indometacin";
            atcList[171] = "M01A#Confortid";
            atcList[172] = "M01A#Indocid";
            atcList[173] = "M01A#Sulindak";
            atcList[174] = "M01A#Clinoril";
            atcList[175] = "M01A#Diklofenak";
            atcList[176] = "M01A#Cataflam";
            atcList[177] = "M01A#Diclofenac";
            atcList[178] = "M01A#Modifenac";
            atcList[179] = "M01A#Otriflu";
            atcList[180] = "M01A#Voltaren";
            atcList[181] = "M01A#Ketorolac";
            atcList[182] = "M01A#Toradol";
            atcList[183] = "M01A#Aceklofenac";
            atcList[184] = "M01A#Barcan";
            atcList[185] = "M01A#Arthrotec";
            atcList[186] = "M01A#Brexidol";
            atcList[187] = "M01A#Felden";
            atcList[188] = "M01A#Pirox";
            atcList[189] = "M01A#Meloxikam";
            atcList[190] = "M01A#Meloxicam";
            atcList[191] = "M01A#Mobic";
            atcList[192] = "M01A#Ibuprofen";
            atcList[193] = "M01A#Brufen";
            atcList[194] = "M01A#Ibumetin";
            atcList[195] = "M01A#Ibuprox";
            atcList[196] = "M01A#Ibux";
            atcList[197] = "M01A#Naproksen";
            atcList[198] = "M01A#Napren";
            atcList[199] = "M01A#Naprosyn";
            atcList[200] = "M01A#Naproxen";
            atcList[201] = "M01A#Ketoprofen";
            atcList[202] = "M01A#Orudis";
            atcList[203] = "M01A#Deksibuprofen";
            atcList[204] = "M01A#Seractiv";
            atcList[205] = "M01A#koksib";
            atcList[206] = "M01A#Celebra";
            atcList[207] = "M01A#Dynastat";
            atcList[208] = "M01A#Arcoxia";
            atcList[209] = "M01A#Nabumeton";
            atcList[210] = "M01A#Relifex";
            atcList[211] = "N06AB#Fluoksetin";
            atcList[212] = "N06AB#Fluoxetin";
            atcList[213] = "N06AB#Fontex";
            atcList[214] = "N06AB#Citalopram";
            atcList[215] = "N06AB#Cipramil";
            atcList[216] = "N06AB#Paroxetin";
            atcList[217] = "N06AB#Seroxat";
            atcList[218] = "N06AB#Sertralin";
            atcList[219] = "N06AB#Zoloft";
            atcList[220] = "N06AB#Fluvoksamin";
            atcList[221] = "N06AB#Fevarin";
            atcList[222] = "N06AB#Escitalopram";
            atcList[223] = "N06AB#ipralex";
            atcList[224] = "C03A#Bendroflumetiazid";
            atcList[225] = "C03A#Centyl";
            atcList[226] = "C03A#Hydroklortiazid";
            atcList[227] = "C03A#Esidrex";
            atcList[228] = "C03C#Furosemid";
            atcList[229] = "C03C#Diural";
            atcList[230] = "C03C#Furix";
            atcList[231] = "C03C#Lasix";
            atcList[232] = "C03C#Burinex";
            atcList[233] = "C03D#Spironolakton";
            atcList[234] = "C03D#Aldacton";
            atcList[235] = "C03D#Spirix";
            atcList[236] = "C03D#Eplerenon";
            atcList[237] = "C03D#Inspra";
            atcList[238] = "C03E#Moduretic";
            atcList[239] = "C03E#Normorix";
            atcList[240] = "B01AA03#Warfarin";
            atcList[241] = "B01AA03#Marevan";
            atcList[242] = "N02AA#Morfin";
            atcList[243] = "N02AA#Dolcontin";
            atcList[244] = "N02AA#Hydromorfon";
            atcList[245] = "N02AA#Palladon";
            atcList[246] = "N02AA#OxyContin";
            atcList[247] = "N02AA#OxyNorm";
            atcList[248] = "N02AA#Kodein";
            atcList[249] = "N02AA#Paralgin forte";
            atcList[250] = "N02AA#Paralgin major";
            atcList[251] = "N02AA#Paralgin minor";
            atcList[252] = "N02AA#Pinex forte";
            atcList[253] = "N02AA#Pinex major";
            atcList[254] = "N02AB#Ketorax";
            atcList[255] = "N02AB#Fentanyl";
            atcList[256] = "N02AB#Actic";
            atcList[257] = "N02AB#Durogesic";
            atcList[258] = "N02AB#Fentanyl";
            atcList[259] = "N02AE#Buprenorfin";
            atcList[260] = "N02AE#Temgesic";
            atcList[261] = "N02AX#Tramadol";
            atcList[262] = "N02AX#Nobligan";
            atcList[263] = "N02AX#Tradolan";
            atcList[264] = "N02AX#Tramagetic";
            atcList[265] = "N05A#Dixyrazin";
            atcList[266] = "N05A#Esucos";
            atcList[267] = "N05A#Flufenazin";
            atcList[268] = "N05A#Siqualon";
            atcList[269] = "N05A#Perfenazin";
            atcList[270] = "N05A#Trilafon";
            atcList[271] = "N05A#Haloperidol";
            atcList[272] = "N05A#Haldol";
            atcList[273] = "N05A#Ziprasidon";
            atcList[274] = "N05A#Zeldox";
            atcList[275] = "N05A#Flupentixol";
            atcList[276] = "N05A#Fluanxol";
            atcList[277] = "N05A#Zuklopentixol";
            atcList[278] = "N05A#Cisordinol";
            atcList[279] = "N05A#Klozapin";
            atcList[280] = "N05A#Leponex";
            atcList[281] = "N05A#Olanzapin";
            atcList[282] = "N05A#Zyprexa";
            atcList[283] = "N05A#Seroquel";
            atcList[284] = "N05A#Amisulprid";
            atcList[285] = "N05A#Solian";
            atcList[286] = "N05A#Litium";
            atcList[287] = "N05A#Lithionit";
            atcList[288] = "N05A#Risperidon";
            atcList[289] = "N05A#Risperdal";
            atcList[290] = "N05A#Aripiprazol";
            atcList[291] = "N05A#Abilify";
            atcList[292] = "N05B#Diazepam";
            atcList[293] = "N05B#Stesolid";
            atcList[294] = "N05B#Valium";
            atcList[295] = "N05B#Vival";
            atcList[296] = "N05B#Oxazepam";
            atcList[297] = "N05B#Alopam";
            atcList[298] = "N05B#Sobril";
            atcList[299] = "N05B#Alprazolam";
            atcList[300] = "N05B#Xanor";
            atcList[301] = "N05B#Buspiron";
            atcList[302] = "N05B#Buspar";
            atcList[303] = "N05C#Midazolam";
            atcList[304] = "N05C#Dormicum";
            atcList[305] = "N05C#Midazolam";
            atcList[306] = "N05C#Zopiklon";
            atcList[307] = "N05C#Imovane";
            atcList[308] = "N05C#Zolpidem";
            atcList[309] = "N05C#Stilnoct";
            atcList[310] = "N05C#Klometiazol";
            atcList[311] = "N05C#Heminevrin";
            atcList[312] = "N06A#Klomipramin";
            atcList[313] = "N06A#nafranil";
            atcList[314] = "N06A#Nortriptyline";
            atcList[315] = "N06A#Noritren";
            atcList[316] = "N06A#Fluoksetin";
            atcList[317] = "N06A#Fluoxetin";
            atcList[318] = "N06A#Fontex";
            atcList[319] = "N06A#Citalopram";
            atcList[320] = "N06A#Cipramil";
            atcList[321] = "N06A#Paroxetin";
            atcList[322] = "N06A#Seroxat";
            atcList[323] = "N06A#Sertralin";
            atcList[324] = "N06A#Zoloft";
            atcList[325] = "N06A#Fluvoksamin";
            atcList[326] = "N06A#Fevarin";
            atcList[327] = "N06A#Escitalopram";
            atcList[328] = "N06A#Cipralex";
            atcList[329] = "N06A#Moklobemid";
            atcList[330] = "N06A#Moclobemid";
            atcList[331] = "N06A#Aurorix";
            atcList[332] = "N06A#Mianserin";
            atcList[333] = "N06A#Tolvon";
            atcList[334] = "N06A#Mirtazapin";
            atcList[335] = "N06A#Remeron";
            atcList[336] = "N06A#Venlafaxin";
            atcList[337] = "N06A#Efexor";
            atcList[338] = "N06A#Reboxetin";
            atcList[339] = "N06A#Edronax";
            atcList[340] = "N06A#Duloxetin";
            atcList[341] = "N06A#Cymbalta";
            atcList[342] = "N06A#Yentreve";
            atcList[343] = "A01AA01#Duraphat";
            atcList[344] = "A01AA01#Durafat";
            atcList[345] = "N06BA01#Amfetamin";
            atcList[346] = "N06BA02#Deksamfetamin";
            atcList[347] = "N06BA02#Attentin";
            atcList[348] = "N06BA04#Metylfenidat";
            atcList[349] = "N06BA04#Concerta";
            atcList[350] = "N06BA04#Equasym";
            atcList[351] = "N06BA04#Medikinet";
            atcList[352] = "N06BA04#Methylphenidate";
            atcList[353] = "N06BA04#Ritalin";
            atcList[354] = "N06BA07#Modafinil";
            atcList[355] = "N06BA07#Modiodal";
            atcList[356] = "N06BA09#Atomoksetin";
            atcList[357] = "N06BA09#Strattera";
            atcList[358] = "N06BA12#Lisdeksamfetamin";
            atcList[359] = "N06BA01#Racemisk amfetamin";
            atcList[360] = "N06BA01#Amfetamin";

            return atcList;
        }

        /// <summary>
        /// Returns the code stored under the exact medication name, or "" when the name is absent.
        /// With a dictionary from BuildATCdictionary the default, case-sensitive ordinal comparison
        /// applies. Unlike GetATCcodeFromMedicationName, "ibuprofen" and "Ibuprofen" are therefore
        /// different keys. A null name makes ContainsKey throw ArgumentNullException.
        /// </summary>
        public static string GetATCcodeFromFEST(string MedicationName, Dictionary<string, string> dictATC)
        {
            if (dictATC.ContainsKey(MedicationName))
            {
                string ATC = dictATC[MedicationName];
                return ATC;
            }
            else
                return "";
        }

        /// <summary>
        /// Reads FestATC.csv from the directory holding this assembly and returns a map from name
        /// to code. Each line is split on tabs with empty fields dropped; the second remaining
        /// field becomes the key and the first its value, so "C09AA02\tRenitec" maps "Renitec" to
        /// "C09AA02". Because empty fields are dropped, a line with a blank first column uses its
        /// third column as the key. A missing file throws from the StreamReader constructor to the
        /// caller.
        /// </summary>
        public static Dictionary<string, string> BuildATCdictionary()
        {
            // Load FEST product list and create Dictionary<string, string>
            Dictionary<string, string> dictATC = new Dictionary<string,string>();
            int count = 0;
            string s = "";

            // CodeBase is a file URI. Taking its Path through UriBuilder and unescaping it turns
            // sequences such as %20 back into spaces. GetDirectoryName then drops the assembly's
            // file name, so the CSV is looked for beside the assembly rather than in the working
            // directory.
            string codeBase = Assembly.GetExecutingAssembly().CodeBase;
            UriBuilder uri = new UriBuilder(codeBase);
            string path = Uri.UnescapeDataString(uri.Path);
            path = Path.GetDirectoryName(path);
            
            StreamReader sr = new StreamReader(path + "\\\\FestATC.csv");
            // ReadLine returns null only at the end of the stream. Blank lines therefore still
            // enter the loop and are skipped by the length check.
            while ((s = sr.ReadLine()) != null)
            {
                string[] Med = s.Split(new string[] {"\t"}, StringSplitOptions.RemoveEmptyEntries);
                // Lines with fewer than two non-empty fields are skipped, and fields beyond the
                // second are ignored. The ContainsKey check keeps the first line for a repeated
                // name and stops Add from throwing ArgumentException.
                if (Med.Length > 1 && !(dictATC.ContainsKey(Med[1])))
                    dictATC.Add(Med[1], Med[0]);
                count++;
            }
            sr.Close();
            return dictATC;
        }
    }
}
