/*
 * Yields the row's columns in table order, each with its value (DBNull kept), one at a time as the
 * caller enumerates.
 */
using System.Collections.Generic;
using System.Data;

namespace OBRIVIA.Objects
{
    public partial class EntityObject
    {
        /// <summary>The row's columns and their values.</summary>
        public IEnumerable<KeyValuePair<string, object>> Fields()
        {
            foreach (DataColumn column in Row.Table.Columns)
            {
                yield return new KeyValuePair<string, object>(column.ColumnName, Row[column]);
            }
        }
    }
}
