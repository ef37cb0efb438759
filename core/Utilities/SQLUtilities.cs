using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Text.RegularExpressions;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.flxDataManager;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Utilities.SQL
{
    public static class SQLUtilities
    {
        /// <summary>A module's object and filter that stand for the caller's own.</summary>
        public const string CollectionPlaceHolder = "#object#";
        public const string FilterPlaceHolder = "#where#";
        /// <summary>A date as PostgreSQL reads it.</summary>
        public const string DateFormatPostgre = "yyyy-MM-dd";

        /// <summary>Name and value pairs as a table of Key and Value, for a table-valued parameter.</summary>
        public static DataTable ArrayToDatatable(this KeyValuePairs[] pairs)
        {
            var table = new DataTable();
            table.Columns.Add("Key", typeof(string));
            table.Columns.Add("Value", typeof(object));
            foreach (KeyValuePairs pair in pairs)
            {
                table.Rows.Add(pair.Key, pair.Value ?? DBNull.Value);
            }
            return table;
        }

        /// <summary>Items as a table of their public properties, one row an item, for a table-valued parameter.</summary>
        public static DataTable ArrayToDatatable<T>(IEnumerable<T> items)
        {
            var table = new DataTable();
            var properties = typeof(T).GetProperties();
            foreach (var property in properties)
            {
                table.Columns.Add(property.Name, typeof(object));
            }
            foreach (T item in items)
            {
                table.Rows.Add(Array.ConvertAll(properties, property => property.GetValue(item) ?? DBNull.Value));
            }
            return table;
        }

        /// <summary>
        /// A filter as callers write it, with or without a leading where ("WHERE Id = 1" or "Id = 1"), or encrypted as the UI
        /// hands it to the browser (a list row's FLxGridRowFilter), plain and without the keyword.
        /// </summary>
        internal static string WithoutKeyword(string where)
        {
            var encryption = new Cryptography.Encryption();
            where = encryption.IsEncrypted(where) ? encryption.DeCrypt(where) : where;
            return Util.IsBlank(where) ? where : Regex.Replace(where, @"^\s*where\s+", "", RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// The sentence with the filter added to its own where clause (its last outside parentheses and
        /// quotes), or as a new where clause before any group by, having or order by. With parenthesize,
        /// the existing condition and the filter are each put in parentheses. The filter may begin with where.
        /// </summary>
        public static string AddWhere(string sql, string where, bool parenthesize = false)
        {
            where = WithoutKeyword(where);
            int wherePos = -1, endPos = sql.Length;
            foreach (Match clause in TopLevelClauses(sql))
            {
                if (clause.Value.ToLower() == "where")
                {
                    wherePos = clause.Index + clause.Length;
                    endPos = sql.Length;
                }
                else if (endPos == sql.Length)
                {
                    endPos = clause.Index;
                }
            }
            string filter = parenthesize ? "(" + where + ")" : where;
            if (wherePos < 0)
            {
                return (sql.Substring(0, endPos).TrimEnd() + " where " + filter + " " + sql.Substring(endPos)).TrimEnd();
            }
            string condition = sql.Substring(wherePos, endPos - wherePos).Trim();
            return (sql.Substring(0, wherePos) + " " + (parenthesize ? "(" + condition + ")" : condition) + " and " + filter + " " + sql.Substring(endPos)).TrimEnd();
        }

        /// <summary>The sentence without its own order by (its last clause outside parentheses and quotes), if it has one.</summary>
        public static string RemoveOrderBy(string sql)
        {
            int orderPos = -1;
            foreach (Match clause in TopLevelClauses(sql))
            {
                if (clause.Value.ToLower().StartsWith("order"))
                {
                    orderPos = clause.Index;
                }
            }
            return orderPos < 0 ? sql : sql.Substring(0, orderPos).TrimEnd();
        }

        /// <summary>The sentence's clauses (where, group by, having, order by) outside parentheses and quotes, in order.</summary>
        private static IEnumerable<Match> TopLevelClauses(string sql)
        {
            int depth = 0;
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'')
                {
                    i = sql.IndexOf('\'', i + 1);
                    if (i < 0)
                    {
                        yield break;
                    }
                }
                else if (c == '(' || c == ')')
                {
                    depth += c == '(' ? 1 : -1;
                }
                else if (depth == 0 && (i == 0 || !char.IsLetterOrDigit(sql[i - 1]) && sql[i - 1] != '_'))
                {
                    Match clause = Clause.Match(sql, i);
                    if (clause.Success)
                    {
                        yield return clause;
                    }
                }
            }
        }

        /// <summary>The sentence ordered by orderBy (e.g. "2 ASC, 1 DESC") instead of its own order by.</summary>
        public static string addOrderBy(string sql, string orderBy)
        {
            return RemoveOrderBy(sql) + " order by " + orderBy;
        }

        /// <summary>
        /// The value as the .NET type named (e.g. system.int32; blank gives DBNull); quoted, as a SQL literal
        /// (texts, dates and ids in quotes).
        /// </summary>
        public static object ParseSQLValue(object value, string dataType, bool quoted = false)
        {
            if (Util.IsBlank(value))
            {
                return quoted ? (object)"null" : DBNull.Value;
            }
            Type type = Type.GetType(dataType, false, true) ?? typeof(string);
            object typed = type == typeof(Guid) ? Guid.Parse(value.ToString())
                : type == typeof(TimeSpan) ? TimeSpan.Parse(value.ToString(), CultureInfo.InvariantCulture)
                : type == typeof(bool) ? Util.StrToBool(value)
                : Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
            if (!quoted)
            {
                return typed;
            }
            switch (typed)
            {
                case bool flag: return flag ? "1" : "0";
                case DateTime date: return "'" + date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                case string _:
                case Guid _:
                case TimeSpan _: return "'" + typed.ToString().Replace("'", "''") + "'";
                default: return Convert.ToString(typed, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>
        /// The value as a literal of the database's SQL: null as null, numbers and Booleans as they are, dates as
        /// 'yyyy-MM-dd HH:mm:ss', other values as text in quotes (quotes: the quote mark, ' when empty) with each
        /// quote mark doubled when escape is set; without quoted, text is written bare.
        /// </summary>
        public static string FormatField(Type type, object value, eDBType dbType = eDBType.MSSQLServer, bool quoted = true, bool escape = true, string quotes = "")
        {
            if (Util.IsNull(value))
            {
                return "null";
            }
            string quote = Util.IsBlank(quotes) ? "'" : quotes;
            if (type == typeof(bool) || value is bool)
            {
                bool flag = Util.StrToBool(value);
                return dbType == eDBType.postgre ? (flag ? "true" : "false") : (flag ? "1" : "0");
            }
            if (type == typeof(DateTime) || value is DateTime)
            {
                return quote + Convert.ToDateTime(value, CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + quote;
            }
            if (type != typeof(string) && (value is int || value is long || value is short || value is decimal || value is double || value is float || value is byte))
            {
                return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
            string text = Convert.ToString(value, CultureInfo.InvariantCulture);
            if (escape)
            {
                text = text.Replace(quote, quote + quote);
            }
            return quoted ? quote + text + quote : text;
        }

        /// <summary>A value as a SQL literal of its own type.</summary>
        public static string FormatField(object value, eDBType dbType) => FormatField(value == null ? typeof(string) : value.GetType(), value, dbType);

        /// <summary>
        /// Why a condition the browser sent may not be added to a where clause, or null when it may: a statement separator,
        /// a comment, or a statement's keyword outside quotes, or quotes or parentheses left open.
        /// </summary>
        public static string InvalidConditionReason(string condition)
        {
            string outside = Regex.Replace(condition, "'(?:[^']|'')*'", "0");
            if (outside.Contains("'"))
            {
                return "a quote is not closed";
            }
            if (outside.Contains(";"))
            {
                return "it holds a statement separator";
            }
            if (outside.Contains("--") || outside.Contains("/*"))
            {
                return "it holds a comment";
            }
            Match keyword = Regex.Match(outside, @"\b(insert|update|delete|drop|alter|create|truncate|exec|execute|grant|revoke|merge|into)\b", RegexOptions.IgnoreCase);
            if (keyword.Success)
            {
                return "it holds the keyword " + keyword.Value;
            }
            int depth = 0;
            foreach (char c in outside)
            {
                depth += c == '(' ? 1 : c == ')' ? -1 : 0;
                if (depth < 0)
                {
                    return "a parenthesis is closed that is not open";
                }
            }
            return depth != 0 ? "a parenthesis is not closed" : null;
        }

        /// <summary>A column of a query's result, as a schema gives it.</summary>
        [Serializable]
        public class FieldData
        {
            public string FieldName { get; set; }
            public string FieldType { get; set; }
        }

        private static readonly Regex Clause = new Regex(@"\G(where|group\s+by|having|order\s+by)\b", RegexOptions.IgnoreCase);

        /// <summary>A row as a collection of its columns; DBNull reads as null.</summary>
        public static BaseCollection DataRowToList(DataRow row, ConfToken confToken, bool formatted)
        {
            var item = new BaseCollection();
            foreach (DataColumn column in row.Table.Columns)
            {
                item[column.ColumnName] = row[column] == DBNull.Value ? null : row[column];
            }
            return item;
        }

        /// <summary>Each row as a T, each of its properties set from the column of its name (DBNull leaves it unset).</summary>
        public static List<T> DataTableToTypedList<T>(DataTable table) where T : new()
        {
            var items = new List<T>();
            foreach (DataRow row in table.Rows)
            {
                var item = new T();
                foreach (System.Reflection.PropertyInfo property in typeof(T).GetProperties())
                {
                    if (table.Columns.Contains(property.Name) && row[property.Name] != DBNull.Value)
                    {
                        property.SetValue(item, Convert.ChangeType(row[property.Name], Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType, CultureInfo.InvariantCulture));
                    }
                }
                items.Add(item);
            }
            return items;
        }

        /// <summary>Each row as a collection of its columns; DBNull reads as null.</summary>
        public static List<BaseCollection> DataTableToList(this DataTable table, ConfToken confToken = null, bool formatted = false)
        {
            var rows = new List<BaseCollection>();
            foreach (DataRow row in table.Rows)
            {
                var item = new BaseCollection();
                foreach (DataColumn column in table.Columns)
                {
                    item[column.ColumnName] = row[column] == DBNull.Value ? null : row[column];
                }
                rows.Add(item);
            }
            return rows;
        }
    }
}
