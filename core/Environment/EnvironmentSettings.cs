/*
 * Reads the UI's configuration from the token's connection: modules, pages with their modules,
 * help pages and default templates. Modules are cached per instance under a lock and handed out as
 * shallow copies. Pages, help and templates are queried on every call. Each page goes through
 * LoadModules, which reuses Pages.ModulesSelect and Pages.Fill. A query that returns null throws
 * the data manager's LastException instead.
 */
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
        /// <summary>
        /// Modules already read, keyed by name ignoring case, so "Orders" and "orders" share one
        /// entry. GetModule also locks on this dictionary.
        /// </summary>
        private readonly Dictionary<string, ModuleDefinition> modules = new Dictionary<string, ModuleDefinition>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Supplies the connection for every query. It is also passed to ModuleDefinition, which
        /// builds its toolbars from it.
        /// </summary>
        private readonly ConfToken confToken;

        public EnvironmentSettings(ConfToken confToken)
        {
            this.confToken = confToken;
        }

        /// <summary>A copy of the module's definition, which the caller may change.</summary>
        public ModuleDefinition GetModule(string moduleName, KeyValuePairs[] defaults = null)
        {
            // The lookup, the database read and the insert run under one lock, so one instance
            // reads an uncached module only once. Other module loads on this instance wait
            // meanwhile.
            lock (modules)
            {
                if (!modules.TryGetValue(moduleName, out ModuleDefinition module))
                {
                    DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
                    var name = new BaseCollection { { "@ModuleName", moduleName } };
                    DataTable row = dm.DataTable("select * from sysModule where ModuleName = @ModuleName", name) ?? throw dm.LastException;
                    if (row.Rows.Count == 0)
                    {
                        // Nothing is cached for an unconfigured module, so a later call queries
                        // the database again.
                        throw new LocalizedException("Module " + moduleName + " is not configured.");
                    }
                    modules[moduleName] = module = new ModuleDefinition(row.Rows[0], dm.DataTable("select PageName, Filter from sysModulePageFilter where ModuleName = @ModuleName", name), confToken);
                }
                // Copy is MemberwiseClone, so setting SQLSentence on the copy leaves the cached
                // definition unchanged. The Toolbar, GridBar, Pager and page-filter dictionary
                // objects are still shared with the cache, so changing their contents affects
                // later callers.
                return module.Copy();
            }
        }

        /// <summary>The page of that name with its modules, read anew (the caller may change it).</summary>
        public Page GetPage(string pageName)
        {
            DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
            // Not cached: each call reads sysPage and the page's modules again.
            DataTable page = dm.DataTable("select * from sysPage where PageName = @PageName", new BaseCollection { { "@PageName", pageName } }) ?? throw dm.LastException;
            if (page.Rows.Count == 0)
            {
                throw new LocalizedException("Page " + pageName + " is not configured.");
            }
            return LoadModules(dm, new Page(page.Rows[0]));
        }

        /// <summary>
        /// The first page of the type for the object (or for the collection it is a row of, templateName), in the interface or
        /// in every interface, that the user may see; null when there is none.
        /// </summary>
        public Page FindPage(ePageType pageType, string objectName, string templateName, string interfaceName, UserSecurity userSecurity)
        {
            DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
            // Rows for objectName sort before rows for templateName. Within each group,
            // interface-specific rows come before rows with a null InterfaceName, then by
            // PageName. Null arguments become "". Example: object "Invoice", template "Documents",
            // interface "Web". An Invoice page with no interface sorts before a Documents page for
            // Web.
            DataTable pages = dm.DataTable("select * from sysPage where PageType = @PageType and (ObjectName = @ObjectName or ObjectName = @TemplateName) "
                + "and (InterfaceName is null or InterfaceName = @InterfaceName) order by case when ObjectName = @ObjectName then 0 else 1 end, InterfaceName nulls last, PageName",
                new BaseCollection { { "@PageType", pageType.ToString() }, { "@ObjectName", objectName ?? "" }, { "@TemplateName", templateName ?? "" }, { "@InterfaceName", interfaceName ?? "" } })
                ?? throw dm.LastException;
            foreach (DataRow page in pages.Rows)
            {
                // Pages the user cannot view are skipped, not reported; the first visible one in
                // the sort order wins.
                if (userSecurity.CanViewPage((string)page["PageName"]))
                {
                    return LoadModules(dm, new Page(page));
                }
            }
            return null;
        }

        /// <summary>
        /// Replaces the page's Modules with its sysPageModule rows in ModuleOrder. It returns the
        /// same page so callers can return it directly.
        /// </summary>
        private static Page LoadModules(DataManager dm, Page page)
        {
            page.Modules = Pages.Fill(dm.DataTable(Pages.ModulesSelect + "where pm.PageName = @PageName order by pm.ModuleOrder", new BaseCollection { { "@PageName", page.PageName } }) ?? throw dm.LastException);
            return page;
        }

        /// <summary>The window's help in the language, or null.</summary>
        public HelpPage GetHelpPage(string helpId, string lang)
        {
            DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
            DataTable help = dm.DataTable("select HelpId, Lang, Title, Body from sysHelpPage where HelpId = @HelpId and Lang = @Lang", new BaseCollection { { "@HelpId", helpId }, { "@Lang", lang } })
                ?? throw dm.LastException;
            // HelpId and Lang are cast directly. Title and Body go through ObjectToStr.
            return help.Rows.Count == 0 ? null : new HelpPage { HelpId = (string)help.Rows[0]["HelpId"], Lang = (string)help.Rows[0]["Lang"], Title = Util.ObjectToStr(help.Rows[0]["Title"]), Body = Util.ObjectToStr(help.Rows[0]["Body"]) };
        }

        /// <summary>The templates that a list takes when its object has none of the type (sysDefaultTemplate), by type.</summary>
        public Dictionary<string, Objects.Settings.DefaultTemplate> DefaultTemplates
        {
            // Each get runs the query and builds a new dictionary. If two rows share a
            // TemplateType, ignoring case, the later row overwrites the earlier.
            get
            {
                DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
                var templates = new Dictionary<string, Objects.Settings.DefaultTemplate>(StringComparer.OrdinalIgnoreCase);
                foreach (DataRow row in (dm.DataTable("select TemplateType, Description, Header, Body, Footer from sysDefaultTemplate") ?? throw dm.LastException).Rows)
                {
                    templates[(string)row["TemplateType"]] = new Objects.Settings.DefaultTemplate
                    {
                        TemplateType = (string)row["TemplateType"],
                        Description = Util.ObjectToStr(row["Description"]),
                        Header = Util.ObjectToStr(row["Header"]),
                        Body = Util.ObjectToStr(row["Body"]),
                        Footer = Util.ObjectToStr(row["Footer"])
                    };
                }
                return templates;
            }
        }
    }
}
