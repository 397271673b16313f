// Part of the OLE DB stand-in (also used by the DAO stand-in): opens SQLite files and translates the SQL
// dialects the suite's live queries use (SQL Server's, Jet's, FoxPro's) into SQLite's, partly by rewriting
// the text and partly through functions registered with SQLite (GETDATE, NOW, DATEADD, CONVERT, ...).
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DAO")]

namespace System.Data.OleDb
{
    internal static class SqlDialect
    {
        internal enum Kind { Jet, SqlServer, InterBase, FoxPro, Other, Dao }

        static SqlDialect()
        {
            foreach (var t in typeof(SqlDialect).GetNestedTypes(Reflection.BindingFlags.NonPublic))
                if (t.IsSubclassOf(typeof(SqliteFunction))) SqliteFunction.RegisterFunction(t);
        }

        /// <summary>Opens a SQLite file that must exist.</summary>
        internal static SqliteConnection Connect(string file)
        {
            var c = new SqliteConnection("Data Source=" + file + ";FailIfMissing=True;Default Timeout=30");
            c.Open();
            return c;
        }

        /// <summary>A Windows path as a path here: "\" is "/", and each part matched in any case when the exact one is missing.</summary>
        internal static string LocalPath(string path)
        {
            path = (path ?? "").Trim().Trim('"').Replace('\\', '/');
            if (path.Length == 0 || File.Exists(path) || Directory.Exists(path)) return path;
            var parts = path.Split('/');
            var cur = parts[0].Length == 0 ? "/" : (parts[0] == "." || parts[0] == ".." ? parts[0] : ".");
            int start = parts[0].Length == 0 || cur != "." ? 1 : 0;
            for (int i = start; i < parts.Length; i++)
            {
                if (parts[i].Length == 0) continue;
                var next = Path.Combine(cur, parts[i]);
                if (!File.Exists(next) && !Directory.Exists(next) && Directory.Exists(cur))
                {
                    var m = Directory.GetFileSystemEntries(cur).FirstOrDefault(e => string.Equals(Path.GetFileName(e), parts[i], StringComparison.OrdinalIgnoreCase));
                    if (m != null) next = m;
                }
                cur = next;
            }
            return path.StartsWith("./") || path.StartsWith("/") || path.StartsWith("../") || cur.StartsWith("/") ? cur : cur.StartsWith("./") ? cur.Substring(2) : cur;
        }

        internal static DateTime ToDate(object v)
        {
            if (v is DateTime) return (DateTime)v;
            var s = Convert.ToString(v, CultureInfo.InvariantCulture).Trim();
            DateTime d;
            if (DateTime.TryParseExact(s, new[] { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "dd.MM.yyyy", "dd.MM.yyyy HH:mm:ss" },
                CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) return d;
            return DateTime.Parse(s, CultureInfo.CurrentCulture);
        }

        internal static string DateText(DateTime d)
        {
            return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture); // as Mono.Data.Sqlite stores a DateTime
        }

        const char Open = '\u0001', Shut = '\u0002';

        /// <summary>SQL of the given dialect as SQLite SQL; each "?" becomes the name nextParam gives.</summary>
        internal static string Translate(string sql, Kind kind, Func<string> nextParam)
        {
            var lits = new List<string>();
            Func<string, string> keep = lit => { lits.Add(lit); return Open + (lits.Count - 1).ToString() + Shut; };
            var dates = new HashSet<int>(); // the literals read as dates
            Func<DateTime, string> date = d => { dates.Add(lits.Count); return DateText(d); };
            var text = new StringBuilder();
            bool jetLike = kind == Kind.Jet || kind == Kind.FoxPro || kind == Kind.Dao;
            // Jet and SQL Server compare and sort text without regard to case: literals, parameters and sort terms
            // take that collation (not in a table's definition, which the sqlite3 tool then could not read)
            var collate = (kind == Kind.Jet || kind == Kind.Dao || kind == Kind.SqlServer) && !Regex.IsMatch(sql, @"^\s*(CREATE|ALTER)\b", RegexOptions.IgnoreCase) ? " COLLATE OLEDB_NOCASE" : "";
            for (int i = 0; i < sql.Length; i++)
            {
                char ch = sql[i];
                if (ch == '\'' || (ch == '"' && jetLike))
                {
                    var lit = new StringBuilder();
                    int j = i + 1;
                    for (; j < sql.Length; j++)
                    {
                        if (sql[j] == ch) { if (j + 1 < sql.Length && sql[j + 1] == ch) { lit.Append(ch); j++; continue; } break; }
                        lit.Append(sql[j]);
                    }
                    var str = lit.ToString();
                    // a literal that the dialect reads as a date (it fits the pattern and one of the formats) becomes the date text
                    void AsDate(bool reads, string pattern, params string[] formats)
                    {
                        DateTime d;
                        if (reads && Regex.IsMatch(str, pattern) && DateTime.TryParseExact(str, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, out d))
                            str = date(d);
                    }
                    // SQL Server reads 'yyyyMMdd[ HH:mm:ss]' as a date ...
                    AsDate(kind == Kind.SqlServer, @"^\d{8}( \d\d:\d\d(:\d\d)?)?$", "yyyyMMdd", "yyyyMMdd HH:mm", "yyyyMMdd HH:mm:ss");
                    // ... and, with its default (us_english) date order, 'MM/dd/yyyy' too
                    AsDate(kind == Kind.SqlServer, @"^\d{1,2}/\d{1,2}/\d{4}$", "M/d/yyyy");
                    // InterBase reads 'dd.MM.yyyy' as a date
                    AsDate(kind == Kind.InterBase, @"^\d{1,2}\.\d{1,2}\.\d{4}$", "d.M.yyyy");
                    // both read 'yyyy-MM-dd[ HH:mm[:ss]]' as a date as well
                    AsDate(kind == Kind.SqlServer || kind == Kind.InterBase, @"^\d{4}-\d\d-\d\d( \d\d:\d\d(:\d\d)?)?$", "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss");
                    // Jet reads 'yyyy/MM/dd' (001's insert of a form) into a date column as that date
                    AsDate(kind == Kind.Jet, @"^\d{4}/\d{1,2}/\d{1,2}$", "yyyy/M/d");
                    if (kind == Kind.Dao && Regex.IsMatch(text.ToString(), @"\bLIKE\s*$", RegexOptions.IgnoreCase))
                        str = str.Replace('*', '%').Replace('?', '_'); // DAO's Jet wildcards
                    text.Append(keep("'" + str.Replace("'", "''") + "'" + collate));
                    i = j;
                }
                else if (ch == '#' && (kind == Kind.Jet || kind == Kind.Dao) && sql.IndexOf('#', i + 1) > i)
                {
                    int j = sql.IndexOf('#', i + 1);
                    text.Append(keep("'" + date(JetDate(sql.Substring(i + 1, j - i - 1))) + "'"));
                    i = j;
                }
                else if (ch == '{' && kind == Kind.FoxPro && sql.IndexOf('}', i + 1) > i)
                {
                    int j = sql.IndexOf('}', i + 1);
                    text.Append(keep("'" + date(JetDate(sql.Substring(i + 1, j - i - 1).TrimStart('^'))) + "'"));
                    i = j;
                }
                else if (ch == '?')
                    text.Append(nextParam() + collate);
                else if (ch == '[')
                {
                    int j = sql.IndexOf(']', i);
                    if (j < 0) j = sql.Length - 1;
                    text.Append(keep(sql.Substring(i, j - i + 1)));
                    i = j;
                }
                else
                    text.Append(ch);
            }
            var s = text.ToString();
            const RegexOptions I = RegexOptions.IgnoreCase;
            string lit1 = Open + @"\d+" + Shut;
            s = Regex.Replace(s, @"\b(DATEADD|DATEDIFF|DATEPART)\s*\(\s*([A-Za-z]+)\s*,", m => m.Groups[1].Value + "(" + keep("'" + m.Groups[2].Value + "'") + ",", I);
            s = Regex.Replace(s, @"\bCONVERT\s*\(\s*([A-Za-z]+(\s*\(\s*(\d+|max)\s*\))?)\s*,", m => "CONVERT(" + keep("'" + m.Groups[1].Value + "'") + ",", I);
            s = Regex.Replace(s, @"\bISNULL\s*\(", "OLEDB_ISNULL(", I);
            s = Regex.Replace(s, @"\bLEFT\s*\((?!\s*SELECT\b)", "OLEDB_LEFT(", I);
            s = Regex.Replace(s, @"\bRIGHT\s*\((?!\s*SELECT\b)", "OLEDB_RIGHT(", I);
            if (kind == Kind.SqlServer)
            {
                s = Regex.Replace(s, @"\bWITH\s*\(\s*NOLOCK\s*\)", "", I);
                s = Regex.Replace(s, @"\bdbo\.", "", I);
                s = Regex.Replace(s, @"\bSET\s+NOCOUNT\s+(ON|OFF)\s*;?", "", I);
                s = Regex.Replace(s, @"\bN(" + lit1 + ")", "$1");
                s = Regex.Replace(s, "(?<=" + lit1 + @")\s*\+|\+(?=\s*" + lit1 + ")", " ||");
            }
            if (jetLike)
            {
                s = Regex.Replace(s, @"\bDISTINCTROW\b", "DISTINCT", I);
                s = s.Replace("&", "||");
            }
            var alter = kind == Kind.Jet ? Regex.Match(s, @"^\s*ALTER\s+TABLE\s+(\S+)\s+ADD\s+(?:COLUMN\s+)?(.*?)[\s;]*$", I | RegexOptions.Singleline) : Match.Empty;
            if (alter.Success) // Jet adds several columns in one ALTER TABLE t ADD a T, b T; SQLite one a statement
                s = string.Join(" ", Regex.Split(alter.Groups[2].Value, @",(?![^(]*\))").Select(c => "ALTER TABLE " + alter.Groups[1].Value + " ADD COLUMN " + c.Trim() + ";"));
            if (dates.Count > 0) // a column compared with a date compares as a date, however its rows' dates were written
                s = Regex.Replace(s, @"(?<=\b(?:WHERE|AND|OR|ON|HAVING|WHEN|NOT)\s+|\(\s*)((?:\w+|" + lit1 + @")(?:\.(?:\w+|" + lit1 + @"))*)(\s*(?:[<>]=?|<>|=|\bBETWEEN\b)\s*" + Open + @"(\d+)" + Shut + ")",
                    m => dates.Contains(int.Parse(m.Groups[3].Value)) ? "OLEDB_DATE(" + m.Groups[1].Value + ")" + m.Groups[2].Value : m.Value, I);
            s = TopToLimit(s);
            if (collate.Length > 0) s = CollateTerms(s, collate);
            return Regex.Replace(s, Open + @"(\d+)" + Shut, m => lits[int.Parse(m.Groups[1].Value)]);
        }

        /// <summary>SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n at the end of its own (sub)query.</summary>
        static string TopToLimit(string s)
        {
            var top = new Regex(@"\bSELECT(\s+DISTINCT)?\s+TOP\s*\(?\s*(\d+)\s*\)?(\s+PERCENT)?(\s+WITH\s+TIES)?\s", RegexOptions.IgnoreCase);
            Match m;
            while ((m = top.Match(s)).Success)
            {
                int depth = 0, end = s.Length;
                for (int i = m.Index + m.Length; i < s.Length; i++)
                {
                    if (s[i] == '(') depth++;
                    else if (s[i] == ')') { if (depth == 0) { end = i; break; } depth--; }
                    else if (s[i] == ';' && depth == 0) { end = i; break; }
                }
                // TOP n PERCENT gets no LIMIT at all, so the query returns every row rather than
                // SQL Server's n percent of them. WITH TIES is dropped without adding the rows
                // that tie with the last one.
                var limit = m.Groups[3].Success ? "" : " LIMIT " + m.Groups[2].Value;
                s = s.Substring(0, m.Index) + "SELECT" + m.Groups[1].Value + " " + s.Substring(m.Index + m.Length, end - m.Index - m.Length).TrimEnd() + limit + (end < s.Length && s[end] == ')' ? "" : " ") + s.Substring(end);
            }
            return s;
        }

        /// <summary>Each term of ORDER BY and GROUP BY with the given COLLATE, before its ASC or DESC.</summary>
        static string CollateTerms(string s, string collate)
        {
            var by = new Regex(@"\b(ORDER|GROUP)\s+BY\s", RegexOptions.IgnoreCase);
            var stop = new Regex(@"\G\s*(\b(HAVING|ORDER|LIMIT|UNION|EXCEPT|INTERSECT)\b|[);]|$)", RegexOptions.IgnoreCase);
            for (var m = by.Match(s); m.Success; m = by.Match(s, m.Index + m.Length))
                for (int i = m.Index + m.Length, start = i, depth = 0; i <= s.Length; i++)
                {
                    bool end = depth == 0 && stop.Match(s, i).Success;
                    if (end || depth == 0 && s[i] == ',')
                    {
                        var term = Regex.Replace(s.Substring(start, i - start), @"^(.*?)(\s+(ASC|DESC))?\s*$", "$1" + collate + "$2", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                        s = s.Substring(0, start) + term + s.Substring(i);
                        if (end) break;
                        i = start + term.Length;
                        start = i + 1;
                    }
                    else if (s[i] == '(') depth++;
                    else if (s[i] == ')') depth--;
                }
            return s;
        }

        /// <summary>A Jet #date# or FoxPro {date}: m/d/y (US, as Jet reads it), y-m-d, or d.m.y.</summary>
        static DateTime JetDate(string t)
        {
            t = t.Trim();
            DateTime d;
            if (DateTime.TryParse(t, CultureInfo.InvariantCulture, DateTimeStyles.None, out d) && !t.Contains(".")) return d;
            return DateTime.Parse(t, CultureInfo.GetCultureInfo("nb-NO"));
        }

        static string Interval(string p)
        {
            switch (p.Trim('\'').ToLowerInvariant())
            {
                case "yyyy": case "year": case "yy": return "y";
                case "q": case "quarter": case "qq": return "q";
                case "m": case "month": case "mm": return "m";
                case "y": case "dayofyear": case "dy": return "dy";
                case "d": case "day": case "dd": case "w": case "weekday": case "dw": return "d";
                case "ww": case "week": case "wk": return "ww";
                case "h": case "hour": case "hh": return "h";
                case "n": case "minute": case "mi": return "n";
                case "s": case "second": case "ss": return "s";
                default: throw new ArgumentException("Unknown date part " + p);
            }
        }

        static bool Null(object o) { return o == null || o is DBNull; }

        /// <summary>
        /// Gives the local time as text to the whole second, where SQL Server's GETDATE gives a
        /// datetime value that also carries milliseconds.
        /// </summary>
        [SqliteFunction(Name = "GETDATE", Arguments = 0, FuncType = FunctionType.Scalar)]
        class GetDateFn : SqliteFunction { public override object Invoke(object[] a) { return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture); } }

        [SqliteFunction(Name = "NOW", Arguments = 0, FuncType = FunctionType.Scalar)]
        class NowFn : SqliteFunction { public override object Invoke(object[] a) { return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture); } }

        [SqliteFunction(Name = "OLEDB_NOCASE", FuncType = FunctionType.Collation)]
        class NoCaseCollation : SqliteFunction
        {
            static readonly CompareInfo Norwegian = CultureInfo.GetCultureInfo("nb-NO").CompareInfo; // looked up once, not at each comparison of a sort
            public override int Compare(string x, string y) { return Norwegian.Compare(x, y, CompareOptions.IgnoreCase); }
        }

        [SqliteFunction(Name = "OLEDB_DATE", Arguments = 1, FuncType = FunctionType.Scalar)]
        class DateFn : SqliteFunction { public override object Invoke(object[] a) { try { return Null(a[0]) ? a[0] : DateText(ToDate(a[0])); } catch (FormatException) { return a[0]; } } }

        /// <summary>
        /// With one argument this acts as Jet's IsNull but gives 1 or 0, where Jet gives True as
        /// -1. With two arguments it acts as SQL Server's ISNULL, taking the second when the first
        /// is null.
        /// </summary>
        [SqliteFunction(Name = "OLEDB_ISNULL", Arguments = -1, FuncType = FunctionType.Scalar)]
        class IsNullFn : SqliteFunction { public override object Invoke(object[] a) { return a.Length == 1 ? (object)(Null(a[0]) ? 1 : 0) : Null(a[0]) ? a[1] : a[0]; } }

        [SqliteFunction(Name = "NZ", Arguments = -1, FuncType = FunctionType.Scalar)]
        class NzFn : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? (a.Length > 1 ? a[1] : "") : a[0]; } }

        [SqliteFunction(Name = "LEN", Arguments = 1, FuncType = FunctionType.Scalar)]
        class LenFn : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? (object)DBNull.Value : Convert.ToString(a[0], CultureInfo.InvariantCulture).TrimEnd(' ').Length; } }

        [SqliteFunction(Name = "UCASE", Arguments = 1, FuncType = FunctionType.Scalar)]
        class UCaseFn : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? (object)DBNull.Value : Convert.ToString(a[0], CultureInfo.InvariantCulture).ToUpper(); } }

        [SqliteFunction(Name = "LCASE", Arguments = 1, FuncType = FunctionType.Scalar)]
        class LCaseFn : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? (object)DBNull.Value : Convert.ToString(a[0], CultureInfo.InvariantCulture).ToLower(); } }

        [SqliteFunction(Name = "MID", Arguments = -1, FuncType = FunctionType.Scalar)]
        class MidFn : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[0])) return DBNull.Value;
                var s = Convert.ToString(a[0], CultureInfo.InvariantCulture);
                int start = Math.Max(Convert.ToInt32(a[1]) - 1, 0);
                if (start >= s.Length) return "";
                return a.Length > 2 ? s.Substring(start, Math.Min(Convert.ToInt32(a[2]), s.Length - start)) : s.Substring(start);
            }
        }

        [SqliteFunction(Name = "OLEDB_LEFT", Arguments = 2, FuncType = FunctionType.Scalar)]
        class LeftFn : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[0])) return DBNull.Value;
                var s = Convert.ToString(a[0], CultureInfo.InvariantCulture);
                // A negative length gives an empty string here and in OLEDB_RIGHT, where SQL
                // Server's LEFT and RIGHT raise an error. A length past the end gives the whole
                // string, as SQL Server's do.
                return s.Substring(0, Math.Min(Math.Max(Convert.ToInt32(a[1]), 0), s.Length));
            }
        }

        [SqliteFunction(Name = "OLEDB_RIGHT", Arguments = 2, FuncType = FunctionType.Scalar)]
        class RightFn : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[0])) return DBNull.Value;
                var s = Convert.ToString(a[0], CultureInfo.InvariantCulture);
                return s.Substring(s.Length - Math.Min(Math.Max(Convert.ToInt32(a[1]), 0), s.Length));
            }
        }

        [SqliteFunction(Name = "CHARINDEX", Arguments = 2, FuncType = FunctionType.Scalar)]
        class CharIndexFn : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[0]) || Null(a[1])) return DBNull.Value;
                return Convert.ToString(a[1], CultureInfo.InvariantCulture).IndexOf(Convert.ToString(a[0], CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase) + 1;
            }
        }

        [SqliteFunction(Name = "YEAR", Arguments = 1, FuncType = FunctionType.Scalar)]
        class YearFn : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? (object)DBNull.Value : ToDate(a[0]).Year; } }

        [SqliteFunction(Name = "MONTH", Arguments = 1, FuncType = FunctionType.Scalar)]
        class MonthFn : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? (object)DBNull.Value : ToDate(a[0]).Month; } }

        [SqliteFunction(Name = "DAY", Arguments = 1, FuncType = FunctionType.Scalar)]
        class DayFn : SqliteFunction { public override object Invoke(object[] a) { return Null(a[0]) ? (object)DBNull.Value : ToDate(a[0]).Day; } }

        [SqliteFunction(Name = "DATEADD", Arguments = 3, FuncType = FunctionType.Scalar)]
        class DateAddFn : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[1]) || Null(a[2])) return DBNull.Value;
                var d = ToDate(a[2]);
                var n = Convert.ToDouble(a[1], CultureInfo.InvariantCulture);
                switch (Interval(Convert.ToString(a[0])))
                {
                    case "y": d = d.AddYears((int)n); break;
                    case "q": d = d.AddMonths(3 * (int)n); break;
                    case "m": d = d.AddMonths((int)n); break;
                    case "ww": d = d.AddDays(7 * n); break;
                    case "h": d = d.AddHours(n); break;
                    case "n": d = d.AddMinutes(n); break;
                    case "s": d = d.AddSeconds(n); break;
                    default: d = d.AddDays(n); break;
                }
                return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            }
        }

        [SqliteFunction(Name = "DATEDIFF", Arguments = 3, FuncType = FunctionType.Scalar)]
        class DateDiffFn : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[1]) || Null(a[2])) return DBNull.Value;
                DateTime x = ToDate(a[1]), y = ToDate(a[2]);
                // Hours, minutes, seconds and weeks count whole elapsed units, truncated, where
                // SQL Server counts the boundaries crossed: from 10:59 to 11:01 this gives 0 hours
                // and SQL Server gives 1. Years, quarters, months and days count boundaries, as
                // SQL Server does.
                switch (Interval(Convert.ToString(a[0])))
                {
                    case "y": return y.Year - x.Year;
                    case "q": return (y.Year - x.Year) * 4 + (y.Month - 1) / 3 - (x.Month - 1) / 3;
                    case "m": return (y.Year - x.Year) * 12 + y.Month - x.Month;
                    case "ww": return (long)Math.Floor((y.Date - x.Date).TotalDays / 7);
                    case "h": return (long)(y - x).TotalHours;
                    case "n": return (long)(y - x).TotalMinutes;
                    case "s": return (long)(y - x).TotalSeconds;
                    default: return (long)(y.Date - x.Date).TotalDays;
                }
            }
        }

        [SqliteFunction(Name = "DATEPART", Arguments = 2, FuncType = FunctionType.Scalar)]
        class DatePartFn : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[1])) return DBNull.Value;
                var d = ToDate(a[1]);
                // Interval maps weekday (w, dw) and week (ww, wk) to parts this switch has no case
                // for. Both fall to the default and give the day of the month, where SQL Server
                // gives the day of the week and the week of the year.
                switch (Interval(Convert.ToString(a[0])))
                {
                    case "y": return d.Year;
                    case "q": return (d.Month - 1) / 3 + 1;
                    case "m": return d.Month;
                    case "dy": return d.DayOfYear;
                    case "h": return d.Hour;
                    case "n": return d.Minute;
                    case "s": return d.Second;
                    default: return d.Day;
                }
            }
        }

        /// <summary>SQL Server's CONVERT(type, value[, style]) for the date styles the code uses.</summary>
        [SqliteFunction(Name = "CONVERT", Arguments = -1, FuncType = FunctionType.Scalar)]
        class ConvertFn : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (Null(a[1])) return DBNull.Value;
                var type = Convert.ToString(a[0]).ToLowerInvariant();
                int style = a.Length > 2 && !Null(a[2]) ? Convert.ToInt32(a[2]) : -1;
                var len = Regex.Match(type, @"\(\s*(\d+)\s*\)");
                if (type.StartsWith("date") || type.StartsWith("smalldatetime"))
                {
                    var s = Convert.ToString(a[1], CultureInfo.InvariantCulture).Trim();
                    DateTime d;
                    if (style == 112 || style == 12) d = DateTime.ParseExact(s, style == 112 ? "yyyyMMdd" : "yyMMdd", CultureInfo.InvariantCulture);
                    else if (style == 104) d = DateTime.ParseExact(s, "dd.MM.yyyy", CultureInfo.InvariantCulture);
                    else if (style == 103) d = DateTime.ParseExact(s, "dd/MM/yyyy", CultureInfo.InvariantCulture);
                    else d = ToDate(a[1]);
                    return type == "date" ? d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) : d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
                }
                if (type.Contains("char"))
                {
                    string s;
                    if (style >= 0)
                    {
                        var d = ToDate(a[1]);
                        string f;
                        switch (style)
                        {
                            case 112: f = "yyyyMMdd"; break;
                            case 104: f = "dd.MM.yyyy"; break;
                            case 103: f = "dd/MM/yyyy"; break;
                            case 108: f = "HH:mm:ss"; break;
                            case 114: f = "HH:mm:ss:fff"; break;
                            case 23: f = "yyyy-MM-dd"; break;
                            default: f = "yyyy-MM-dd HH:mm:ss"; break;
                        }
                        s = d.ToString(f, CultureInfo.InvariantCulture);
                    }
                    else s = Convert.ToString(a[1], CultureInfo.InvariantCulture);
                    // A char type with no length is not cut, where SQL Server's CONVERT cuts it to
                    // 30 characters. With a length such as varchar(8), longer text is cut to that
                    // many characters; varchar(max) is not cut.
                    return len.Success && s.Length > int.Parse(len.Groups[1].Value) ? s.Substring(0, int.Parse(len.Groups[1].Value)) : s;
                }
                // Convert.ToInt64 rounds the double to the nearest integer, halves to even (2.7
                // gives 3, 2.5 gives 2), where SQL Server's CONVERT to int truncates a numeric
                // value (2.7 gives 2).
                if (type.Contains("int")) return Convert.ToInt64(Convert.ToDouble(a[1], CultureInfo.InvariantCulture));
                if (type.StartsWith("float") || type.StartsWith("real") || type.StartsWith("decimal") || type.StartsWith("numeric") || type.StartsWith("money"))
                    return Convert.ToDouble(a[1], CultureInfo.InvariantCulture);
                return a[1];
            }
        }
    }
}
