using System;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Environment
{
    /// <summary>The UI's configuration that a token has used (modules), each loaded on first use.</summary>
    [Serializable]
    public class EnvironmentSettings
    {
        private readonly Dictionary<string, ModuleDefinition> modules = new Dictionary<string, ModuleDefinition>(StringComparer.OrdinalIgnoreCase);
        private readonly ConfToken confToken;

        public EnvironmentSettings(ConfToken confToken)
        {
            this.confToken = confToken;
            DefaultTemplates = new DefaultTemplateCollection(confToken);
        }

        /// <summary>The system's templates by name (sysDefaultTemplate).</summary>
        public DefaultTemplateCollection DefaultTemplates { get; }

        /// <summary>A copy of the module's definition, which the caller may change.</summary>
        public ModuleDefinition GetModule(string moduleName, KeyValuePairs[] defaults = null)
        {
            lock (modules)
            {
                if (!modules.TryGetValue(moduleName, out ModuleDefinition module))
                {
                    DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
                    var name = new BaseCollection { { "@ModuleName", moduleName } };
                    DataTable row = dm.DataTable("select * from sysModule where ModuleName = @ModuleName", name) ?? throw dm.LastException;
                    if (row.Rows.Count == 0)
                    {
                        throw new LocalizedException("Module " + moduleName + " is not configured.");
                    }
                    modules[moduleName] = module = new ModuleDefinition(row.Rows[0], dm.DataTable("select PageName, Filter from sysModulePageFilter where ModuleName = @ModuleName", name), confToken);
                }
                return module.Copy();
            }
        }
    }
}
