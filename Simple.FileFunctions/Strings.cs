using System;
using System.IO;
using System.Text.RegularExpressions;

namespace Simple.FileFunctions
{
    /// <summary>String, matching and parsing helpers.</summary>
    public static class Strings
    {
        /// <summary>Replaces each find in text with replace (plain text, case-sensitive).</summary>
        public static string Replace(string text, string find, string replace)
        {
            if (string.IsNullOrEmpty(text) || string.IsNullOrEmpty(find)) return text;
            return text.Replace(find, replace ?? string.Empty);
        }

        /// <summary>Regular-expression replace: the matches of findExpression in text become replaceExpression.</summary>
        public static string Replace(string findExpression, string replaceExpression, string text, bool ignoreCase)
        {
            return Regex.Replace(text ?? string.Empty, findExpression, replaceExpression ?? string.Empty,
                ignoreCase ? RegexOptions.IgnoreCase : RegexOptions.None);
        }

        /// <summary>
        /// How often the shorter argument occurs in the longer one; callers pass (text, "?") as well
        /// as ("\\", text).
        /// </summary>
        public static int CountChar(string text, string find)
        {
            text = text ?? string.Empty;
            find = find ?? string.Empty;
            if (find.Length > text.Length)
            {
                string t = text; text = find; find = t;
            }
            if (find.Length == 0) return 0;
            int count = 0;
            for (int i = text.IndexOf(find, StringComparison.Ordinal); i >= 0; i = text.IndexOf(find, i + find.Length, StringComparison.Ordinal))
                count++;
            return count;
        }

        /// <summary>A single value as an array of one.</summary>
        public static string[] StringArray(this string value)
        {
            return new[] { value };
        }

        /// <summary>The character code of the first character (0 for an empty string).</summary>
        public static int ord(string value)
        {
            return string.IsNullOrEmpty(value) ? 0 : value[0];
        }

        /// <summary>
        /// The number of edits (insert, delete, change) between text and term. Counting stops once
        /// every path exceeds term.Length * maxErrors, so the result is then only known to be above it.
        /// </summary>
        public static int MatchString(string text, string term, double maxErrors)
        {
            text = text ?? string.Empty;
            term = term ?? string.Empty;
            double limit = term.Length * maxErrors;
            int[] prev = new int[term.Length + 1], cur = new int[term.Length + 1];
            for (int j = 0; j <= term.Length; j++) prev[j] = j;
            for (int i = 1; i <= text.Length; i++)
            {
                cur[0] = i;
                int best = i;
                for (int j = 1; j <= term.Length; j++)
                {
                    int cost = text[i - 1] == term[j - 1] ? 0 : 1;
                    cur[j] = Math.Min(Math.Min(prev[j] + 1, cur[j - 1] + 1), prev[j - 1] + cost);
                    best = Math.Min(best, cur[j]);
                }
                if (best > limit) return best;
                int[] t = prev; prev = cur; cur = t;
            }
            return prev[term.Length];
        }

        /// <summary>The first match of the expression in text (the last when reverse), else defaultValue.</summary>
        public static string MatchRegEx(string expression, string text, bool reverse = false, string defaultValue = "")
        {
            Match m = Regex.Match(text ?? string.Empty, expression, reverse ? RegexOptions.RightToLeft : RegexOptions.None);
            return m.Success ? m.Value : defaultValue;
        }

        /// <summary>
        /// An OLE DB connection string for a data source of job settings: a connection string is kept,
        /// an Access file (folder keywords allowed) gets the Jet (.mdb) or ACE provider, a .dsn file
        /// or an ODBC data source name the ODBC provider.
        /// </summary>
        public static string GetConnectionString(string dataSource, string user, string password, string configFile)
        {
            if (string.IsNullOrEmpty(dataSource)) return string.Empty;
            if (dataSource.Contains("=")) return dataSource;
            string source = Folders.ReplaceDefaultSpecialFolders(dataSource, configFile);
            string ext = Path.GetExtension(source).ToLowerInvariant();
            if (ext == ".mdb")
                return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + source + ";User Id=" + (string.IsNullOrEmpty(user) ? "admin" : user) + ";Password=" + password + ";";
            if (ext == ".accdb")
                return "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + source + ";Persist Security Info=False;"
                    + (string.IsNullOrEmpty(user) ? "" : "User Id=" + user + ";Password=" + password + ";");
            return "Provider=MSDASQL;" + (ext == ".dsn" ? "FILEDSN=" : "DSN=") + source + ";"
                + (string.IsNullOrEmpty(user) ? "" : "Uid=" + user + ";Pwd=" + password + ";");
        }

        /// <summary>Milliseconds as seconds with two decimals.</summary>
        public static string ConvertMSToSeconds(long milliseconds)
        {
            return (milliseconds / 1000.0).ToString("0.00");
        }

        /// <summary>"True"/"False" or a number (non-zero is true); anything else is false.</summary>
        public static bool CBool(string value)
        {
            bool b;
            if (bool.TryParse((value ?? string.Empty).Trim(), out b)) return b;
            double d;
            return double.TryParse(value, out d) && d != 0;
        }

        public static int CInt(string value, int defaultValue)
        {
            int i;
            return int.TryParse((value ?? string.Empty).Trim(), out i) ? i : defaultValue;
        }
    }
}
