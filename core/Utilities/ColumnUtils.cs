using System.Collections.Generic;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Localization;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Utilities.SQL
{
    public static class ColumnUtils
    {
        /// <summary>The table's columns in order, each its Name, its Label (translated as the object's property) and its DataType.</summary>
        public static List<BaseCollection> TranslateColumnNames(string objectName, DataTable table, ConfToken confToken)
        {
            var translator = new Translator();
            var columns = new List<BaseCollection>();
            foreach (DataColumn column in table.Columns)
            {
                columns.Add(new BaseCollection { { "Name", column.ColumnName }, { "Label", translator.Translate(column.ColumnName, eTranslation_Areas.Properties) }, { "DataType", column.DataType.FullName } });
            }
            return columns;
        }
    }
}
