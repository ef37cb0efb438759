using System.Data;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.UI
{
    /// <summary>The part of WA_Entity that a bulk insert reads its JSON rows with.</summary>
    public partial class WA_Entity
    {
        /// <summary>The type and path start of a column in an OPENJSON WITH clause, or null for a column a JSON row can't give.</summary>
        private static string GetJsonColumnType(FieldSettings field)
        {
            switch (field.DataTypeSQL)
            {
                case DbType.Int32: return "int '$.";
                case DbType.Int64: return "bigint '$.";
                case DbType.Decimal: return "decimal(" + field.Precision + "," + field.Scale + ") '$.";
                case DbType.Boolean: return "bit '$.";
                case DbType.Date:
                case DbType.DateTime: return "datetime '$.";
                case DbType.String: return "nvarchar(max) '$.";
                default: return null;
            }
        }

        /// <summary>The column's default as SQL: a text default in quotes, anything else as it stands.</summary>
        private static string FormatDefaultValue(FieldSettings field)
        {
            return field.DataTypeSQL == DbType.String && !field.DefaultValue.StartsWith("'") ? "'" + field.DefaultValue.Replace("'", "''") + "'" : field.DefaultValue;
        }
    }
}
