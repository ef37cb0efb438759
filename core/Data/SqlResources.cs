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
