// Part of the SQL Server stand-in: rewrites the T-SQL the project sends into MariaDB SQL. It handles
// [brackets] and dbo., N'..' literals, TOP (n), getdate(), SELECT .. INTO, BEGIN TRAN/COMMIT/ROLLBACK,
// the IF OBJECT_ID .. DROP TABLE and IF NOT EXISTS .. CREATE TABLE / ALTER TABLE ADD guards, the column
// types of the schema, SqlClient's SET options, and what Entity Framework 6 asks (serverproperty,
// sys.databases, DELETE without FROM).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn
{
    static class TSql
    {
        const RegexOptions I = RegexOptions.IgnoreCase | RegexOptions.Singleline;
        const string Lit = @"\x01\d+\x02"; // a string literal, taken out while rewriting

        // Splits a batch into MariaDB statements. String literals are set aside first so nothing
        // inside them is rewritten; comments are dropped.
        public static List<string> Statements(string batch)
        {
            var lits = new List<string>();
            var code = new StringBuilder();
            for (int i = 0; i < batch.Length; i++)
            {
                char c = batch[i];
                if (c == '\'')
                {
                    int j = i + 1;
                    while (j < batch.Length && !(batch[j] == '\'' && (j + 1 >= batch.Length || batch[j + 1] != '\''))) j += batch[j] == '\'' ? 2 : 1;
                    lits.Add(batch.Substring(i, Math.Min(j + 1, batch.Length) - i));
                    code.Append('\x01').Append(lits.Count - 1).Append('\x02');
                    i = j;
                }
                else if (c == '-' && i + 1 < batch.Length && batch[i + 1] == '-') { while (i < batch.Length && batch[i] != '\n') i++; code.Append('\n'); }
                else if (c == '/' && i + 1 < batch.Length && batch[i + 1] == '*') { int e = batch.IndexOf("*/", i + 2); i = e < 0 ? batch.Length : e + 1; code.Append(' '); }
                else code.Append(c);
            }
            // SqlClient glues its SET options to the command text, sometimes with no ';'.
            string all = Regex.Replace(code.ToString(), @"\bSET\s+(FMTONLY|NO_BROWSETABLE|NOCOUNT)\s+(ON|OFF)\b", ";SET $1 $2;", I);
            return all.Split(';').Select(s => s.Trim()).Where(s => s != "")
                .Select(s => Regex.Replace(Rewrite(s), Lit, m => lits[int.Parse(m.Value.Trim('\x01', '\x02'))].Replace("\\", "\\\\"))).ToList();
        }

        static string Rewrite(string s)
        {
            s = Regex.Replace(s, @"^IF\s+OBJECT_ID\s*\(\s*N?" + Lit + @"\s*(,\s*N?" + Lit + @"\s*)?\)\s+IS\s+NOT\s+NULL\s+DROP\s+TABLE\b", "DROP TABLE IF EXISTS", I);
            s = Regex.Replace(s, @"^IF\s+NOT\s+EXISTS\s*\(\s*SELECT\s+\*\s+FROM\s+information_schema\.tables\s+WHERE\s+TABLE_NAME\s*=\s*N?" + Lit + @"\s*\)\s*BEGIN\s+CREATE\s+TABLE\b(.*)\bEND$", "CREATE TABLE IF NOT EXISTS$1", I);
            s = Regex.Replace(s, @"^IF\s+NOT\s+EXISTS\s*\(\s*SELECT\s+\*\s+FROM\s+sys\.columns\s+WHERE\s+Name\s*=\s*N?" + Lit + @"\s+AND\s+Object_ID\s*=\s*Object_ID\s*\(\s*N?" + Lit + @"\s*\)\s*\)\s*BEGIN\s+ALTER\s+TABLE\s+(\S+)\s+ADD\b(.*)\bEND$", "ALTER TABLE $1 ADD COLUMN IF NOT EXISTS$2", I);
            var ct = Regex.Match(s, @"^CREATE\s+TABLE\s+(IF\s+NOT\s+EXISTS\s+)?\S+?\s*\(", I);
            if (ct.Success)
            {
                int end = ScopeEnd(s, ct.Length);
                s = s.Substring(0, ct.Length) + string.Join(",", SplitTop(s.Substring(ct.Length, end - ct.Length)).Select(ColDef)) + s.Substring(end);
            }
            var at = Regex.Match(s, @"^ALTER\s+TABLE\s+\S+\s+ADD\s+(COLUMN\s+IF\s+NOT\s+EXISTS\s+)?", I);
            if (at.Success) s = at.Value + string.Join(",", SplitTop(s.Substring(at.Length)).Select(ColDef));
            s = Regex.Replace(s, @"\[([^\]]*)\]", "`$1`");
            s = Regex.Replace(s, @"(`dbo`|\bdbo)\s*\.\s*", "", I);
            s = Regex.Replace(s, @"(?<!\w)N(?=\x01)", "");
            var into = Regex.Match(s, @"\bINTO\s+(`[^`]+`|\w+)\s+(?=FROM\b)", I);
            if (into.Success && Regex.IsMatch(s, @"^SELECT\b", I))
                s = "CREATE TABLE " + into.Groups[1].Value + " AS " + s.Remove(into.Index, into.Length);
            Match top;
            while ((top = Regex.Match(s, @"\bTOP\s*(?:\(\s*(@?\w+)\s*\)|(\d+))\s*", I)).Success)
            {
                int end = ScopeEnd(s, top.Index);
                s = s.Substring(0, end).TrimEnd() + " LIMIT " + top.Groups[1].Value + top.Groups[2].Value + s.Substring(end);
                s = s.Remove(top.Index, top.Length);
            }
            s = Regex.Replace(s, @"\bgetdate\s*\(\s*\)", "now(3)", I);
            // Entity Framework asks for the engine edition (3 = on premises) and whether the database exists.
            s = Regex.Replace(s, @"\bserverproperty\s*\(\s*" + Lit + @"\s*\)", "3", I);
            s = Regex.Replace(s, @"\bsys\.databases\b", "(SELECT schema_name AS name FROM information_schema.schemata) AS sys_databases", I);
            s = Regex.Replace(s, @"^DELETE\s+(?=\S+\s+WHERE\b)(?!FROM\b)", "DELETE FROM ", I); // Entity Framework leaves out FROM
            s = Regex.Replace(s, @"^BEGIN\s+TRAN(SACTION)?\b.*", "START TRANSACTION", I);
            s = Regex.Replace(s, @"^(COMMIT|ROLLBACK)(\s+TRAN(SACTION)?\b.*)?$", "$1", I);
            return s;
        }

        // Index of the ')' closing the scope that holds position i (or the end of the text).
        static int ScopeEnd(string s, int i)
        {
            for (int d = 0; i < s.Length; i++)
                if (s[i] == '(') d++;
                else if (s[i] == ')' && d-- == 0) return i;
            return s.Length;
        }

        static IEnumerable<string> SplitTop(string s)
        {
            int d = 0, start = 0;
            for (int i = 0; i < s.Length; i++)
                if (s[i] == '(') d++;
                else if (s[i] == ')') d--;
                else if (s[i] == ',' && d == 0) { yield return s.Substring(start, i - start); start = i + 1; }
            yield return s.Substring(start);
        }

        // A column definition "name type rest": the T-SQL type becomes MariaDB's.
        static string ColDef(string def)
        {
            var m = Regex.Match(def, @"^(\s*(?:\[[^\]]+\]|`[^`]+`|\w+)\s+)(\[?\w+\]?(?:\s*\([^)]*\))?)(.*)$", I);
            if (!m.Success || Regex.IsMatch(m.Groups[1].Value, @"^\s*(CONSTRAINT|PRIMARY|UNIQUE|KEY|INDEX|FOREIGN|CHECK)\b", I)) return def;
            string t = m.Groups[2].Value.Replace("[", "").Replace("]", "").ToLowerInvariant().Replace(" ", "");
            t = t == "uniqueidentifier" ? "CHAR(36)" : t == "bit" ? "BOOLEAN" : t == "float" ? "DOUBLE" : t == "real" ? "FLOAT"
              : t == "tinyint" ? "TINYINT UNSIGNED" : t == "datetime" ? "DATETIME(3)" : t == "varbinary(max)" ? "LONGBLOB"
              : t.EndsWith("varchar(max)") ? "LONGTEXT" : Regex.Replace(t, @"^n(var)?char\b", "$1char");
            return m.Groups[1].Value + t + m.Groups[3].Value;
        }
    }
}
