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
        /// The sentence with the filter added to its own where clause (its last outside parentheses and
        /// quotes), or as a new where clause before any group by, having or order by. With parenthesize,
        /// the existing condition and the filter are each put in parentheses.
        /// </summary>
        public static string AddWhere(string sql, string where, bool parenthesize = false)
        {
            int depth = 0, wherePos = -1, endPos = sql.Length;
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'')
                {
                    i = sql.IndexOf('\'', i + 1);
                    if (i < 0)
                    {
                        break;
                    }
                }
                else if (c == '(' || c == ')')
                {
                    depth += c == '(' ? 1 : -1;
                }
                else if (depth == 0 && (i == 0 || !char.IsLetterOrDigit(sql[i - 1]) && sql[i - 1] != '_'))
                {
                    Match clause = Clause.Match(sql, i);
                    if (clause.Success && clause.Value.ToLower() == "where")
                    {
                        wherePos = i + clause.Length;
                        endPos = sql.Length;
                    }
                    else if (clause.Success && endPos == sql.Length)
                    {
                        endPos = i;
                    }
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

        /// <summary>Each row as a collection of its columns; DBNull reads as null.</summary>
        public static List<BaseCollection> DataTableToList(this DataTable table, ConfToken confToken, bool formatted = false)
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
