// Part of the stand-in for SQL Server Compact (System.Data.SqlServerCe), which can't be had here:
// turns the forms of SQL Server Compact's T-SQL that SQLite lacks into SQLite's, so that the SQL
// the program and LINQ to SQL write runs unchanged on the SQLite file. Square-bracket names,
// parameters and the rest of the syntax are SQLite's too and pass as they are.
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Data.SqlServerCe
{
    internal static class SqlCeDialect
    {
        private const RegexOptions Options = RegexOptions.IgnoreCase | RegexOptions.CultureInvariant;
        private static readonly Regex Top = new Regex(@"\bSELECT(\s+DISTINCT)?\s+TOP\s*(\(\s*(?<n>[^()]+?)\s*\)|(?<n>\d+))", Options);
        private static readonly Regex ConvertCall = new Regex(@"\bCONVERT\s*\(", Options);
        private static readonly Regex CreateTable = new Regex(@"^\s*CREATE\s+TABLE\s*(?<name>\S+?)\s*\(", Options);
        private static readonly Regex AddPrimaryKey = new Regex(@"^\s*ALTER\s+TABLE\s*(?<table>\S+?)\s*ADD\s+CONSTRAINT\s*(?<name>\S+?)\s*PRIMARY\s+KEY\s*(?<cols>\(.*\))\s*;?\s*$", Options | RegexOptions.Singleline);
        private static readonly Regex AddForeignKey = new Regex(@"^\s*ALTER\s+TABLE\s*\S+?\s*ADD\s+CONSTRAINT\s*\S+?\s*FOREIGN\s+KEY\b", Options);
        private static readonly Regex Identity = new Regex(@"\bIDENTITY\b", Options);
        private static readonly Regex TextType = new Regex(@"^\S+\s+\w*(CHAR|TEXT)\b", Options);

        public static string Translate(string sql)
        {
            if (string.IsNullOrEmpty(sql))
                return sql;
            sql = ReplaceInCode(sql, new Regex(@"\(\s*max\s*\)", Options), string.Empty);
            sql = ReplaceInCode(sql, new Regex("@@IDENTITY", Options), "last_insert_rowid()");

            Match m;
            if ((m = CreateTable.Match(Mask(sql))).Success)
                sql = TranslateCreateTable(sql, m);
            else if ((m = AddPrimaryKey.Match(Mask(sql))).Success)
                // SQLite adds no constraint to a table it holds; a unique index keeps the key.
                sql = string.Format("CREATE UNIQUE INDEX {0} ON {1} {2}", Part(sql, m, "name"), Part(sql, m, "table"), Part(sql, m, "cols"));
            else if (AddForeignKey.IsMatch(Mask(sql)))
                // Nor a foreign key: the link between the tables is left unchecked.
                sql = "SELECT 0 WHERE 0";

            while ((m = Top.Match(Mask(sql))).Success)
            {
                // TOP (n) of a SELECT is the LIMIT at the end of that SELECT.
                int end = EndOfScope(Mask(sql), m.Index);
                int topStart = m.Groups[1].Success ? m.Groups[1].Index + m.Groups[1].Length : m.Index + "SELECT".Length;
                int topEnd = m.Index + m.Length;
                sql = sql.Substring(0, topStart) + sql.Substring(topEnd, end - topEnd) + " LIMIT " + Part(sql, m, "n") + sql.Substring(end);
            }

            while ((m = ConvertCall.Match(Mask(sql))).Success)
                sql = TranslateConvert(sql, m);
            return sql;
        }

        /// <summary>
        /// CONVERT(type, expression) is CAST(expression AS type) in the storage class SQLite has
        /// for that type; dates stay as they are stored.
        /// </summary>
        private static string TranslateConvert(string sql, Match m)
        {
            var mask = Mask(sql);
            int open = m.Index + m.Length;
            int close = EndOfScope(mask, open);
            int comma = TopLevelSplit(mask, open, close).First();
            string type = sql.Substring(open, comma - open).Trim();
            string expression = sql.Substring(comma + 1, close - comma - 1).Trim();
            string storage = StorageClass(type);
            string cast = storage == null ? "(" + expression + ")" : "CAST(" + expression + " AS " + storage + ")";
            return sql.Substring(0, m.Index) + cast + sql.Substring(close + 1);
        }

        private static string StorageClass(string type)
        {
            type = type.ToUpperInvariant();
            if (type.Contains("INT") || type == "BIT")
                return "INTEGER";
            if (type.Contains("CHAR") || type.Contains("TEXT"))
                return "TEXT";
            if (type.Contains("FLOAT") || type.Contains("REAL") || type.Contains("DECIMAL") || type.Contains("NUMERIC") || type.Contains("MONEY"))
                return "REAL";
            if (type.Contains("BINARY") || type == "IMAGE")
                return "BLOB";
            return null;
        }

        /// <summary>
        /// An IDENTITY column is SQLite's INTEGER PRIMARY KEY AUTOINCREMENT, which numbers rows the
        /// same way; text columns compare without case, as in SQL Server Compact.
        /// </summary>
        private static string TranslateCreateTable(string sql, Match m)
        {
            var mask = Mask(sql);
            int open = m.Index + m.Length;
            int close = EndOfScope(mask, open);
            var items = new Collections.Generic.List<string>();
            int start = open;
            foreach (int comma in TopLevelSplit(mask, open, close).Concat(new[] { close }))
            {
                items.Add(sql.Substring(start, comma - start).Trim());
                start = comma + 1;
            }

            string identity = null;
            for (int i = 0; i < items.Count; i++)
            {
                string itemMask = Mask(items[i]);
                if (itemMask.StartsWith("CONSTRAINT", StringComparison.OrdinalIgnoreCase))
                    continue;
                if (Identity.IsMatch(itemMask))
                {
                    identity = items[i].Substring(0, itemMask.IndexOfAny(new[] { ' ', '\t', '\r', '\n' }));
                    items[i] = identity + " INTEGER PRIMARY KEY AUTOINCREMENT";
                }
                else if (TextType.IsMatch(itemMask))
                {
                    items[i] += " COLLATE NOCASE";
                }
            }
            if (identity != null)
                items.RemoveAll(item => Regex.IsMatch(Mask(item), @"^CONSTRAINT\s*\S+\s*PRIMARY\s+KEY", Options)
                    && Regex.Replace(item, @"^.*PRIMARY\s+KEY\s*\(\s*|\s*\)\s*$", string.Empty, Options | RegexOptions.Singleline) == identity);
            return sql.Substring(0, open) + string.Join(", ", items) + sql.Substring(close);
        }

        private static string ReplaceInCode(string sql, Regex re, string replacement)
        {
            foreach (Match m in re.Matches(Mask(sql)).Cast<Match>().Reverse())
                sql = sql.Substring(0, m.Index) + replacement + sql.Substring(m.Index + m.Length);
            return sql;
        }

        private static string Part(string sql, Match m, string group)
        {
            var g = m.Groups[group];
            return sql.Substring(g.Index, g.Length);
        }

        /// <summary>
        /// The text with the insides of string literals and [names] blanked out, so that keywords
        /// and parentheses are found only in the statement itself; positions stay the same.
        /// </summary>
        private static string Mask(string sql)
        {
            var chars = sql.ToCharArray();
            char close = '\0';
            for (int i = 0; i < chars.Length; i++)
            {
                if (close != '\0')
                {
                    if (chars[i] == close)
                        close = '\0';
                    else
                        chars[i] = '_';
                }
                else if (chars[i] == '\'')
                    close = '\'';
                else if (chars[i] == '[')
                    close = ']';
            }
            return new string(chars);
        }

        /// <summary>
        /// Where the scope that holds position start ends: its closing parenthesis, the end of the
        /// statement or the end of the text.
        /// </summary>
        private static int EndOfScope(string mask, int start)
        {
            int depth = 0;
            for (int i = start; i < mask.Length; i++)
            {
                if (mask[i] == '(')
                    depth++;
                else if (mask[i] == ')' && depth-- == 0)
                    return i;
                else if (mask[i] == ';' && depth == 0)
                    return i;
            }
            return mask.Length;
        }

        private static Collections.Generic.IEnumerable<int> TopLevelSplit(string mask, int start, int end)
        {
            int depth = 0;
            for (int i = start; i < end; i++)
            {
                if (mask[i] == '(')
                    depth++;
                else if (mask[i] == ')')
                    depth--;
                else if (mask[i] == ',' && depth == 0)
                    yield return i;
            }
        }
    }
}
