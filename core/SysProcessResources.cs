namespace OBRIVIA
{
    /// <summary>
    /// The SQL of SysProcess's jobs. The scripts of the database (db/93_sysprocess.sql: sysScriptLinkedConfig, the procedures
    /// that configured processes run; sysScriptStoredProcess, every procedure), as one script of the rows that a filter on
    /// [id] appended to it selects; and the table prefix of an ERP user by reference ({0}).
    /// </summary>
    public static class SysProcessResources
    {
        private const string Scripts = "SELECT CASE WHEN count(*) = 1 THEN min(Alias) ELSE 'Libraries' END AS Alias, string_agg(Data, chr(10) || 'GO' || chr(10) ORDER BY Alias) AS Data FROM ";

        public const string ScriptDatabase_ForAddonFolder = Scripts + "sysScriptLinkedConfig";
        public const string ScriptDatabase_ForDBaLibrariesFolder = Scripts + "sysScriptLinkedConfig";
        public const string SysScriptStoredProcess_ForAddonFolder = Scripts + "sysScriptStoredProcess";
        public const string SysScriptStoredProcess_ForDBaLibrariesFolder = Scripts + "sysScriptStoredProcess";
        public const string SysProcess_AfterLoginERPAhoraFreewareUser = "SELECT TablePrefix FROM sysERPUser WHERE Reference = '{0}'";
    }
}
