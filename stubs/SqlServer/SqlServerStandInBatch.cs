// Stand-in for SQL Server: the statement-level T-SQL forms of a command's text, rewritten for PostgreSQL
// (string literals and comments are left alone):
//  - statements that follow each other without ';' get it; a batch with IF / ELSE / BEGIN ... END becomes a DO block
//    of PL/pgSQL (IF ... THEN ... ELSE ... END IF);
//  - UPDATE a SET c = v, ... FROM t a ... -> WITH s AS (SELECT a.ctid, v, ... FROM t a ...) UPDATE t SET c = s.v ...
//    FROM s WHERE t.ctid = s.ctid (a is the alias or the table's own name);
//  - DELETE a FROM t a JOIN ... -> DELETE FROM t WHERE ctid IN (SELECT a.ctid FROM t a JOIN ...);
//  - dbo.name -> name (the database's search_path holds public and dbo, db/00_prelude.sql);
//  - temporary tables #name# / #name -> "#name#", and CREATE TABLE of one -> CREATE TEMP TABLE.
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace OBRIVIA.Stubs.SqlServer
{
    static class SqlServerStandInBatch
    {
        enum Kind { Statement, If, Else, Begin, End }

        sealed class Item
        {
            public Kind Kind;
            public int Start;
            public int Body;
            public int End;
        }

        static readonly Regex maskRx = new Regex(@"'(?:[^']|'')*'|/\*.*?\*/|--[^\n]*", RegexOptions.Singleline);
        static readonly Regex wordRx = new Regex(@"[A-Za-z_#][\w#]*");
        static readonly Regex dboRx = new Regex(@"\bdbo\.", RegexOptions.IgnoreCase);
        static readonly Regex tempRx = new Regex(@"(?<![\w""#@])#\w+#?");
        static readonly Regex createTempRx = new Regex(@"\bCREATE\s+TABLE\s+(?=""#)", RegexOptions.IgnoreCase);
        static readonly Regex updateRx = new Regex(@"^\s*UPDATE\s+([\w.""]+)\s+SET\b", RegexOptions.IgnoreCase);
        static readonly Regex deleteRx = new Regex(@"^\s*DELETE\s+(?!FROM\b)([\w.""]+)\s+(?=FROM\b)", RegexOptions.IgnoreCase);
        static readonly Regex literalRx = new Regex(@"^\s*(?:\u0001+|-?\d+(?:\.\d+)?|NULL)\s*$", RegexOptions.IgnoreCase);
        static readonly Regex fromRx = new Regex(@"\bFROM\b", RegexOptions.IgnoreCase);
        static readonly Regex setItemRx = new Regex(@"^\s*(?:[\w""]+\.)?([\w""]+)\s*=(.*)$", RegexOptions.Singleline);
        static readonly string[] starts = { "INSERT", "UPDATE", "DELETE", "ALTER", "CREATE", "DROP", "DECLARE", "EXEC", "EXECUTE", "TRUNCATE", "SELECT" };
        static readonly string[] objects = { "TABLE", "VIEW", "INDEX", "FUNCTION", "PROCEDURE", "TRIGGER", "SCHEMA", "SEQUENCE", "TYPE", "COLUMN", "CONSTRAINT" };
        static readonly string[] unions = { "UNION", "ALL", "EXCEPT", "INTERSECT" };

        static string Mask(string sql) => maskRx.Replace(sql, x => new string(x.Value[0] == '\'' ? '\u0001' : ' ', x.Length));

        static int[] Depths(string m)
        {
            var depth = new int[m.Length + 1];
            for (int i = 0; i < m.Length; i++) depth[i + 1] = depth[i] + (m[i] == '(' ? 1 : m[i] == ')' ? -1 : 0);
            return depth;
        }

        internal static string Adapt(string sql)
        {
            sql = Names(sql);
            string m = Mask(sql);
            var depth = Depths(m);
            var items = Split(m, depth);
            bool control = items.Any(i => i.Kind != Kind.Statement);
            bool missing = items.Skip(1).Any(i => m.Substring(0, i.Start).TrimEnd().LastOrDefault() != ';');
            if (!control && !missing)
            {
                var sb = new StringBuilder(sql);
                foreach (var item in items.AsEnumerable().Reverse())
                {
                    string text = Text(sql, item);
                    sb.Remove(item.Start, text.Length).Insert(item.Start, Statement(text));
                }
                return sb.ToString();
            }
            if (!control) return string.Join(";\n", items.Select(i => Statement(Text(sql, i))));
            int at = 0;
            var body = new StringBuilder();
            while (at < items.Count) body.Append(One(sql, items, ref at));
            return "DO $tsql$ BEGIN\n" + body + "END $tsql$";
        }

        // dbo. prefixes and temporary tables, outside literals and comments.
        static string Names(string sql)
        {
            string m = Mask(sql);
            var edits = new List<(int at, int cut, string put)>();
            foreach (Match d in dboRx.Matches(m)) edits.Add((d.Index, d.Length, ""));
            foreach (Match t in tempRx.Matches(m)) edits.Add((t.Index, t.Length, "\"" + t.Value + "\""));
            var sb = new StringBuilder(sql);
            foreach (var e in edits.OrderByDescending(e => e.at)) sb.Remove(e.at, e.cut).Insert(e.at, e.put);
            return createTempRx.Replace(sb.ToString(), "CREATE TEMP TABLE ");
        }

        // The statements and IF / ELSE / BEGIN / END keywords at the top level of the batch, in order.
        static List<Item> Split(string m, int[] depth)
        {
            var items = new List<Item>();
            Item current = null;
            string first = null, previous = null;
            int caseDepth = 0, lastEnd = 0;
            foreach (Match w in wordRx.Matches(m))
            {
                if (depth[w.Index] != 0) continue;
                string word = w.Value.ToUpperInvariant();
                bool afterSemicolon = m.Substring(lastEnd, w.Index - lastEnd).Contains(';');
                lastEnd = w.Index + w.Length;
                if (word == "CASE") caseDepth++;
                Kind? kind = null;
                if (word == "END" && caseDepth > 0) caseDepth--;
                else if (word == "IF" && (afterSemicolon || !objects.Contains(previous))) kind = Kind.If;
                else if (word == "ELSE" && caseDepth == 0) kind = Kind.Else;
                else if (word == "BEGIN") kind = Kind.Begin;
                else if (word == "END") kind = Kind.End;
                else if (current != null && current.Kind == Kind.If && !afterSemicolon)
                {
                    if (starts.Contains(word)) kind = Kind.Statement;
                }
                else if (current == null || current.Kind != Kind.Statement || afterSemicolon) kind = Kind.Statement;
                else if (starts.Contains(word) && previous != "ON" && previous != "DO" && !(word == "DROP" && first == "ALTER")
                    && !(word == "SELECT" && (new[] { "INSERT", "WITH", "CREATE" }.Contains(first) || unions.Contains(previous))))
                    kind = Kind.Statement;
                previous = word;
                if (kind == null) continue;
                if (current != null && current.End < 0) current.End = w.Index;
                current = new Item { Kind = kind.Value, Start = w.Index, Body = w.Index + w.Length, End = -1 };
                if (kind == Kind.Statement) first = word;
                items.Add(current);
            }
            if (current != null && current.End < 0) current.End = m.Length;
            return items;
        }

        static string Text(string sql, Item item) => sql.Substring(item.Start, item.End - item.Start).Trim().TrimEnd(';').TrimEnd();

        // One statement of the DO block: a statement, an IF with its branches, or a BEGIN ... END block.
        static string One(string sql, List<Item> items, ref int at)
        {
            var item = items[at++];
            switch (item.Kind)
            {
                case Kind.Statement:
                    return Statement(Text(sql, item)) + ";\n";
                case Kind.If:
                    string s = "IF " + sql.Substring(item.Body, item.End - item.Body).Trim() + " THEN\n";
                    if (at < items.Count) s += One(sql, items, ref at);
                    if (at < items.Count && items[at].Kind == Kind.Else)
                    {
                        at++;
                        s += "ELSE\n" + One(sql, items, ref at);
                    }
                    return s + "END IF;\n";
                case Kind.Begin:
                    var block = new StringBuilder();
                    while (at < items.Count && items[at].Kind != Kind.End) block.Append(One(sql, items, ref at));
                    at++;
                    return block.ToString();
                default:
                    return "";
            }
        }

        // UPDATE and DELETE that name their target by an alias of a FROM list.
        static string Statement(string sql)
        {
            string m = Mask(sql);
            var depth = Depths(m);
            var from = fromRx.Matches(m).Cast<Match>().FirstOrDefault(f => depth[f.Index] == 0);
            var update = updateRx.Match(m);
            string table = null;
            if (update.Success && from != null && from.Index > update.Index + update.Length && (table = Table(m.Substring(from.Index), update.Groups[1].Value)) != null)
            {
                string target = update.Groups[1].Value;
                var values = new List<string>();
                var columns = new List<string>();
                int i = update.Index + update.Length;
                for (int j = i; j <= from.Index; j++)
                    if (j == from.Index || m[j] == ',' && depth[j] == 0)
                    {
                        var item = setItemRx.Match(sql.Substring(i, j - i));
                        columns.Add(item.Groups[1].Value);
                        values.Add(item.Groups[2].Value.Trim());
                        i = j + 1;
                    }
                // A literal stays in the SET, where PostgreSQL types it by its column.
                return "WITH update_source AS (SELECT " + target + ".ctid AS update_ctid"
                    + string.Concat(values.Select((v, n) => literalRx.IsMatch(Mask(v)) ? "" : ", (" + v + ") AS update_value" + n)) + " " + sql.Substring(from.Index)
                    + ") UPDATE " + table + " SET " + string.Join(", ", columns.Select((c, n) => c + " = " + (literalRx.IsMatch(Mask(values[n])) ? values[n] : "update_source.update_value" + n)))
                    + " FROM update_source WHERE " + table + ".ctid = update_source.update_ctid";
            }
            var delete = deleteRx.Match(m);
            if (delete.Success && (table = Table(m.Substring(delete.Index + delete.Length), delete.Groups[1].Value)) != null)
            {
                string target = delete.Groups[1].Value, rest = sql.Substring(delete.Index + delete.Length);
                return "DELETE FROM " + table + " WHERE ctid IN (SELECT " + target + ".ctid " + rest + ")";
            }
            return sql;
        }

        // The table that the FROM list names by the given alias, or the alias itself when the list names that table
        // without one; null when the list doesn't hold it (PostgreSQL's own UPDATE ... FROM form).
        static string Table(string fromList, string alias)
        {
            if (new Regex(@"(?:\bFROM|\bJOIN|,)\s+" + Regex.Escape(alias) + @"(?![\w.])", RegexOptions.IgnoreCase).IsMatch(fromList)) return alias;
            foreach (Match t in new Regex(@"([\w.""]+)\s+(?:AS\s+)?" + Regex.Escape(alias) + @"\b", RegexOptions.IgnoreCase).Matches(fromList))
                if (!new[] { "FROM", "JOIN", "APPLY", "ON", "AND", "OR", "WHERE", "SET", "AS", "UPDATE", "DELETE" }.Contains(t.Groups[1].Value.ToUpperInvariant()))
                    return t.Groups[1].Value;
            return null;
        }
    }
}
