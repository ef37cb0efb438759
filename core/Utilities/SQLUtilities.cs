using System;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Utilities.SQL
{
    public static class SQLUtilities
    {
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

        /// <summary>Each row as a collection of its columns; DBNull reads as null.</summary>
        public static List<BaseCollection> DataTableToList(this DataTable table, ConfToken confToken)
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
