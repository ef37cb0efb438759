// Stand-in for SQL Server: a command that runs on PostgreSQL through Npgsql.
// What it adapts (anything else is passed to PostgreSQL unchanged):
//  - CommandType.StoredProcedure "N" -> SELECT * FROM N(p1 => @p1, ...), names without '@' ("N" when N is no plain name); Output,
//    InputOutput and ReturnValue parameters are left out of the call and, when the function returns
//    a single row, filled from the columns of the same name (ExecuteNonQuery, ExecuteScalar).
//    String values go untyped, so PostgreSQL converts them to the function's argument types.
//  - a DataTable value (table-valued parameter) -> jsonb: [{"Column": value, ...}, ...].
//  - a function returning void gives an empty reader (no columns, no rows).
//  - a function returning SETOF refcursor (a procedure with several result sets) gives a reader with one result
//    set per cursor, fetched in the call's transaction.
//  - null / DBNull -> untyped NULL; a DbType the caller set -> the Npgsql type for it.
//  - text: [name] -> name (or "name" if not a plain identifier); DELETE t WHERE -> DELETE FROM t WHERE;
//    EXEC N @a = x, @b -> SELECT * FROM N(a => x, @b); in each SELECT (also nested): TOP n -> LIMIT n at
//    the end of its own scope, list items alias = expr -> expr AS alias; CROSS APPLY -> CROSS JOIN LATERAL;
//    OUTER APPLY (...) alias -> LEFT JOIN LATERAL (...) alias ON true; a SELECT [DISTINCT] expr ... [ORDER BY o]
//    FOR XML PATH('') -> SELECT string_agg([DISTINCT] (expr)::text, '' [ORDER BY o]) ...; COUNT(...) -> COUNT(...)::int (an
//    int, as SQL Server's); then the statement-level
//    forms of SqlServerStandInBatch.cs; the table hints [WITH](NOLOCK), (UPDLOCK, HOLDLOCK) are dropped, CONVERT(UNIQUEIDENTIFIER, 'x') is a cast
//    to uuid. Comments and literals are left alone.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;
using NpgsqlTypes;

namespace OBRIVIA.Stubs.SqlServer
{
    public sealed class SqlServerStandInCommand : DbCommand
    {
        readonly SqlServerStandInParameterCollection parameters = new SqlServerStandInParameterCollection();
        NpgsqlCommand running;

        public override string CommandText { get; set; } = "";
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get; set; }
        protected override DbTransaction DbTransaction { get; set; }
        protected override DbParameterCollection DbParameterCollection => parameters;

        protected override DbParameter CreateDbParameter() => new SqlServerStandInParameter();
        public override void Cancel() => running?.Cancel();
        public override void Prepare() { }

        public override int ExecuteNonQuery()
        {
            using (var cmd = Build())
            {
                if (!Outputs.Any()) return cmd.ExecuteNonQuery();
                using (var reader = cmd.ExecuteReader())
                {
                    ReadOutputs(reader);
                    reader.Close();
                    return reader.RecordsAffected;
                }
            }
        }

        public override object ExecuteScalar()
        {
            using (var cmd = Build())
            {
                if (!Outputs.Any()) return cmd.ExecuteScalar();
                using (var reader = cmd.ExecuteReader()) return ReadOutputs(reader);
            }
        }

        // A function returning void gives one row of one void column; callers get no result set instead.
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            if (CommandType == CommandType.StoredProcedure && ReturnsCursors()) return ReadCursors();
            var reader = Build().ExecuteReader(behavior);
            if (reader.FieldCount != 1 || reader.GetDataTypeName(0) != "void") return reader;
            reader.Close();
            return new DataTable().CreateDataReader();
        }

        bool ReturnsCursors()
        {
            var connection = ((SqlServerStandInConnection)DbConnection).Inner;
            using (var cmd = new NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM pg_proc WHERE proname = lower(@name) AND prorettype = 'refcursor'::regtype)", connection))
            {
                cmd.Parameters.AddWithValue("name", Brackets(CommandText.Trim()).Split('.').Last().Trim('"'));
                return (bool)cmd.ExecuteScalar();
            }
        }

        DbDataReader ReadCursors()
        {
            var connection = ((SqlServerStandInConnection)DbConnection).Inner;
            var own = DbTransaction == null ? connection.BeginTransaction() : null;
            try
            {
                var names = new List<string>();
                using (var cmd = Build())
                using (var reader = cmd.ExecuteReader())
                    while (reader.Read()) names.Add(reader.GetString(0));
                var tables = new List<DataTable>();
                foreach (var name in names)
                    using (var fetch = new NpgsqlCommand("FETCH ALL IN \"" + name.Replace("\"", "\"\"") + "\"", connection))
                    using (var reader = fetch.ExecuteReader())
                    {
                        var table = new DataTable(name);
                        table.Load(reader);
                        tables.Add(table);
                    }
                own?.Commit();
                return new DataTableReader(tables.ToArray());
            }
            finally
            {
                own?.Dispose();
            }
        }

        IEnumerable<DbParameter> Outputs => CommandType == CommandType.StoredProcedure
            ? parameters.Items.Where(p => p.Direction != ParameterDirection.Input) : Enumerable.Empty<DbParameter>();

        // Copies the columns of a single returned row into the output parameters of the same name; gives the first value.
        object ReadOutputs(DbDataReader reader)
        {
            if (!reader.Read()) return null;
            var row = new object[reader.FieldCount];
            reader.GetValues(row);
            if (!reader.Read())
                foreach (var p in Outputs)
                    for (int i = 0; i < row.Length; i++)
                        if (string.Equals(reader.GetName(i), Bare(p.ParameterName), StringComparison.OrdinalIgnoreCase)) p.Value = row[i];
            return row.Length > 0 ? row[0] : null;
        }

        NpgsqlCommand Build()
        {
            var connection = (SqlServerStandInConnection)DbConnection ?? throw new InvalidOperationException("Connection property has not been initialized.");
            var cmd = new NpgsqlCommand { Connection = connection.Inner, CommandTimeout = CommandTimeout };
            if (DbTransaction is SqlServerStandInTransaction t) cmd.Transaction = t.Inner;
            bool procedure = CommandType == CommandType.StoredProcedure;
            var inputs = parameters.Items.Where(p => !procedure || p.Direction == ParameterDirection.Input).ToList();
            cmd.CommandText = procedure
                ? "SELECT * FROM " + ProcedureName(Regex.Replace(Brackets(CommandText.Trim()), @"^dbo\.", "", RegexOptions.IgnoreCase)) + "(" + string.Join(", ", inputs.Select(p => Bare(p.ParameterName) + " => @" + Bare(p.ParameterName))) + ")"
                : SqlServerStandInBatch.Adapt(AdaptText(CommandText));
            foreach (var p in inputs) cmd.Parameters.Add(ToNpgsql(p, procedure));
            running = cmd;
            return cmd;
        }

        // A procedure name that is no plain identifier (SP_Image@I) names a function of that exact name.
        static string ProcedureName(string name) => Regex.IsMatch(name, @"^[\w.""]+$") ? name : "\"" + name + "\"";

        static string Bare(string name) => (name ?? "").TrimStart('@');

        static NpgsqlParameter ToNpgsql(DbParameter p, bool procedure)
        {
            var n = new NpgsqlParameter { ParameterName = Bare(p.ParameterName), Value = p.Value ?? DBNull.Value };
            bool explicitType = p is SqlServerStandInParameter s ? s.ExplicitDbType.HasValue : true;
            if (p.Value is DataTable table) { n.NpgsqlDbType = NpgsqlDbType.Jsonb; n.Value = ToJson(table); }
            else if (p.Value == null || p.Value is DBNull) { }
            else if (p.Value is string)
            {
                if (procedure || (explicitType && !IsText(p.DbType))) n.NpgsqlDbType = NpgsqlDbType.Unknown;
            }
            else if (explicitType && p.DbType != DbType.Object) n.DbType = p.DbType;
            return n;
        }

        static bool IsText(DbType t) => t == DbType.String || t == DbType.AnsiString || t == DbType.StringFixedLength || t == DbType.AnsiStringFixedLength || t == DbType.Xml;

        static string ToJson(DataTable table)
        {
            var sb = new StringBuilder("[");
            foreach (DataRow row in table.Rows)
            {
                if (sb.Length > 1) sb.Append(',');
                sb.Append('{');
                foreach (DataColumn c in table.Columns)
                {
                    if (c.Ordinal > 0) sb.Append(',');
                    sb.Append(Quote(c.ColumnName)).Append(':').Append(JsonValue(row[c]));
                }
                sb.Append('}');
            }
            return sb.Append(']').ToString();
        }

        static string JsonValue(object v)
        {
            switch (v)
            {
                case null: case DBNull _: return "null";
                case bool b: return b ? "true" : "false";
                case DateTime d: return Quote(d.ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture));
                case byte _: case short _: case int _: case long _: case decimal _: case double _: case float _:
                    return Convert.ToString(v, CultureInfo.InvariantCulture);
                default: return Quote(Convert.ToString(v, CultureInfo.InvariantCulture));
            }
        }

        static string Quote(string s)
        {
            var sb = new StringBuilder("\"");
            foreach (char ch in s)
            {
                if (ch == '"' || ch == '\\') sb.Append('\\').Append(ch);
                else if (ch < ' ') sb.Append("\\u").Append(((int)ch).ToString("x4"));
                else sb.Append(ch);
            }
            return sb.Append('"').ToString();
        }

        // ---- T-SQL text forms (string literals are left alone) ----
        static readonly Regex bracketRx = new Regex(@"'(?:[^']|'')*'|\[([^\]]*)\]");
        static readonly Regex identRx = new Regex(@"^[A-Za-z_][A-Za-z0-9_]*$");
        static readonly Regex tableHintRx = new Regex(@"\s+(WITH\s*)?\(\s*(?:NOLOCK|UPDLOCK|HOLDLOCK)(?:\s*,\s*(?:NOLOCK|UPDLOCK|HOLDLOCK))*\s*\)", RegexOptions.IgnoreCase);
        static readonly Regex convertRx = new Regex(@"\bCONVERT\s*\(\s*UNIQUEIDENTIFIER\s*,\s*('[^']*')\s*\)", RegexOptions.IgnoreCase);
        static readonly Regex deleteRx = new Regex(@"\bDELETE\s+(?!FROM\b)([\w.""]+)(?=\s+WHERE\b|\s*;|\s*$)", RegexOptions.IgnoreCase);
        static readonly Regex maskRx = new Regex(@"'(?:[^']|'')*'|/\*.*?\*/|--[^\n]*", RegexOptions.Singleline);
        static readonly Regex selectRx = new Regex(@"\bSELECT\b", RegexOptions.IgnoreCase);
        static readonly Regex headRx = new Regex(@"\G\s*(?:DISTINCT\s+)?(TOP\s*\(?\s*(\d+|@\w+)\s*\)?\s*)?", RegexOptions.IgnoreCase);
        static readonly Regex clauseRx = new Regex(@"\b(?:FROM|WHERE|GROUP|ORDER|UNION)\b", RegexOptions.IgnoreCase);
        static readonly Regex itemAliasRx = new Regex(@"\G\s*([A-Za-z_]\w*)\s*=(?!=)\s*");
        static readonly Regex forXmlRx = new Regex(@"\bFOR\s+XML\s+PATH\s*\(\s*\u0001\u0001\s*\)", RegexOptions.IgnoreCase);
        static readonly Regex distinctRx = new Regex(@"\G\s*DISTINCT\s+", RegexOptions.IgnoreCase);
        static readonly Regex orderRx = new Regex(@"\bORDER\s+BY\b", RegexOptions.IgnoreCase);
        static readonly Regex countRx = new Regex(@"\bCOUNT\s*\(", RegexOptions.IgnoreCase);
        static readonly Regex applyRx = new Regex(@"\b(?:(OUTER)|CROSS)\s+APPLY\b", RegexOptions.IgnoreCase);
        static readonly Regex openRx = new Regex(@"\G\s*[\w.]*\s*\(");
        static readonly Regex applyAliasRx = new Regex(@"\G\s*(?:AS\s+)?\w+", RegexOptions.IgnoreCase);
        static readonly Regex execRx = new Regex(@"^\s*EXEC(?:UTE)?\s+([\w.""]+)\s*(.*?)\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        static readonly Regex argRx = new Regex(@"'(?:[^']|'')*'|[^,']+");
        static readonly Regex namedArgRx = new Regex(@"^\s*@(\w+)\s*=\s*(.*?)\s*$", RegexOptions.Singleline);

        internal static string AdaptText(string sql)
        {
            sql = Brackets(sql ?? "");
            sql = deleteRx.Replace(sql, "DELETE FROM $1");
            sql = tableHintRx.Replace(sql, "");
            sql = convertRx.Replace(sql, "CAST($1 AS uuid)");
            sql = Selects(sql);
            var exec = execRx.Match(sql);
            if (exec.Success)
                sql = "SELECT * FROM " + exec.Groups[1].Value + "(" + string.Join(", ", SplitArgs(exec.Groups[2].Value).Select(a =>
                {
                    var named = namedArgRx.Match(a);
                    return named.Success ? named.Groups[1].Value + " => " + named.Groups[2].Value : a.Trim();
                })) + ")";
            return sql;
        }

        // The SELECT and APPLY forms, found in a copy with literals and comments masked, applied as edits from the end
        // (edits at one place come out in reverse order: LIMIT after an item's AS alias and an APPLY's ON true).
        static string Selects(string sql)
        {
            string m = maskRx.Replace(sql, x => new string(x.Value[0] == '\'' ? '\u0001' : ' ', x.Length));
            var depth = new int[m.Length + 1];
            for (int i = 0; i < m.Length; i++) depth[i + 1] = depth[i] + (m[i] == '(' ? 1 : m[i] == ')' ? -1 : 0);
            int End(int from, int d) { for (int j = from; j < m.Length; j++) if (m[j] == ')' && depth[j] == d) return j; return m.Length; }
            int Trim(int j) { while (j > 0 && (char.IsWhiteSpace(m[j - 1]) || m[j - 1] == ';')) j--; return j; }
            var edits = new List<(int at, int cut, string put)>();
            foreach (Match s in selectRx.Matches(m))
            {
                int d = depth[s.Index], end = End(s.Index, d), listEnd = end;
                var head = headRx.Match(m, s.Index + s.Length);
                var top = head.Groups[1];
                if (top.Success) { edits.Add((top.Index, top.Length, "")); edits.Add((Trim(end), 0, " LIMIT " + head.Groups[2].Value)); }
                for (var c = clauseRx.Match(m, head.Index + head.Length); c.Success && c.Index < end; c = c.NextMatch())
                    if (depth[c.Index] == d) { listEnd = c.Index; break; }
                var xml = forXmlRx.Matches(m.Substring(0, end), s.Index).Cast<Match>().FirstOrDefault(x => depth[x.Index] == d);
                if (xml != null)
                {
                    var distinct = distinctRx.Match(m, s.Index + s.Length);
                    var order = orderRx.Matches(m.Substring(0, xml.Index), listEnd).Cast<Match>().FirstOrDefault(o => depth[o.Index] == d);
                    string orderBy = order == null ? "" : " " + sql.Substring(order.Index, Trim(xml.Index) - order.Index);
                    if (distinct.Success) edits.Add((distinct.Index, distinct.Length, " "));
                    if (order != null) edits.Add((order.Index, Trim(xml.Index) - order.Index, ""));
                    edits.Add((xml.Index, xml.Length, ""));
                    edits.Add((head.Index + head.Length, 0, "string_agg(" + (distinct.Success ? "DISTINCT " : "") + "("));
                    edits.Add((Trim(listEnd), 0, ")::text, ''" + orderBy + ")"));
                    continue;
                }
                for (int i = head.Index + head.Length, j = i; j <= listEnd; j++)
                    if (j == listEnd || m[j] == ',' && depth[j] == d)
                    {
                        var alias = itemAliasRx.Match(m, i);
                        if (alias.Success && alias.Index + alias.Length <= j)
                        {
                            edits.Add((alias.Groups[1].Index, alias.Index + alias.Length - alias.Groups[1].Index, ""));
                            edits.Add((Trim(j), 0, " AS " + alias.Groups[1].Value));
                        }
                        i = j + 1;
                    }
            }
            foreach (Match c in countRx.Matches(m))
                edits.Add((End(c.Index + c.Length, depth[c.Index + c.Length]) + 1, 0, "::int"));
            foreach (Match a in applyRx.Matches(m))
            {
                edits.Add((a.Index, a.Length, a.Groups[1].Success ? "LEFT JOIN LATERAL" : "CROSS JOIN LATERAL"));
                var open = openRx.Match(m, a.Index + a.Length);
                if (!a.Groups[1].Success || !open.Success) continue;
                int o = open.Index + open.Length - 1;
                var alias = applyAliasRx.Match(m, Math.Min(End(o + 1, depth[o] + 1) + 1, m.Length));
                if (alias.Success) edits.Add((alias.Index + alias.Length, 0, " ON true"));
            }
            var sb = new StringBuilder(sql);
            foreach (var e in edits.OrderByDescending(e => e.at)) sb.Remove(e.at, e.cut).Insert(e.at, e.put);
            return sb.ToString();
        }

        // Splits on commas outside string literals.
        static IEnumerable<string> SplitArgs(string args)
        {
            var parts = new List<string>();
            var current = new StringBuilder();
            foreach (Match m in argRx.Matches(args))
            {
                current.Append(m.Value);
                int end = m.Index + m.Length;
                if (end < args.Length && args[end] == ',') { parts.Add(current.ToString()); current.Clear(); }
            }
            if (current.ToString().Trim().Length > 0) parts.Add(current.ToString());
            return parts;
        }

        // A bracketed name that is a word PostgreSQL reserves (and SQL Server too, hence the brackets) is quoted in the
        // case PostgreSQL folds a plain name to, as its table was made: [Order] -> "order".
        static readonly HashSet<string> reservedNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "order", "default" };

        static string Brackets(string sql) => bracketRx.Replace(sql, m =>
            !m.Groups[1].Success ? m.Value : reservedNames.Contains(m.Groups[1].Value) ? "\"" + m.Groups[1].Value.ToLowerInvariant() + "\""
            : identRx.IsMatch(m.Groups[1].Value) ? m.Groups[1].Value : "\"" + m.Groups[1].Value.Replace("\"", "\"\"") + "\"");
    }
}
