/*
 * Shares one module query between tab loading and EnvironmentSettings. Fill turns its rows into a
 * PageModules.
 */
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.flxDataManager;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Environment
{
    /// <summary>Reads pages and their modules from sysPage and sysPageModule.</summary>
    public static class Pages
    {
        /// <summary>
        /// The trailing space lets callers append a "where ..." clause. The left join keeps page
        /// modules missing from sysModule; their ObjectName and IconClass are then null.
        /// </summary>
        internal const string ModulesSelect = "select pm.ModuleName, pm.LayoutPositionId, pm.ModuleOrder, pm.TabName, pm.RelationWhere, pm.SQLEnabled, pm.ConnStringID, pm.WebComponent, pm.ShowWhenNew, pm.IconName, m.ObjectName, m.IconClass "
            + "from sysPageModule pm left join sysModule m on m.ModuleName = pm.ModuleName ";

        /// <summary>The modules of a tab (the modules whose TabName is the tab module's name), in order.</summary>
        public static PageModules LoadPageTabModules(string confConnString, eDBType confDBType, string moduleName, UserSecurity userSecurity)
        {
            // This DataManager is built from the given connection string and is closed in the
            // finally block, even when the query throws.
            var dm = new DataManager(confConnString, confDBType);
            try
            {
                DataTable rows = dm.DataTable(ModulesSelect + "where pm.TabName = @TabName order by pm.ModuleOrder", new BaseCollection { { "@TabName", moduleName } }) ?? throw dm.LastException;
                return Fill(rows);
            }
            finally
            {
                dm.Close();
            }
        }

        internal static PageModules Fill(DataTable rows)
        {
            var modules = new PageModules();
            foreach (DataRow row in rows.Rows)
            {
                // A repeated ModuleName overwrites the earlier row's entry instead of throwing.
                modules[(string)row["ModuleName"]] = new PageModule(row);
            }
            return modules;
        }
    }
}
