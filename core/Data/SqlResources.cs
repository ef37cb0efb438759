using OBRIVIA.flxDataManager;

namespace OBRIVIA.Data
{
    /// <summary>The SQL that lists a database's own catalogue (schemas, tables) and changes its procedures, by database type.</summary>
    public static class SqlResources
    {
        /// <summary>The tables of the schema: TABLE_NAME, TABLE_SCHEMA.</summary>
        public static string getDataTables(eDBType dbType, string schema)
        {
            return "select TABLE_NAME, TABLE_SCHEMA from INFORMATION_SCHEMA.TABLES where TABLE_SCHEMA = '" + (schema ?? "").Replace("'", "''") + "' order by TABLE_NAME";
        }

        /// <summary>Every table's columns: TableName, ColumnName, DataType, CanBeNull, IsForeignKey, IsPrimaryKey.</summary>
        public static string getDbSchema(eDBType dbType)
        {
            return "select c.TABLE_NAME as TableName, c.COLUMN_NAME as ColumnName, c.DATA_TYPE as DataType, case when c.IS_NULLABLE = 'YES' then 1 else 0 end as CanBeNull, "
                + "case when exists (" + KeyColumn("FOREIGN KEY") + ") then 1 else 0 end as IsForeignKey, case when exists (" + KeyColumn("PRIMARY KEY") + ") then 1 else 0 end as IsPrimaryKey "
                + "from INFORMATION_SCHEMA.COLUMNS c order by c.TABLE_NAME, c.ORDINAL_POSITION";
        }

        private static string KeyColumn(string constraintType)
        {
            return "select 1 from INFORMATION_SCHEMA.TABLE_CONSTRAINTS t join INFORMATION_SCHEMA.KEY_COLUMN_USAGE k on k.CONSTRAINT_NAME = t.CONSTRAINT_NAME and k.TABLE_NAME = t.TABLE_NAME "
                + "where t.CONSTRAINT_TYPE = '" + constraintType + "' and k.TABLE_NAME = c.TABLE_NAME and k.COLUMN_NAME = c.COLUMN_NAME";
        }

        /// <summary>The schemas: SCHEMA_NAME.</summary>
        public static string getSchemaList(eDBType dbType)
        {
            return "select SCHEMA_NAME from INFORMATION_SCHEMA.SCHEMATA order by SCHEMA_NAME";
        }

        /// <summary>Drops the stored procedure of that name if it exists.</summary>
        public static string dropStoredProcedure(eDBType dbType, string procedureName)
        {
            return "DROP PROCEDURE IF EXISTS [" + (procedureName ?? "").Replace("]", "]]") + "]";
        }
    }
}
