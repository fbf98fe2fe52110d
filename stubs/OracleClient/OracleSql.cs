// Part of the System.Data.OracleClient stand-in (see OracleClient.cs): rewrites the Oracle forms
// that PostgreSQL cannot hold as objects (stubs/db/oracle.sql holds dual, nvl, decode, to_date,
// empty_blob, user_tables and user_indexes) before the command is handed on.
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace System.Data.OracleClient
{
    internal static class OracleSql
    {
        private const RegexOptions Options = RegexOptions.IgnoreCase | RegexOptions.Singleline;

        /// <summary>
        /// SYSDATE, SEQ.NEXTVAL, "alter table T add (COL ...)", "returning COL into :NAME" (NAME
        /// comes back in returnInto), "(+)" outer joins, and subqueries in FROM without an alias.
        /// </summary>
        public static string Translate(string sql, out string returnInto)
        {
            // System.Data.OracleClient sends command text to the server as written; here each
            // command is first rewritten for PostgreSQL. Only the forms listed above are handled,
            // so any other Oracle syntax reaches PostgreSQL unchanged.
            returnInto = null;
            sql = OutsideLiterals(sql, @"\bSYSDATE\b", m => "LOCALTIMESTAMP(0)");
            sql = OutsideLiterals(sql, @"\b(\w+(?:\.\w+)?)\.NEXTVAL\b", m => "nextval('" + m.Groups[2].Value + "')");
            Match alter = Regex.Match(sql, @"^\s*alter\s+table\s+(\S+)\s+add\s*\((.*)\)\s*$", Options);
            if (alter.Success)
            {
                sql = "alter table " + alter.Groups[1].Value + " add column " + Regex.Replace(alter.Groups[2].Value, @"\bDATE\b", "timestamp(0)", Options);
            }
            Match returning = Regex.Match(sql, @"\s+returning\s+(.+?)\s+into\s+:(\w+)\s*$", Options);
            if (returning.Success)
            {
                returnInto = returning.Groups[2].Value;
                sql = sql.Substring(0, returning.Index) + " returning " + returning.Groups[1].Value;
            }
            if (sql.Contains("(+)")) sql = OuterJoin(sql);
            return AliasSubqueries(sql);
        }

        private static string OutsideLiterals(string sql, string pattern, Func<Match, string> replace)
        {
            return Regex.Replace(sql, "('(?:[^']|'')*')|" + pattern, m => m.Groups[1].Success ? m.Value : replace(m), Options);
        }

        /// <summary>Parenthesis depth of each character; -1 inside a string literal.</summary>
        private static int[] Depths(string sql)
        {
            var depths = new int[sql.Length + 1];
            int depth = 0;
            bool literal = false;
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'') literal = !literal;
                if (!literal && c == ')') depth--;
                depths[i] = literal || c == '\'' ? -1 : depth;
                if (!literal && c == '(') depth++;
            }
            depths[sql.Length] = 0;
            return depths;
        }

        private static int TopLevel(string sql, int[] depths, string pattern, int start)
        {
            foreach (Match m in Regex.Matches(sql, pattern, Options))
            {
                if (m.Index >= start && depths[m.Index] == 0) return m.Index;
            }
            return sql.Length;
        }

        private static List<string> SplitTopLevel(string sql, int[] depths, int from, int to, string separator)
        {
            var parts = new List<string>();
            int start = from;
            foreach (Match m in Regex.Matches(sql.Substring(0, to), separator, Options))
            {
                if (m.Index >= from && depths[m.Index] == 0)
                {
                    parts.Add(sql.Substring(start, m.Index - start).Trim());
                    start = m.Index + m.Length;
                }
            }
            parts.Add(sql.Substring(start, to - start).Trim());
            return parts;
        }

        /// <summary>
        /// "from A a, B b where a.x = b.x(+) and ..." becomes "from A a left join B b on a.x = b.x
        /// where ...", for the outer query.
        /// </summary>
        private static string OuterJoin(string sql)
        {
            int[] depths = Depths(sql);
            int from = TopLevel(sql, depths, @"\bfrom\b", 0);
            int where = TopLevel(sql, depths, @"\bwhere\b", from);
            int end = Math.Min(TopLevel(sql, depths, @"\border\s+by\b", where), TopLevel(sql, depths, @"\bgroup\s+by\b", where));
            List<string> tables = SplitTopLevel(sql, depths, from + 4, where, ",");
            List<string> conditions = SplitTopLevel(sql, depths, where + 5, end, @"\band\b");
            var joins = conditions.FindAll(c => c.Contains("(+)"));
            conditions.RemoveAll(c => c.Contains("(+)"));
            string alias = Regex.Match(joins[0], @"(\w+)\.\w+\s*\(\+\)").Groups[1].Value;
            string outer = tables.Find(t => Regex.IsMatch(t, @"\b" + alias + @"\s*$", Options));
            tables.Remove(outer);
            return sql.Substring(0, from) + "from " + string.Join(", ", tables) +
                   " left join " + outer + " on " + string.Join(" and ", joins).Replace("(+)", "") +
                   (conditions.Count > 0 ? " where " + string.Join(" and ", conditions) : "") + " " + sql.Substring(end);
        }

        /// <summary>"from (select ...)" with no alias gets one, which PostgreSQL requires.</summary>
        private static string AliasSubqueries(string sql)
        {
            int[] depths = Depths(sql);
            var inserts = new List<int>();
            foreach (Match m in Regex.Matches(sql, @"\bfrom\s*\(", Options))
            {
                if (depths[m.Index] < 0) continue;
                int open = m.Index + m.Length - 1, close = open + 1;
                while (close < sql.Length && depths[close] != depths[open]) close++;
                string rest = sql.Substring(Math.Min(close + 1, sql.Length));
                if (!Regex.IsMatch(rest, @"^\s*(as\s+)?(?!(where|union|order|group|having|minus|intersect|for|left|join)\b)[a-z_]\w*", Options))
                {
                    inserts.Add(close + 1);
                }
            }
            for (int i = inserts.Count - 1; i >= 0; i--) sql = sql.Insert(inserts[i], " subquery" + i);
            return sql;
        }
    }
}
