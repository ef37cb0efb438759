/*
 * Builds everything a list, grid or search screen needs for one module and returns it as a
 * ListHelper. GetList and GetSearch look up the module, decrypt incoming filters, merge preset and
 * search filters into one where clause, choose a template and load rows, toolbars, filters and
 * saved searches. Module SQL runs through RetrieveSqlData, and the final SQL is stored encrypted
 * in the template, which is the form GetPageList and GetCount decrypt and rerun. SetTableDataKeys
 * tags each row with an encrypted key filter and a token so one row can be opened as a single
 * object. All configuration, security and connection lookups go through the shared
 * GlobalVars.ConfToken.
 */
using OBRIVIA.Data;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Filtering;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Utilities.Cryptography;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using OBRIVIA.flxDataManager;
using OBRIVIA.Localization;
using OBRIVIA.Security;
using OBRIVIA.Web;
using DataManager = OBRIVIA.Data.DataManager;

namespace OBRIVIA.UI
{
    /// <summary>
    /// Has only static methods and the nested ListHelper result type, and no fields of its own;
    /// every call reads its context from GlobalVars.ConfToken.
    /// </summary>
    public class List
    {
        /// <summary>
        /// Returns the full list model for a module. Filters are layered in this order: module
        /// where clause, then preset filter, then saved-search filter; AdditionalWhere is applied
        /// separately to the data query. Mode "editlist" returns an editable template with property
        /// metadata and permissions. A module with its own SQLSentence runs that SQL directly.
        /// Otherwise a template is chosen from the collection. Every failure is logged and rethrown
        /// as a LocalizedException.
        /// </summary>
        public static OBRIVIA.UI.List.ListHelper GetList(string ObjectName, string ObjectWhere, string ModuleName, string PageName, int Page, List<OBRIVIA.Objects.Settings.PropertyOrder> OrderInfo, string AdditionalWhere, string Mode, object SearchId, global::filterHelper[] FilterValues, string TemplateId, string ViewId, int? PageSize = null, string PresetId = null, Dictionary<string, TemplateGroup> GroupsInfo = null, KeyValuePairs[] Defaults = null)
        {
            try
            {
                Encryption Encrypt = new Encryption();

                // A where clause is decrypted only when it is non-blank and recognised as
                // encrypted; plain text passes through unchanged.
                if (!(Util.IsBlank(ObjectWhere) || !Encrypt.IsEncrypted(ObjectWhere)))
                    ObjectWhere = Encrypt.DeCrypt(ObjectWhere);

                if (!(Util.IsBlank(AdditionalWhere) || !Encrypt.IsEncrypted(AdditionalWhere)))
                    AdditionalWhere = Encrypt.DeCrypt(AdditionalWhere);

                // ObjectName and ObjectWhere are passed by ref, so the module definition may
                // replace both before they are copied below.
                var module = OBRIVIA.UI.Utils.GetModuleInfo(ref ObjectName, ref ObjectWhere, ModuleName, PageName, Defaults);
                // A template fixed on the module overrides the caller's TemplateId and clears
                // ViewId, so the caller cannot switch views for such a module.
                if (!Util.IsBlank(module.TemplateId))
                {
                    TemplateId = module.TemplateId;
                    ViewId = "";
                }

                // objectWhere collects the preset and search filters, while ObjectWhere keeps the
                // module-level value that is used for logging and for the viewers call at the end.
                var objectName = ObjectName;
                var objectWhere = ObjectWhere;
                var objectWhereFilters = "";
                var presetCollection = (EntityCollection)null;

                // A preset needs both a PresetId and an object name. Its stored objectwhere is
                // read from the flxs_Preset row that matches the preset name and the collection's
                // child object name.
                if (!Util.IsBlank(PresetId) && !Util.IsBlank(ObjectName))
                {
                    presetCollection = new EntityCollection(objectName, null, GlobalVars.ConfToken);
                    objectWhereFilters = new EntityObject("flxs_Preset", " presetname=" + SQLUtilities.FormatField(typeof(string), PresetId) + " and objectname=" + SQLUtilities.FormatField(typeof(string), presetCollection.ChildConfiguration.ObjectName), GlobalVars.ConfToken)["objectwhere"].ToString();
                    // Only text containing '#' goes through the user's default-variable and
                    // key-pair parsers. The key-pair parser also receives Defaults.
                    if (objectWhereFilters.Contains("#"))
                    {
                        objectWhereFilters = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(objectWhereFilters);
                        objectWhereFilters = GlobalVars.ConfToken.UserSecurity.ParseKeyPairsValues(objectWhereFilters, Defaults);
                    }
                    if (!Util.IsBlank(objectWhereFilters))
                        objectWhere = Util.IsBlank(objectWhere) ? objectWhereFilters : "(" + objectWhere + ") and (" + objectWhereFilters + ")";
                }

                // Runs only when there is a SearchId and FilterValues is not null.
                // objectWhereFilters is reused here, so the preset filter has already been merged
                // and is not applied twice.
                if (!(Util.IsBlank(SearchId) || FilterValues == null))
                {
                    var obj = new EntityObject("flxv_search", "searchid=" + SQLUtilities.FormatField(typeof(string), SearchId), GlobalVars.ConfToken);
                    objectWhereFilters = Search.GetSearchWhere(Convert.ToString(SearchId), obj["searchapplyto"].ToString(), FilterValues, objectName, GlobalVars.ConfToken.UserSecurity.UserId);

                    if (!Util.IsBlank(objectWhereFilters))
                        objectWhere = Util.IsBlank(objectWhere) ? objectWhereFilters : "(" + objectWhere + ") and (" + objectWhereFilters + ")";
                }

                // Page size precedence: an explicit argument wins, then a module PageSize above
                // zero, then the active interface default. Example: no argument, module 25 and
                // default 50 give 25.
                if (!PageSize.HasValue)
                {
                    PageSize = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().DefaultPageSize;
                    if (module.PageSize > 0)
                        PageSize = module.PageSize;
                }

                var listHelper = new OBRIVIA.UI.List.ListHelper();
                EntityCollection modCollection = null;

                // A collection is built only for objects configured as collections. Otherwise
                // modCollection stays null, and branches that need it throw NULLCOL.
                if (!Util.IsBlank(objectName) && GlobalVars.ConfToken.ObjectsConfiguration[objectName].IsCollection)
                {
                    modCollection = new EntityCollection(objectName, objectWhere, GlobalVars.ConfToken);
                    var dm = new DataManager(modCollection.Configuration.ConnStringId);
                    // The template and view choices are loaded only when the module does not fix a
                    // template.
                    if (Util.IsBlank(module.TemplateId))
                    {
                        listHelper.TemplateList = modCollection.GetBasicTemplateList("IsErpGrid");
                        listHelper.ViewList = modCollection.GetBasicViewList();
                    }
                }

                if (listHelper != null)
                {
                    // If either choice list has entries, a requested TemplateId that is not in
                    // TemplateList is cleared. If both lists are empty, the requested id is kept.
                    if (listHelper.TemplateList.Count > 0 || listHelper.ViewList.Count > 0)
                    {
                        if (!Util.IsBlank(TemplateId) && !listHelper.TemplateList.ContainsKey(TemplateId))
                            TemplateId = "";
                    }
                }
                // "0" is treated as no template, so the default grid path is taken.
                if (TemplateId == "0")
                    TemplateId = "";

                // Three paths follow. "editlist" uses the edit-list template. A module without SQL
                // uses collection templates. A module with SQL runs that SQL.
                if (Mode == "editlist")
                {
                    if (modCollection == null) throw new LocalizedException("NULLCOL", LocalizedException.SeverityTypes.ERROR);
                    listHelper.Template = modCollection.GetDefaultEditListTemplate(Page, (int)PageSize, AdditionalWhere, OrderInfo, "");
                    // List values are loaded for each property before Properties is handed back,
                    // so drop-down data is filled in for the editor.
                    foreach (var prop in modCollection.Properties().Values)
                    {
                        prop.LoadListvalues(GlobalVars.ConfToken);
                    }
                    listHelper.Properties = modCollection.Properties();
                    listHelper.CanInsert = modCollection.CanInsert;
                    listHelper.CanUpdate = modCollection.CanUpdate;
                    listHelper.CanDelete = modCollection.CanDelete;
                }
                else if (Util.IsBlank(module.SQLSentence))
                {
                    // Template choice without module SQL: a given TemplateId uses GetTemplate;
                    // otherwise a ViewId gives an IsErpGrid view; otherwise a module template is
                    // used; otherwise the default IsErpGrid template.
                    if (Util.IsBlank(TemplateId))
                    {
                        if (modCollection == null) throw new LocalizedException("NULLCOL", LocalizedException.SeverityTypes.ERROR);
                        if (Util.IsBlank(ViewId))
                        {
                            if (!Util.IsBlank(module.TemplateId))
                            {
                                listHelper.Template = modCollection.GetTemplate(module.TemplateId, false, ref OrderInfo, Page, (int)PageSize, AdditionalWhere, GroupsInfo);
                            }
                            else
                            {
                                listHelper.Template = modCollection.GetTemplateType("IsErpGrid", Page, (int)PageSize, AdditionalWhere, OrderInfo, null, false, GroupsInfo, Defaults);
                            }
                        }
                        else
                            listHelper.Template = modCollection.GetTemplateType("IsErpGrid", Page, (int)PageSize, AdditionalWhere, OrderInfo, ViewId, false, GroupsInfo, Defaults);

                    }
                    else
                    {
                        if (modCollection == null) throw new LocalizedException("NULLCOL", LocalizedException.SeverityTypes.ERROR);
                        listHelper.Template = modCollection.GetTemplate(TemplateId, false, ref OrderInfo, Page, (int)PageSize, AdditionalWhere, GroupsInfo, Defaults);
                    }
                }
                else
                {
                    // The module SQL path cannot run without a connection id on the module.
                    if (Util.IsBlank(module.ConnStringID))
                        throw new LocalizedException("ERRMODDEFCON", LocalizedException.SeverityTypes.ERROR);
                    var encripted = new Encryption();
                    var sqlSentence = module.SQLSentence;
                    // AdditionalWhere is always merged into module SQL when present.
                    if (!Util.IsBlank(AdditionalWhere))
                        sqlSentence = SQLUtilities.AddWhere(sqlSentence, AdditionalWhere);

                    // objectWhere is merged only for modules of type "Grid" (case-insensitive),
                    // and only when both objectWhere and objectName are non-blank.
                    if ((module.TypeId.ToLower()==("Grid").ToLower()) && !(Util.IsBlank(objectWhere) || Util.IsBlank(objectName)))
                        sqlSentence = SQLUtilities.AddWhere(sqlSentence, objectWhere);

                    // Module SQL has three presentations: the default grid (no template and no
                    // HTML), a simple HTML template built from the module fields, or the module's
                    // own collection template.
                    if (Util.IsBlank(module.TemplateId))
                    {
                        if (Util.IsBlank(module.HTMLText))
                        {
                            if (modCollection == null)
                            {
                                // Without a collection, the grid is built from the environment's
                                // "IsErpGrid" default template with Id "0". IsDefaultGrid is set
                                // to true, and later this makes SetTableDataKeys strip key
                                // columns.
                                var tmpl = (DefaultTemplate)GlobalVars.ConfToken.EnvironmentSettings.DefaultTemplates["IsErpGrid"];
                                var template = new Objects.Settings.Template();
                                template.PageSize = (int)PageSize;
                                template.Id = "0";
                                template.TemplateType = tmpl.TemplateType;
                                template.Body = tmpl.Body;
                                template.Header = tmpl.Header;
                                template.Footer = tmpl.Footer;
                                template.Description = tmpl.Description;
                                template.IsDefaultGrid = true;
                                listHelper.Template = template;
                                // sqlSentence is passed by ref because RetrieveSqlData may append
                                // an ORDER BY. The encrypted TableSQL therefore carries the same
                                // ordering that later page requests will reuse.
                                var dt_grid = RetrieveSqlData(ref sqlSentence, module.ConnStringID, Page, (int)PageSize, OrderInfo);
                                listHelper.Template.TableColumns = ColumnUtils.TranslateColumnNames(ObjectName, dt_grid, GlobalVars.ConfToken);
                                listHelper.Template.TableData = SQLUtilities.DataTableToList(dt_grid, GlobalVars.ConfToken);
                                listHelper.Template.TableSQL = encripted.Encrypt(sqlSentence);
                            }
                            else
                            {
                                // The template is requested with an empty view id and a true flag,
                                // and rows from the module SQL replace its table data.
                                listHelper.Template = modCollection.GetTemplateType("IsErpGrid", Page, (int)PageSize, AdditionalWhere, OrderInfo, "", true, null, Defaults);
                                var dt_grid = RetrieveSqlData(ref sqlSentence, module.ConnStringID, Page, (int)PageSize, OrderInfo);
                                listHelper.Template.TableColumns = ColumnUtils.TranslateColumnNames(ObjectName, dt_grid, GlobalVars.ConfToken);
                                listHelper.Template.TableData = SQLUtilities.DataTableToList(dt_grid, GlobalVars.ConfToken);
                                listHelper.Template.TableSQL = encripted.Encrypt(sqlSentence);
                            }

                        }
                        else
                        {
                            // The HTML template's data comes from the module SQL. Body, header,
                            // footer, empty text, script and CSS all come from the module itself.
                            var dt_grid = RetrieveSqlData(ref sqlSentence, module.ConnStringID, Page, (int)PageSize, OrderInfo);
                            listHelper.Template = new Objects.Settings.Template
                            {
                                Body = module.HTMLText,
                                TemplateType = "Simple",
                                Header = module.Header,
                                Footer = module.Footer,
                                Empty = module.Empty,
                                ScriptText = module.ScriptText,
                                CSSText = module.CssText,
                                TableData = SQLUtilities.DataTableToList(dt_grid, GlobalVars.ConfToken),
                                TableColumns = ColumnUtils.TranslateColumnNames(ObjectName, dt_grid, GlobalVars.ConfToken),
                                TableSQL = encripted.Encrypt(sqlSentence)
                            };
                        }

                    }
                    else
                    {
                        if (modCollection == null) throw new LocalizedException("NULLCOL", LocalizedException.SeverityTypes.ERROR);
                        // The module template is loaded from the collection, but its rows come
                        // from the module SQL.
                        listHelper.Template = modCollection.GetTemplate(module.TemplateId, true, ref OrderInfo, Page, (int)PageSize, AdditionalWhere);
                        var dt_grid = RetrieveSqlData(ref sqlSentence, module.ConnStringID, Page, (int)PageSize, OrderInfo);
                        listHelper.Template.TableColumns = ColumnUtils.TranslateColumnNames(ObjectName, dt_grid, GlobalVars.ConfToken);
                        listHelper.Template.TableData = SQLUtilities.DataTableToList(dt_grid, GlobalVars.ConfToken);
                        listHelper.Template.TableSQL = encripted.Encrypt(sqlSentence);
                    }
                    // On every module SQL path, the page size, object name and description are
                    // then taken from the module, whatever the chosen template held.
                    listHelper.Template.PageSize = (int)PageSize;
                    listHelper.Template.ObjectName = module.ObjectName;
                    listHelper.Template.Description = module.Descrip;
                }

                // Filters are loaded only for a named object; otherwise the collection is empty.
                listHelper.SearchSettings = !Util.IsBlank(objectName) ? LoadFilters(objectName) : new SearchSettingsCollection();
                // Can return null when the object has no saved searches for this user.
                listHelper.SavedSearches = LoadUserSavedSearches(objectName);
                listHelper.Pager = module.Pager;

                // The main toolbar receives Defaults; the row toolbar below does not.
                if (module.Toolbar != null && modCollection != null)
                    listHelper.Buttons = modCollection.GetToolBar(module.Toolbar, Defaults);

                if (module.GridBar != null && modCollection != null)
                    listHelper.RowButtons = modCollection.GetToolBar(module.GridBar);

                // Presets are loaded only when the module has a main toolbar.
                if (module.Toolbar != null && modCollection != null)
                    listHelper.Presets = GetPreset(modCollection);

                // Toolbars referenced by placeholders inside the template text are resolved here.
                if (listHelper.Template != null && modCollection != null)
                    listHelper.TemplateToolbarCollection = OBRIVIA.UI.List.ParseToolbars(listHelper.Template, modCollection);

                listHelper.ObjectName = objectName;
                // For "Sql" modules with no object, the first button whose TypeId equals "new" is
                // removed. The loop stops right after the removal, so at most one button goes and
                // enumeration does not continue over the changed collection.
                if (listHelper.Buttons != null && module.TypeId.ToLower()==("Sql").ToLower() && Util.IsBlank(listHelper.ObjectName))
                {
                    foreach (var button in listHelper.Buttons.Values)
                    {
                        if (button.TypeId == ("New").ToLower())
                        {
                            listHelper.Buttons.Remove(button);
                            break;
                        }
                    }
                }

                // The returned where clause includes AdditionalWhere. Example: objectWhere "a=1"
                // and AdditionalWhere "b=2" give "(a=1) and (b=2)".
                if (!Util.IsBlank(AdditionalWhere) && !Util.IsBlank(objectWhere))
                {
                    listHelper.ObjectWhere = $"({objectWhere}) and ({AdditionalWhere})";
                }
                else if (!Util.IsBlank(AdditionalWhere))
                    listHelper.ObjectWhere = AdditionalWhere;
                else
                    listHelper.ObjectWhere = objectWhere;

                // The title starts as the module title and is replaced by the translated
                // collection description when a collection exists.
                listHelper.Title = module.Title;
                var translator = new Translator();
                if (modCollection != null)
                    listHelper.Title = translator.Translate(modCollection.Description, eTranslation_Areas.Description);

                listHelper.Searcher = module.Searcher;

                // Rows get key data only when there is an object name. Key columns are stripped
                // only for the default grid. ChildObjectName is the collection's default child, or
                // the object itself.
                if (!Util.IsBlank(objectName))
                {
                    listHelper.Template.TableData = OBRIVIA.UI.List.SetTableDataKeys(listHelper.Template.TableData, objectName, listHelper.Template.IsDefaultGrid);
                    listHelper.Template.RemoveKeys = listHelper.Template.IsDefaultGrid;
                    if (GlobalVars.ConfToken.ObjectsConfiguration[objectName].IsCollection)
                        listHelper.ChildObjectName = GlobalVars.ConfToken.ObjectsConfiguration[objectName].DefaultChild;
                    else
                        listHelper.ChildObjectName = objectName;
                }

                // Viewers are recorded and read only when the module enables ModuleViewers.
                if (!Util.IsBlank(module) && module.ModuleViewers)
                    listHelper.CurrentViewers = OBRIVIA.UI.Page.GetSetModuleViewers(GlobalVars.ConfToken.UserSecurity.UserId, ModuleName, ObjectName, ObjectWhere, false);

                return listHelper;

            }
            catch (Exception ex)
            {
                // Logs the page, module, search and extra filter with the user, then wraps the
                // error. A LocalizedException raised above, such as NULLCOL, is wrapped as well.
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.ERROR, "List", ObjectName, ObjectWhere, "", "GetList", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, $"PageName: {PageName}, ModuleName: ${ModuleName}, SearchId: ${SearchId}, AdditionalWhere: {AdditionalWhere}");
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// A shorter version of GetList for search screens. It applies no presets and makes no
        /// template or view choice, always uses the "IsErpSearch" template, and never strips key
        /// columns. Page size comes only from the interface or the module. The title is the
        /// untranslated collection description.
        /// </summary>
        public static OBRIVIA.UI.List.ListHelper GetSearch(string ObjectName, string ObjectWhere, string ModuleName, string PageName, int Page, List<PropertyOrder> OrderInfo, string AdditionalWhere, string Mode, object SearchId, filterHelper[] FilterValues)
        {
            try
            {
                Encryption Encrypt = new Encryption();

                if (!(Util.IsBlank(ObjectWhere) || !Encrypt.IsEncrypted(ObjectWhere)))
                    ObjectWhere = Encrypt.DeCrypt(ObjectWhere);

                if (!(Util.IsBlank(AdditionalWhere) || !Encrypt.IsEncrypted(AdditionalWhere)))
                    AdditionalWhere = Encrypt.DeCrypt(AdditionalWhere);

                // No Defaults are passed, so module placeholders resolve without caller key pairs.
                var module = OBRIVIA.UI.Utils.GetModuleInfo(ref ObjectName, ref ObjectWhere, ModuleName, PageName, null);
                var objectName = ObjectName;
                var objectWhere = ObjectWhere;
                var objectWhereFilters = "";

                // Filter merging works as in GetList: both a SearchId and FilterValues are needed,
                // and the filter is ANDed onto the module where clause.
                if (!(Util.IsBlank(SearchId) || FilterValues == null))
                {
                    var obj = new EntityObject("flxv_Search", "searchid=" + SQLUtilities.FormatField(typeof(string), SearchId), GlobalVars.ConfToken);
                    objectWhereFilters = Search.GetSearchWhere(Convert.ToString(SearchId), obj["searchapplyto"].ToString(), FilterValues, objectName, GlobalVars.ConfToken.UserSecurity.UserId);

                    if (!Util.IsBlank(objectWhereFilters))
                        objectWhere = Util.IsBlank(objectWhere) ? objectWhereFilters : "(" + objectWhere + ") and (" + objectWhereFilters + ")";
                }

                var PageSize = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().DefaultPageSize;

                if (module.PageSize > 0)
                    PageSize = module.PageSize;

                var listHelper = new OBRIVIA.UI.List.ListHelper();
                EntityCollection modCollection = null;

                if (!Util.IsBlank(objectName) && GlobalVars.ConfToken.ObjectsConfiguration[objectName].IsCollection)
                {
                    modCollection = new EntityCollection(objectName, objectWhere, GlobalVars.ConfToken);
                    listHelper.ViewList = modCollection.GetBasicViewList();
                }

                // Search screens always need a collection.
                if (modCollection == null) throw new LocalizedException("NULLCOL", LocalizedException.SeverityTypes.ERROR);
                listHelper.Template = modCollection.GetTemplateType("IsErpSearch", Page, PageSize, AdditionalWhere, OrderInfo, "");
                listHelper.SearchSettings = !Util.IsBlank(objectName) ? LoadFilters(objectName) : new SearchSettingsCollection();
                listHelper.Pager = module.Pager;

                if (module.Toolbar != null && modCollection != null)
                    listHelper.Buttons = modCollection.GetToolBar(module.Toolbar);

                if (module.GridBar != null && modCollection != null)
                    listHelper.RowButtons = modCollection.GetToolBar(module.GridBar);

                if (module.Toolbar != null && modCollection != null)
                    listHelper.Presets = OBRIVIA.UI.List.GetPreset(modCollection);

                listHelper.ObjectName = objectName;
                // Unlike GetList, the returned where clause does not include AdditionalWhere.
                listHelper.ObjectWhere = objectWhere;
                listHelper.Title = module.Title;

                if (modCollection != null)
                    listHelper.Title = modCollection.Description;

                listHelper.Searcher = module.Searcher;

                if (!Util.IsBlank(objectName))
                {
                    // Keys are added but never removed, so key columns stay visible in search
                    // results.
                    listHelper.Template.TableData = OBRIVIA.UI.List.SetTableDataKeys(listHelper.Template.TableData, objectName, false);
                    listHelper.Template.RemoveKeys = false;
                }

                return listHelper;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.ERROR, "List", ObjectName, ObjectWhere, "", "GetSearch", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, $"PageName: {PageName}, ModuleName: ${ModuleName}, SearchId: ${SearchId}, AdditionalWhere: {AdditionalWhere}");
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Returns the search settings of an object, keeping only properties the current user may
        /// filter on and preparing each one's Config for display. A collection name resolves to its
        /// default child first.
        /// </summary>
        public static SearchSettingsCollection LoadFilters(string CollectionName)
        {
            var objectName = CollectionName;
            if (GlobalVars.ConfToken.ObjectsConfiguration[CollectionName].IsCollection)
                objectName = GlobalVars.ConfToken.ObjectsConfiguration[CollectionName].DefaultChild;

            var settingsCollection = GlobalVars.ConfToken.ObjectsConfiguration[objectName].SearchSettings();
            // The per-user filtering below is applied to the clone.
            var searchSettingsCollection = settingsCollection.Clone();

            // Checks the configured settings; if they are blank, the clone is returned unchanged.
            if (!Util.IsBlank(settingsCollection))
            {
                // y tracks the position in Values, so each filtered property set is written back
                // to the same entry through ElementAt(y).
                var y = 0;
                foreach (var settings in searchSettingsCollection.Values)
                {
                    var x = new SearchPropertyCollection();

                    foreach (var kvp in settings.Properties)
                    {
                        var searchProperty = kvp.Value;
                        // A property the user cannot view as a filter is dropped from the result.
                        if (GlobalVars.ConfToken.UserSecurity.CanViewFilterProperty(settings.SearchId, searchProperty.ObjectName, searchProperty.PropertyName))
                        {
                            x.Add(kvp.Key, searchProperty);
                            // With no Config, a fresh ObjectProperty copied from the object
                            // configuration is prepared. Otherwise the existing Config object is
                            // prepared in place, because TransfromProperty changes and returns its
                            // argument.
                            if (Util.IsBlank(searchProperty.Config))
                            {
                                var op = new ObjectProperty();
                                op.CloneFrom(GlobalVars.ConfToken.ObjectsConfiguration[searchProperty.ObjectName].Properties[searchProperty.PropertyName]);
                                searchProperty.Config = TransfromProperty(op);
                            }
                            else
                                searchProperty.Config = TransfromProperty(searchProperty.Config);
                        }
                    }

                    searchSettingsCollection.Values.ElementAt(y).Properties = x;
                    y++;
                }
            }
            return searchSettingsCollection;
        }

        /// <summary>
        /// Loads the presets for the collection's child object from the configuration database
        /// through a stored procedure. The result is keyed by preset name. If there are no rows and
        /// no error it returns null; a database error is logged as a warning and thrown.
        /// </summary>
        private static BaseCollection GetPreset(EntityCollection modCollection)
        {
            var basecollection = new BaseCollection();
            var dm = new Data.DataManager(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType);
            var resultTable = new DataTable();
            var pars = new BaseCollection
            {
                { "objectname", modCollection.ChildConfiguration.ObjectName }
            };

            if (dm.ExecuteStoredResult("_flx_presets_get_objectname", pars, ref resultTable) && resultTable.Rows.Count > 0)
            {
                var translator = new Translator();
                foreach (DataRow row in resultTable.Rows)
                {
                    var preSet = new PresetSetting
                    {
                        PresetName = row["presetname"].ToString(),
                        Title = translator.Translate(row["title"].ToString(), eTranslation_Areas.Module),
                        ObjectName = row["objectname"].ToString(),
                        IconClass = row["iconclass"].ToString(),
                        IconName = row["iconname"].ToString(),
                        TitleClass = row["titleclass"].ToString(),
                        Order = Convert.ToInt32(row["ord"].ToString())
                    };
                    basecollection.Add(preSet.PresetName, preSet);
                }

                return basecollection;
            }

            // A false result or no rows is only an error when the DataManager recorded an
            // exception.
            if (!Util.IsBlank(dm.LastException))
            {
                Sentinel.logControllerErrors(
                            dm.LastException
                          , Sentinel.eErrorSeverity.WARNING
                          , "List"
                          , modCollection.Name
                          , ""
                          , ""
                          , "getpreset"
                          , GlobalVars.ConfToken.UserSecurity.UserName
                          , GlobalVars.ConfToken.UserSecurity.UserId
                          , ""
                  );
                throw new LocalizedException(dm.LastException, "ERRDATALIST", modCollection.Name);
            }
            return null;
        }


        /// <summary>
        /// Prepares a property for display for the current user. Properties the user may not view
        /// are marked hidden, not removed. List-type controls tied to a SecurityObject have their
        /// list SQL limited to rows the user may see. Labels and messages are translated. Any
        /// failure is logged as informative and rethrown as EERRPARPROP.
        /// </summary>
        private static ObjectProperty TransfromProperty(ObjectProperty p)
        {
            try
            {
                var translator = new Translator();

                if (!GlobalVars.ConfToken.UserSecurity.CanViewProperty(p.ObjectName, p.Name))
                    p.Hide = true;

                // Only DropDown, TypeAhead and AutoComplete controls with a SecurityObject get the
                // visibility filter.
                if (p.ControlType == "DropDown" || p.ControlType == "TypeAhead" || p.ControlType == "AutoComplete")
                    if (!Util.IsBlank(p.SecurityObject))
                    {
                        var targetObject = p.SecurityObject;
                        // The visibility filter is taken from the default child when the security
                        // object is a collection.
                        if (GlobalVars.ConfToken.ObjectsConfiguration.Objects(targetObject).IsCollection)
                            targetObject = GlobalVars.ConfToken.ObjectsConfiguration.Objects(targetObject).DefaultChild;
                        // The filter is merged only when list SQL exists. The edit SQL is cleared
                        // in every case on this path, and list values are then reloaded.
                        if (!Util.IsBlank(p._SQlSentence))
                            p._SQlSentence = SQLUtilities.AddWhere(p._SQlSentence, GlobalVars.ConfToken.UserSecurity.GetCollectionVisibleFilter(targetObject));
                        p._SQLEditSentence = "";
                        p.LoadListvalues(GlobalVars.ConfToken);
                    }

                p.Label = translator.Translate(p.Label, eTranslation_Areas.Properties);
                p.PlaceHolder = translator.Translate(p.PlaceHolder, eTranslation_Areas.Properties);
                p.IsRequiredMessage = translator.Translate(p.IsRequiredMessage, eTranslation_Areas.Properties);

                return p;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(
                            ex
                          , Sentinel.eErrorSeverity.INFORMATIVE
                          , "List"
                          , p.ObjectName
                          , ""
                          , ""
                          , "gettransfromproperty"
                          , GlobalVars.ConfToken.UserSecurity.UserName
                          , GlobalVars.ConfToken.UserSecurity.UserId
                          , "Property: " + p.Name
                  );
                throw new LocalizedException(ex, "EERRPARPROP", p.ObjectName);
            }
        }


        /// <summary>
        /// Loads the current user's saved grid searches for an object from the configuration
        /// database, keyed by gridsearchid. If there are no rows and no error it returns null; a
        /// database error is logged and thrown as ERRGRIDSEARCH.
        /// </summary>
        public static UserSavedSearchesCollection LoadUserSavedSearches(string ObjectName)
        {
            var savedSearches = new UserSavedSearchesCollection();
            var dm = new Data.DataManager(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType);
            var resultTable = new DataTable();
            var pars = new BaseCollection
            {
                { "objectname", ObjectName },
                { "userid", GlobalVars.ConfToken.UserSecurity.UserId }
            };

            if (dm.ExecuteStoredResult("_flx_gridsearch_get_forobject", pars, ref resultTable) && resultTable.Rows.Count > 0)
            {
                foreach (DataRow row in resultTable.Rows)
                {
                    var search = new UserSavedSearches
                    {
                        Id = row["gridsearchid"].ToString(),
                        SearchId = row["searchid"].ToString(),
                        Name = row["gridsearchname"].ToString(),
                        Values = row["gridsearchvalues"].ToString(),
                        Generic = Convert.ToBoolean(row["isgeneric"])
                    };
                    savedSearches.Add(search.Id, search);
                }

                return savedSearches;
            }

            if (!Util.IsBlank(dm.LastException))
            {
                Sentinel.logControllerErrors(
                            dm.LastException
                          , Sentinel.eErrorSeverity.INFORMATIVE
                          , "List"
                          , ObjectName
                          , ""
                          , ""
                          , "getusersavedsearches"
                          , GlobalVars.ConfToken.UserSecurity.UserName
                          , GlobalVars.ConfToken.UserSecurity.UserId
                          , ""
                  );
                throw new LocalizedException(dm.LastException, "ERRGRIDSEARCH", ObjectName);
            }
            return null;
        }


        /// <summary>
        /// Returns one page of rows for SQL that was handed out encrypted, such as a template's
        /// TableSQL. The connection comes from the object's ConnStringId, or from the module when
        /// no object is named. Keys are added when an object is named. Any failure returns null,
        /// and the DataManager is always closed.
        /// </summary>
        public static List<BaseCollection> GetPageList(string ObjectName, string CryptedSql, int Page, int PageSize, bool RemoveKeys, KeyValuePairs[] Filters, string ModuleName, string PageName)
        {
            var dm = (Data.DataManager)null;
            var Encrypt = new Encryption();
            try
            {
                Data.UserConnection userConfig;

                if (!Util.IsBlank(ObjectName))
                    userConfig = GlobalVars.ConfToken.UserSecurity.ConnectionStrings[GlobalVars.ConfToken.ObjectsConfiguration.Objects(ObjectName).ConnStringId];
                else
                {
                    // GetModuleInfo takes its name and where clause by ref, so locals are passed
                    // and only the module's connection id is used.
                    string objectName = null;
                    var objectWhere = (string)null;
                    var module = OBRIVIA.UI.Utils.GetModuleInfo(ref objectName, ref objectWhere, ModuleName, PageName, null);
                    userConfig = GlobalVars.ConfToken.UserSecurity.ConnectionStrings[module.ConnStringID];
                }


                // A connection with an SQLContext gets the context-aware DataManager, which also
                // takes the pre and post context SQL.
                if (userConfig.SQLContext == null)
                    dm = new DataManager(userConfig.ConnString, userConfig.DBType);
                else
                    dm = new DataManager(userConfig.ConnString, userConfig.DBType, true, userConfig.SQLContext, userConfig.PreSQLContext, userConfig.PostSQLContext);

                var result = SQLUtilities.DataTableToList(dm.DataSet(Encrypt.DeCrypt(CryptedSql), Page, PageSize).Tables[0], GlobalVars.ConfToken, false);

                if (!Util.IsBlank(ObjectName))
                    return SetTableDataKeys(result, ObjectName, RemoveKeys);
                return result;
            }
            catch (Exception)
            {
                return null;
            }
            finally
            {
                if ((dm != null))
                    dm.Close();
            }

        }


        /// <summary>
        /// Counts the records of the decrypted SQL on the same connection that GetPageList chooses.
        /// Any failure returns 0, so a failure looks the same as an empty result to the caller.
        /// </summary>
        public static int GetCount(string ObjectName, string CryptedSql, KeyValuePairs[] Filters, string ModuleName, string PageName)
        {
            var dm = (Data.DataManager)null;
            var Encrypt = new Encryption();
            try
            {
                Data.UserConnection userConfig;

                if (!Util.IsBlank(ObjectName))
                    userConfig = GlobalVars.ConfToken.UserSecurity.ConnectionStrings[GlobalVars.ConfToken.ObjectsConfiguration.Objects(ObjectName).ConnStringId];
                else
                {
                    string objectName = null;
                    var objectWhere = (string)null;
                    var module = OBRIVIA.UI.Utils.GetModuleInfo(ref objectName, ref objectWhere, ModuleName, PageName, null);
                    userConfig = GlobalVars.ConfToken.UserSecurity.ConnectionStrings[module.ConnStringID];
                }


                if (userConfig.SQLContext == null)
                    dm = new DataManager(userConfig.ConnString, userConfig.DBType);
                else
                    dm = new DataManager(userConfig.ConnString, userConfig.DBType, true, userConfig.SQLContext, userConfig.PreSQLContext, userConfig.PostSQLContext);

                return dm.RecordCount(Encrypt.DeCrypt(CryptedSql));
            }
            catch (Exception)
            {
                return 0;
            }
            finally
            {
                if ((dm != null))
                    dm.Close();
            }
        }


        /// <summary>
        /// Runs module SQL for one page on a named user connection and returns the first table.
        /// When OrderInfo has entries, an ORDER BY by column position is added, and that change is
        /// written back to the caller's sql. Failures are logged with the SQL and rethrown.
        /// </summary>
        private static DataTable RetrieveSqlData(ref string sql, string connStringId, int page, int pageSize, List<OBRIVIA.Objects.Settings.PropertyOrder> OrderInfo)
        {
            var dm = (Data.DataManager)null;
            try
            {
                Data.UserConnection userConfig;
                
                userConfig = GlobalVars.ConfToken.UserSecurity.ConnectionStrings[connStringId];

                if (userConfig.SQLContext == null)
                    dm = new DataManager(userConfig.ConnString, userConfig.DBType);
                else
                    dm = new DataManager(userConfig.ConnString, userConfig.DBType, true, userConfig.SQLContext, userConfig.PreSQLContext, userConfig.PostSQLContext);

                if (OrderInfo != null && OrderInfo.Count > 0)
                {
                    var table = new DataTable();
                    // TestSql fills table with the result columns, so order properties can be
                    // matched to column positions; if the test fails, its exception is thrown.
                    if (!dm.TestSql(sql, ref table))
                        throw dm.LastException;
                    var sb = new StringBuilder();
                    // Names are compared case-insensitively, and orders that match no column are
                    // skipped. Example: columns Id, Name, Date with Name ascending and Date
                    // descending give "2 ASC, 3 DESC".
                    foreach (var entityOrder in OrderInfo)
                        for (int i = 0; i <= table.Columns.Count - 1; i++)
                            if (entityOrder.PropertyName.ToLower() == table.Columns[i].ColumnName.ToLower())
                            {
                                if (!Util.IsBlank(sb.ToString()))
                                    sb.Append(", ");
                                sb.Append((i + 1).ToString() + (entityOrder.Asc ? " ASC" : " DESC"));
                            }

                    sql = SQLUtilities.addOrderBy(sql, sb.ToString());
                }
                var ds = dm.DataSet(sql, page, pageSize);
                dm.Close();

                // A missing data set becomes an error whose message is the key followed by the
                // SQL.
                if (ds == null)
                    throw new LocalizedException("ERRGETTEMPLALT" + sql, LocalizedException.SeverityTypes.ERROR);

                return ds.Tables[0];
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(
                            ex
                          , Sentinel.eErrorSeverity.ERROR
                          , "List"
                          , ""
                          , ""
                          , connStringId
                          , "retrieveSqlData"
                          , GlobalVars.ConfToken.UserSecurity.UserName
                          , GlobalVars.ConfToken.UserSecurity.UserId
                          , "Sql:" + sql
                  );
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
            finally
            {
                if ((dm != null))
                    dm.Close();
            }
        }


        /// <summary>
        /// Adds row-identity fields to every row and returns the same list. Each row gets its
        /// object name, an encrypted key filter, a token built from both, and ObjectId when the
        /// unique identifier column is present. With removeKey set, the key columns are removed
        /// after they are read.
        /// </summary>
        public static List<BaseCollection> SetTableDataKeys(List<BaseCollection> TableData, string ObjectName, bool removeKey)
        {
            var ConnString = "";
            try
            {
                var encrypt = new Encryption();

                object identifierField = null;
                // For a collection the identifier comes from the default child, while the key list
                // below is read from ObjectName's own configuration.
                if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    identifierField = GlobalVars.ConfToken.ObjectsConfiguration[GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild].UniqueIdentifier;
                else
                    identifierField = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].UniqueIdentifier;

                foreach (var row in TableData)
                {
                    var objectName = "";
                    ConnString = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].ConnStringId;
                    // A DataManager is created for each row only to read its quote characters for
                    // the filter format.
                    var dm = new DataManager(ConnString);

                    if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                        objectName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                    else
                        objectName = ObjectName;

                    object objectId = null;

                    // ObjectId is read only when an identifier is configured and the row has that
                    // column.
                    if (!(Util.IsBlank(identifierField) || !row.Keys.Contains(identifierField.ToString())))
                        objectId = row[identifierField.ToString()];

                    var sb = new StringBuilder();
                    var filter = (string)null;
                    // Each key becomes quote(table).quote(column)=value. Example: keys Id and Line
                    // give "(<table>.<Id>=v1 and <table>.<Line>=v2)" with the DataManager's
                    // quotes.
                    var format = dm.OpenQuote + "{0}" + dm.CloseQuote + "." + dm.OpenQuote + "{1}" + dm.CloseQuote + "={2}";

                    try
                    {
                        foreach (var kvp in GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Keys)
                        {
                            if (row.Keys.Contains(kvp.Key))
                            {
                                if (!Util.IsBlank(sb.ToString()))
                                    sb.Append(" and ");

                                var kvpValue = row[kvp.Key];

                                // Date values are converted to universal time before formatting.
                                // Values are always formatted with the MSSQL rules, whatever the
                                // connection type.
                                if (kvpValue.GetType().ToString().ToLower().Contains("date") && kvpValue != null )
                                {
                                    kvpValue = Convert.ToDateTime(kvpValue).ToUniversalTime();
                                }

                                sb.Append(string.Format(format, GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].TableName, kvp.Key, SQLUtilities.FormatField(kvpValue, flxDataManager.eDBType.MSSQL)));

                                if (removeKey)
                                    row.Remove(kvp.Key);
                            }
                            else
                            {
                                // If any key column is missing from the row, the whole filter is
                                // dropped, so the row never gets a partial key filter.
                                sb.Clear();
                                break;
                            }
                        }
                        filter = sb.ToString();
                        if (filter != "")
                            filter = "(" + filter + ")";
                    }
                    catch (Exception)
                    {
                        // Any error while building the filter gives an empty filter, but the row
                        // is still tagged below.
                        filter = "";
                    }

                    row.Add("FLxObjectCollection", objectName);
                    row.Add("FLxGridRowFilter", encrypt.Encrypt(filter));
                    // The token is built from the plain, unencrypted filter.
                    row.Add("FLxObjectToken", ObjectToken.Generate(objectName, filter));
                    if (!Util.IsBlank(objectId))
                        row.Add("ObjectId", objectId);
                }
                return TableData;
            }
            catch (Exception ex)
            {
                // The log records the connection id last read, which is empty if the failure came
                // before the row loop.
                Sentinel.logControllerErrors(
                            ex
                          , Sentinel.eErrorSeverity.ERROR
                          , "List"
                          , ObjectName
                          , ""
                          , ConnString
                          , "setTableDataKeys"
                          , GlobalVars.ConfToken.UserSecurity.UserName
                          , GlobalVars.ConfToken.UserSecurity.UserId
                          , ""
                  );
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }

        }

        /// <summary>
        /// Returns the unique identifier value of every row in the object's parent collection that
        /// matches ObjectWhere and AdditionalWhere, in query order. An empty result gives an empty
        /// array.
        /// </summary>
        public static object[] GetBagPage(string ObjectName, string ObjectWhere, string AdditionalWhere = "")
        {
            var parentname = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].ParentName;
            var objectIdKey = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].UniqueIdentifier;

            // Example: ObjectWhere "a=1" and AdditionalWhere "b=2" give "(a=1) and (b=2)". A blank
            // ObjectWhere gives AdditionalWhere alone.
            if (!Util.IsBlank(AdditionalWhere))
            {
                if (!Util.IsBlank(ObjectWhere))
                    ObjectWhere = "(" + ObjectWhere + ") and (" + AdditionalWhere + ")";
                else
                    ObjectWhere = AdditionalWhere;
            }

            var parentCollection = new EntityCollection(parentname, ObjectWhere, GlobalVars.ConfToken);
            var sql = parentCollection.GetIdentifierSQL();

            var dt = parentCollection.DataManager.DataTable(sql);
            // The size works out to exactly the row count.
            var returnBag = new object[dt.Rows.Count - 1 + 1];
            for (int x = 0; x <= (dt.Rows.Count - 1); x++)
                returnBag[x] = dt.Rows[x][objectIdKey];
            return returnBag;
        }


        /// <summary>
        /// Finds toolbar placeholders in the template's body, header and footer and in each group's
        /// header and footer, and loads each referenced toolbar once, keyed by toolbar id.
        /// </summary>
        public static TemplateToolbarCollection ParseToolbars(Objects.Settings.Template template, EntityCollection modCollection)
        {
            // Matches "{{...}}" with no "}}" inside. Because '.' does not match a newline, a
            // placeholder that spans lines is not found.
            var regex = new Regex("{{((?!}}).)*}}");
            var templateToolbarCollection = new TemplateToolbarCollection();
            // Keys only label the text each match came from: 0B, 0H and 0F for body, header and
            // footer, then "H" or "F" plus each group key.
            var bodyHeaderFooter = new BaseCollection
            {
                { "0B", regex.Matches(template.Body) },
                { "0H", regex.Matches(template.Header) },
                { "0F", regex.Matches(template.Footer) }
            };

            foreach (var group in template.GroupList)
            {
                bodyHeaderFooter.Add("H" + group.Key, regex.Matches(template.GroupList[group.Key].Header));
                bodyHeaderFooter.Add("F" + group.Key, regex.Matches(template.GroupList[group.Key].Footer));
            }

            foreach (var list in bodyHeaderFooter)
            {
                foreach (Match templElement in (IEnumerable)list.Value)
                {
                    // Example: "{{Tlbr-|abc}}" trims to "Tlbr-|abc", and the part after the first
                    // '|' gives the toolbar id "abc".
                    var matchValue = templElement.Value.TrimStart('{').TrimEnd('}');
                    if (matchValue.Contains("Tlbr-"))
                    {
                        var toolbarId = matchValue.Split('|')[1];
                        // A toolbar used several times in the template is loaded only once.
                        if (!templateToolbarCollection.Contains(toolbarId))
                        {
                            var toolbar = modCollection.GetToolBar(new ModuleToolbar(toolbarId, GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType, GlobalVars.ConfToken.UserSecurity));
                            var templateToolbarItem = new TemplateToolbar();
                            templateToolbarItem.ToolbarId = toolbarId;
                            templateToolbarItem.Toolbar = toolbar;
                            templateToolbarCollection.Add(toolbarId, templateToolbarItem);
                        }
                    }
                }
            }
            return templateToolbarCollection;
        }

        /// <summary>
        /// Serializable result shared by GetList and GetSearch. Which fields are filled depends on
        /// the path: Properties and the Can flags only in editlist mode, CurrentViewers only when
        /// module viewers are on, and TemplateToolbarCollection only when there is a collection.
        /// </summary>
        [Serializable]
        public class ListHelper
        {
            public OBRIVIA.Objects.Settings.Template Template;
            public OBRIVIA.Environment.ModulePager Pager;
            public OBRIVIA.Environment.ModuleToolbar Buttons;
            public OBRIVIA.Objects.Settings.SearchSettingsCollection SearchSettings;
            public OBRIVIA.Objects.Settings.UserSavedSearchesCollection SavedSearches;
            public OBRIVIA.Environment.ModuleToolbar RowButtons;
            public string ObjectName;
            /// <summary>
            /// The object a single row opens as: the collection's default child, or the object
            /// itself.
            /// </summary>
            public string ChildObjectName;
            /// <summary>
            /// In GetList this includes AdditionalWhere; in GetSearch it does not.
            /// </summary>
            public string ObjectWhere;
            public string Title;
            public bool Searcher;
            public OBRIVIA.Objects.Settings.ObjectPropertyCollection Properties;
            public OBRIVIA.Utilities.General.BaseCollection Presets;
            public bool CanInsert;
            public bool CanUpdate;
            public bool CanDelete;
            public OBRIVIA.Utilities.General.BaseCollection CurrentViewers;
            /// <summary>
            /// TemplateList and ViewList start empty so GetList can read their Count when no
            /// collection was built.
            /// </summary>
            public OBRIVIA.Utilities.General.BaseCollection TemplateList = new OBRIVIA.Utilities.General.BaseCollection();
            public OBRIVIA.Utilities.General.BaseCollection ViewList = new OBRIVIA.Utilities.General.BaseCollection();
            public OBRIVIA.Environment.TemplateToolbarCollection TemplateToolbarCollection;
        }
    }
}
