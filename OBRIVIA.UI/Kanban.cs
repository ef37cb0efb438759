/*
 * Builds the data behind a Kanban board view: the board's settings, its columns, the cards of one
 * related collection and the extras the page needs around them. GetKanban takes the module name
 * and reads the module entry's settings name. LoadKanbanSetting loads that named configuration,
 * and LoadKanbanSettingOrders adds its sort terms. GetKanban then resolves the board record from
 * the module's object and filter, reads the columns, finds the card collection under the board
 * record and reads the cards with the merged search and extra filters, plus toolbar, search
 * settings, title, stored order and viewers. GetKanbanColumn repeats the board resolution but
 * returns only the cards of one column. Both public methods read configuration through the static
 * GlobalVars.ConfToken and rethrow any failure wrapped in a LocalizedException.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using OBRIVIA.Data;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Filtering;
using OBRIVIA.flxDataManager;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Security;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;
using static OBRIVIA.UI.Kanban;

namespace OBRIVIA.UI
{

    /// <summary>
    /// Holds no state of its own; it groups the result types and the static methods that fill them.
    /// </summary>
    public class Kanban
    {
        #region "Helper Classes"

        /// <summary>
        /// Result object returned to the caller. GetKanban fills it; GetKanbanColumn sets only
        /// KanbanSettings and Cards and leaves every other field null.
        /// </summary>
        [Serializable]
        public class KanbanHelper
        {

            /// <summary>
            /// GetKanban sets this to null when the board record has no card relation; in that case
            /// only Columns is filled, so callers must test this field before reading the rest.
            /// </summary>
            public KanbanSettingsHelper KanbanSettings;

            /// <summary>
            /// Rows of the ColumnViewName view read from the board record, with 0 and 5000 passed
            /// as the bounds to GetDataView.
            /// </summary>
            public List<BaseCollection> Columns;

            /// <summary>
            /// Rows of the CardViewName view read from the card collection, filtered by the search
            /// and extra conditions and sorted by SettingOrders.
            /// </summary>
            public List<BaseCollection> Cards;

            /// <summary>
            /// Copied from the card collection's ParentDefaults.
            /// </summary>
            public BaseCollection Defaults;

            public string Title;

            public string Descrip;

            /// <summary>
            /// The board record's key field values joined with "_", for example keys 12 and A give
            /// "12_A". Together with the settings name it selects the stored flxApp_Kanban row.
            /// </summary>
            public string BoardId;

            /// <summary>
            /// Taken from flxApp_Kanban_Order of the stored row; it stays null when no row exists
            /// for this settings name and board id.
            /// </summary>
            public string BoardOrder;

            public ModuleToolbar Buttons;

            public string FilterObjectName;

            /// <summary>
            /// The collection's own Where combined with the search and extra filters. The card
            /// query itself only receives the search and extra part.
            /// </summary>
            public string FilterObjectWhere;

            public SearchSettingsCollection SearchSettings;

            public UserSavedSearchesCollection SavedSearches;

            /// <summary>
            /// Filled only when the module entry has ModuleViewers set to true.
            /// </summary>
            public BaseCollection CurrentViewers;
        }

        /// <summary>
        /// One row of flxApp_KanbanSettings mapped by LoadKanbanSetting. The title, description and
        /// card templates are passed through TranslateMarker, and EndBoxText through Translate.
        /// </summary>
        public class KanbanSettingsHelper
        {

            public string KanbanSettingsName;

            public string BoardTitleTemplate;

            public string BoardDescripTemplate;

            public string BoardObjectName;

            public string ColumnViewName;

            public string ColumnDescripField;

            public string ColumnIdField;

            public string ColumnCssClassField;

            public string ColumnIconIdField;

            /// <summary>
            /// The ParentName configured for this object names the relation on the board record
            /// that holds the cards.
            /// </summary>
            public string CardObjectName;

            public string CardViewName;

            public string CardIdField;

            /// <summary>
            /// Card table column that GetKanbanColumn compares with the requested ColumnId.
            /// </summary>
            public string CardColumnIdField;

            public string CardDescripField;

            public string CardContentTemplate;

            public string onChangeColumnProcess;

            public string onCardClick;

            public string EndBoxLastState;

            public string EndBoxProcess;

            public string EndBoxText;

            public string EndBoxIconName;

            public string EndBoxCssClass;

            /// <summary>
            /// Sort terms joined into the ORDER BY text in list order, which is the order the rows
            /// come back from a query that has no ORDER BY of its own.
            /// </summary>
            public List<KanbanSettingOrdersHelper> SettingOrders;
        }

        /// <summary>
        /// One sort term: the field, the direction text appended after it, and a numeric Order
        /// value.
        /// </summary>
        public class KanbanSettingOrdersHelper
        {

            public string OrderField;

            /// <summary>
            /// Public backing field of Order, so reading or writing either one touches the same
            /// value.
            /// </summary>
            public int _Order;

            public int Order
            {
                get
                {
                    return _Order;
                }
                set
                {
                    _Order = value;
                }
            }

            /// <summary>
            /// Appended verbatim after OrderField when the ORDER BY text is built.
            /// </summary>
            public string OrderType;
        }

        #endregion
        #region "Public Methods" 

        /// <summary>
        /// Resolves the module's board record and returns its columns and cards along with search,
        /// toolbar, title and viewer data. ObjectName and ObjectWhere identify the record being
        /// viewed and can feed "$self", "$record" and "%~" placeholders in the module's object
        /// settings. AdditionalWhere and the saved search narrow the cards.
        /// </summary>
        public static KanbanHelper GetKanban(string ObjectName, string ObjectWhere, string ModuleName, string AdditionalWhere, object searchId, filterHelper[] filterValues)
        {
            try
            {

                KanbanHelper helper = new KanbanHelper();

                // The module entry supplies the settings name, the board object and filter, the
                // toolbar and the viewers flag.
                ModuleDefinition MenuEntry = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName, null);

                // Without a settings name there is no board layout to load, so the call stops
                // here.
                if (Util.IsBlank(MenuEntry.KanbanSettingsName))
                {
                    throw new LocalizedException("KanbanViewError", LocalizedException.SeverityTypes.Error);
                }

                // Obtener la configuración del viaje
                helper.KanbanSettings = LoadKanbanSetting(MenuEntry.KanbanSettingsName);


                // Obtener las columnas del viaje
                string ViewObjectName = ObjectName;

                // A collection object is replaced by its DefaultChild so that placeholders are
                // resolved against a single record type.
                if (!Util.IsBlank(ObjectName) && GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    ViewObjectName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                }

                // Null is turned into an empty string so the "$record" substitution and the
                // EntityObject built from it receive a string.
                if (ObjectWhere == null) { ObjectWhere = ""; }

                // The module's ObjectName and ObjectFilter say which record the board is; both
                // must be set.
                string DependantObject = MenuEntry.ObjectName;
                string DependantObjectFilter = MenuEntry.ObjectFilter;

                if (Util.IsBlank(DependantObject) || Util.IsBlank(DependantObjectFilter))
                {
                    throw new LocalizedException("NoObjectConfigInTheModuleGen", LocalizedException.SeverityTypes.Error);
                }

                // "$self", matched case-insensitively, makes the viewed object (after the
                // DefaultChild swap) the board object.
                if (DependantObject.ToLower() == "$self")
                {
                    DependantObject = ViewObjectName;
                }

                // "$record" makes the caller's ObjectWhere the board filter.
                if (DependantObjectFilter.ToLower() == "$record")
                {
                    DependantObjectFilter = ObjectWhere;
                }

                // "%~" placeholders are filled from the viewed record when one is named, and
                // otherwise from the user's default variables.
                if (DependantObject.Contains("%~") || DependantObjectFilter.Contains("%~"))
                {
                    if (!Util.IsBlank(ViewObjectName))
                    {
                        // Loads the viewed record so that ParseString can fill the placeholders
                        // from its values.
                        EntityObject EntityObject = new EntityObject(ViewObjectName, ObjectWhere, GlobalVars.ConfToken);

                        if (DependantObject.Contains("%~"))
                        {
                            DependantObject = EntityObject.ParseString(DependantObject, false);
                        }

                        if (DependantObjectFilter.Contains("%~"))
                        {
                            DependantObjectFilter = EntityObject.ParseString(DependantObjectFilter, false);
                        }

                    }
                    else
                    {
                        if (DependantObject.Contains("%~")) { DependantObject = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(DependantObject); }
                        if (DependantObjectFilter.Contains("%~")) { DependantObjectFilter = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(DependantObjectFilter); }
                    }
                }

                // The board record; its related collections and key fields drive the rest of the
                // method.
                EntityObject Entity = new EntityObject(DependantObject, DependantObjectFilter, GlobalVars.ConfToken);

                // Columns are read before the card relation is checked, so the early return below
                // still carries them.
                helper.Columns = SQLUtilities.DataTableToList(Entity.GetDataView(helper.KanbanSettings.ColumnViewName, 0, 5000), GlobalVars.ConfToken);

                // The card object's ParentName is the name of the relation on the board record
                // that holds the cards.
                string tripCardCol = GlobalVars.ConfToken.ObjectsConfiguration[helper.KanbanSettings.CardObjectName].ParentName;

                // A board without this relation is not an error here. The helper comes back with
                // KanbanSettings null and Columns filled, and nothing else is set.
                if (!Entity.RelatedObjects().ContainsKey(tripCardCol))
                {
                    helper.KanbanSettings = null;

                    return helper;
                }

                // Obtener el colection del viaje
                EntityCollection EntityCollection = Entity.RelatedObjects(tripCardCol);

                // Obtener el Id del viaje
                StringBuilder Id = new StringBuilder();
                // The separator is added only once Id is non-empty, so the first key gets none. If
                // the first value is empty, the second value is appended with no separator, so ""
                // and 7 give "7".
                foreach (string keyfield in Entity.Configuration.KeyFields)
                {
                    if (!Util.IsBlank(Id.ToString()))
                    {
                        Id.Append("_");
                    }
                    Id.Append(Entity[keyfield].ToString());
                }

                helper.BoardId = Id.ToString();

                // Obtener la configuración pesistiva del viaje
                EntityObject kanbanAdap = new EntityObject("flxApp_Kanban", $"flxApp_Kanban_KanbanSettings = '{helper.KanbanSettings.KanbanSettingsName.Replace("'", "''")}' AND flxApp_Kanban_BoardId = '{helper.BoardId.Replace("'", "''")}'", Entity.ConfToken);

                // IsNew means no stored row matched this settings name and board id; both values
                // had quotes doubled inside the filter built above.
                if (!kanbanAdap.IsNew)
                {
                    helper.BoardOrder = kanbanAdap["flxApp_Kanban_Order"].ToString();
                }

                // Obtener las tarjetas del viaje
                string sWhere = "";
                // TripCardsWhere starts from the collection's own Where and only feeds
                // FilterObjectWhere. sWhere collects just the search and extra conditions for the
                // card query.
                string TripCardsWhere = EntityCollection.Where;
                string order = "";

                // A saved search applies only when searchId is not blank and filterValues is not
                // null.
                if (!Util.IsBlank(searchId) && filterValues != null)
                {
                    // Loads the saved search row to read its AppliesTo value. FormatField renders
                    // the id as a SQL Server string literal.
                    EntityObject search = new EntityObject("flxFilter_Searches", "flxFilter_Searches_Id = " + SQLUtilities.FormatField(typeof(System.String), searchId, eDBType.SQLServer, true, true, ""), GlobalVars.ConfToken);

                    sWhere = Search.GetSearchWhere(searchId.ToString(), search["flxFilter_Searches_AppliesTo"].ToString(), filterValues, EntityCollection.Name, GlobalVars.ConfToken.UserSecurity.UserId);

                    if (!Util.IsBlank(sWhere))
                    {
                        if (Util.IsBlank(TripCardsWhere))
                        {
                            TripCardsWhere = sWhere;
                        }
                        else
                        {
                            // Both parts are wrapped, so "A=1" and "B=2" give "(A=1) AND (B=2)".
                            TripCardsWhere = "(" + TripCardsWhere + ") AND (" + sWhere + ")";
                        }
                    }

                }

                // The extra condition is added to both strings. The existing text is not wrapped
                // again, so the example above becomes "(A=1) AND (B=2) AND (C=3)".
                if (!Util.IsBlank(AdditionalWhere))
                {
                    if (Util.IsBlank(TripCardsWhere))
                    {
                        TripCardsWhere = AdditionalWhere;
                    }
                    else
                    {
                        TripCardsWhere = TripCardsWhere + " AND (" + AdditionalWhere + ")";
                    }

                    if (Util.IsBlank(sWhere))
                    {
                        sWhere = AdditionalWhere;
                    }
                    else
                    {
                        sWhere = sWhere + " AND (" + AdditionalWhere + ")";
                    }

                }

                // Builds the ORDER BY text as " Field Type" per term, with a comma after each term
                // but the last. For example, Prio DESC then Name ASC give " Prio DESC, Name ASC".
                if (!Util.IsBlank(helper.KanbanSettings.SettingOrders))
                {
                    foreach (KanbanSettingOrdersHelper settingOrder in helper.KanbanSettings.SettingOrders)
                    {
                        if (settingOrder == helper.KanbanSettings.SettingOrders.Last())
                        {
                            order = order + " " + settingOrder.OrderField + " " + settingOrder.OrderType;
                        }
                        else
                        {
                            order = order + " " + settingOrder.OrderField + " " + settingOrder.OrderType + ",";
                        }
                    }
                }

                // Añadir los botones de ese formulario de la forma adecuada, igual que en el MNU se utilizaba el GetToolbar de la colección.

                if (MenuEntry.Toolbar != null && EntityCollection != null)
                {
                    // Buttons stays null when the module entry has no toolbar.
                    helper.Buttons = EntityCollection.GetToolBar(MenuEntry.Toolbar);
                }

                // Search
                helper.FilterObjectName = EntityCollection.Name;
                helper.FilterObjectWhere = TripCardsWhere;
                // Falls back to an empty settings collection when the card collection has no name.
                helper.SearchSettings = !Util.IsBlank(EntityCollection.Name) ? List.LoadFilters(EntityCollection.Name) : new SearchSettingsCollection();

                helper.SavedSearches = List.LoadUserSavedSearches(EntityCollection.Name);

                // The card query gets sWhere and the built order, not TripCardsWhere.
                helper.Cards = SQLUtilities.DataTableToList(EntityCollection.GetDataView(helper.KanbanSettings.CardViewName, 0, 5000, sWhere, order), GlobalVars.ConfToken);

                // Defaults
                helper.Defaults = EntityCollection.ParentDefaults;

                // Title & Descrip
                helper.Title = Entity.ParseString(helper.KanbanSettings.BoardTitleTemplate, false);
                // The templates were already translated in LoadKanbanSetting; here their
                // placeholders are filled from the board record.
                helper.Descrip = Entity.ParseString(helper.KanbanSettings.BoardDescripTemplate, false);

                // Registers or reads the current viewers of this module and record for the user.
                if (!Util.IsBlank(MenuEntry) && MenuEntry.ModuleViewers == true)
                {
                    BaseCollection myviewers = Page.GetSetModuleViewers(GlobalVars.ConfToken.UserSecurity.UserId, ModuleName, ObjectName, ObjectWhere, false);
                    helper.CurrentViewers = new BaseCollection();
                    helper.CurrentViewers = myviewers;
                }


                return helper;

            }
            catch (Exception ex)
            {
                // Every exception, including the LocalizedExceptions thrown above, is wrapped
                // again in a new LocalizedException.
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Resolves the board record exactly as GetKanban does, but returns only the settings and
        /// the cards whose column field equals ColumnId. Columns, toolbar, search data and title
        /// are not read here.
        /// </summary>
        public static KanbanHelper GetKanbanColumn(string ObjectName, string ObjectWhere, string ModuleName, string AdditionalWhere, string ColumnId, object searchId, filterHelper[] filterValues)
        {
            try
            {
                KanbanHelper helper = new KanbanHelper();

                ModuleDefinition MenuEntry = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName, null);

                if (Util.IsBlank(MenuEntry.KanbanSettingsName))
                {
                    throw new LocalizedException("KanbanViewError", LocalizedException.SeverityTypes.Error);
                }

                // Obtener la configuración del viaje
                helper.KanbanSettings = LoadKanbanSetting(MenuEntry.KanbanSettingsName);


                // Obtener las columnas del viaje
                string ViewObjectName = ObjectName;

                if (!Util.IsBlank(ObjectName) && GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    ViewObjectName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                }

                if (ObjectWhere == null) { ObjectWhere = ""; }

                string DependantObject = MenuEntry.ObjectName;
                string DependantObjectFilter = MenuEntry.ObjectFilter;

                if (Util.IsBlank(DependantObject) || Util.IsBlank(DependantObjectFilter))
                {
                    throw new LocalizedException("NoObjectConfigInTheModuleGen", LocalizedException.SeverityTypes.Error);
                }

                if (DependantObject.ToLower() == "$self")
                {
                    DependantObject = ViewObjectName;
                }

                if (DependantObjectFilter.ToLower() == "$record")
                {
                    DependantObjectFilter = ObjectWhere;
                }

                if (DependantObject.Contains("%~") || DependantObjectFilter.Contains("%~"))
                {
                    if (!Util.IsBlank(ViewObjectName))
                    {
                        EntityObject EntityObject = new EntityObject(ViewObjectName, ObjectWhere, GlobalVars.ConfToken);

                        if (DependantObject.Contains("%~"))
                        {
                            DependantObject = EntityObject.ParseString(DependantObject, false);
                        }

                        if (DependantObjectFilter.Contains("%~"))
                        {
                            DependantObjectFilter = EntityObject.ParseString(DependantObjectFilter, false);
                        }

                    }
                    else
                    {
                        if (DependantObject.Contains("%~")) { DependantObject = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(DependantObject); }
                        if (DependantObjectFilter.Contains("%~")) { DependantObjectFilter = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(DependantObjectFilter); }
                    }
                }

                EntityObject Entity = new EntityObject(DependantObject, DependantObjectFilter, GlobalVars.ConfToken);

                string tripCardCol = GlobalVars.ConfToken.ObjectsConfiguration[helper.KanbanSettings.CardObjectName].ParentName;

                // Unlike GetKanban, a missing card relation throws here instead of returning a
                // partial result.
                if (!Entity.RelatedObjects().ContainsKey(tripCardCol))
                {
                    throw new LocalizedException("Collection " + helper.KanbanSettings.ColumnViewName + " does not exist in model " + Entity.Name, LocalizedException.SeverityTypes.Error);
                }

                // Obtener el colection del viaje
                EntityCollection EntityCollection = Entity.RelatedObjects(tripCardCol);
                // Its TableName qualifies CardColumnIdField in the column filter built next. For
                // example, table Cards, field Status and id O'K give "Cards.Status = 'O''K'". A
                // null ColumnId is compared with an empty string.
                ObjectSettings CardSettingsConfiguration = GlobalVars.ConfToken.ObjectsConfiguration[helper.KanbanSettings.CardObjectName];

                // Obtener las tarjetas del viaje
                string sWhere = CardSettingsConfiguration.TableName + "." + helper.KanbanSettings.CardColumnIdField + " = '" + (ColumnId ?? "").Replace("'", "''") + "'";
                string order = "";

                if (!Util.IsBlank(searchId) && filterValues != null)
                {
                    EntityObject search = new EntityObject("flxFilter_Searches", "flxFilter_Searches_Id = " + SQLUtilities.FormatField(typeof(System.String), searchId, eDBType.SQLServer, true, true, ""), GlobalVars.ConfToken);

                    string searchWhere = Search.GetSearchWhere(searchId.ToString(), search["flxFilter_Searches_AppliesTo"].ToString(), filterValues, EntityCollection.Name, GlobalVars.ConfToken.UserSecurity.UserId);

                    // sWhere always holds the column filter at this point, so a non-blank search
                    // gives "Cards.Status = 'X' AND (search)", and a blank search leaves the
                    // column filter alone.
                    sWhere = Util.IsBlank(searchWhere) ? sWhere : Util.IsBlank(sWhere) ? searchWhere : sWhere + " AND (" + searchWhere + ")";
                }

                // The extra condition is appended after the column and search filters.
                if (!Util.IsBlank(AdditionalWhere))
                {
                    if (Util.IsBlank(sWhere))
                    {
                        sWhere = AdditionalWhere;
                    }
                    else
                    {
                        sWhere = sWhere + " AND (" + AdditionalWhere + ")";
                    }

                }

                // Same ORDER BY construction as in GetKanban.
                if (!Util.IsBlank(helper.KanbanSettings.SettingOrders))
                {
                    foreach (KanbanSettingOrdersHelper settingOrder in helper.KanbanSettings.SettingOrders)
                    {
                        if (settingOrder == helper.KanbanSettings.SettingOrders.Last())
                        {
                            order = order + " " + settingOrder.OrderField + " " + settingOrder.OrderType;
                        }
                        else
                        {
                            order = order + " " + settingOrder.OrderField + " " + settingOrder.OrderType + ",";
                        }
                    }
                }

                // Uses the same view and bounds as the full board, restricted to the one column.
                helper.Cards = SQLUtilities.DataTableToList(EntityCollection.GetDataView(helper.KanbanSettings.CardViewName, 0, 5000, sWhere, order), GlobalVars.ConfToken);

                return helper;

            }
            catch (Exception ex)
            {
                // Failures reach the caller as a LocalizedException.
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        #endregion

        #region "Private Methods"

        /// <summary>
        /// Reads the named settings row with a parameterized query on the default security
        /// connection. Only Rows[0] is read, so extra rows are ignored and a missing name throws
        /// IndexOutOfRangeException, which the public callers wrap.
        /// </summary>
        private static KanbanSettingsHelper LoadKanbanSetting(string KanbanSettingsName)
        {

            Translator Translator = new Translator();
            DataTable KanbanSettings = new DataTable();
            DataManager DataMgr = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[SecurityProvider.DefaultSecurityConnection]);

            System.String SQLStr = "SELECT [flxApp_KanbanSettings_Name], " +
                                    "[flxApp_KanbanSettings_BoardTitleTemplate], " +
                                    "	[flxApp_KanbanSettings_BoardDescripTemplate], " +
                                    "	[flxApp_KanbanSettings_BoardObjectName], " +
                                    "	[flxApp_KanbanSettings_ColumnViewName], " +
                                    "	[flxApp_KanbanSettings_ColumnDescripField], " +
                                    "	[flxApp_KanbanSettings_ColumnIdField], " +
                                    "	[flxApp_KanbanSettings_ColumnCssClassField], " +
                                    "	[flxApp_KanbanSettings_ColumnIconIdField], " +
                                    "	[flxApp_KanbanSettings_CardObjectName], " +
                                    "	[flxApp_KanbanSettings_CardViewName], " +
                                    "	[flxApp_KanbanSettings_CardIdField], " +
                                    "	[flxApp_KanbanSettings_CardColumnIdField], " +
                                    "	[flxApp_KanbanSettings_CardDescripField], " +
                                    "	[flxApp_KanbanSettings_CardContentTemplate], " +
                                    "	[flxApp_KanbanSettings_onChangeColumnProcess], " +
                                    "	[flxApp_KanbanSettings_onCardClick], " +
                                    "	[flxApp_KanbanSettings_EndBoxLastState], " +
                                    "	[flxApp_KanbanSettings_EndBoxProcess], " +
                                    "	[flxApp_KanbanSettings_EndBoxText], " +
                                    "	[flxApp_KanbanSettings_EndBoxIconName], " +
                                    "	[flxApp_KanbanSettings_EndBoxCssClass] " +
                                    " FROM [flxApp_KanbanSettings] WHERE [flxApp_KanbanSettings_Name] = @flxApp_KanbanSettings_Name";

            BaseCollection paramarray = new BaseCollection();


            paramarray.Add("@flxApp_KanbanSettings_Name", KanbanSettingsName);

            // Fills the DataTable passed by reference.
            DataMgr.ExecuteStoredResult(SQLStr, paramarray, ref KanbanSettings);


            // Maps each column to a field and translates the templates and the end-box text. It
            // also runs a second query through LoadKanbanSettingOrders for the sort terms.
            return new KanbanSettingsHelper() { KanbanSettingsName = KanbanSettings.Rows[0]["flxApp_KanbanSettings_Name"].ToString(), BoardTitleTemplate = Translator.TranslateMarker(KanbanSettings.Rows[0]["flxApp_KanbanSettings_BoardTitleTemplate"].ToString()), BoardDescripTemplate = Translator.TranslateMarker(KanbanSettings.Rows[0]["flxApp_KanbanSettings_BoardDescripTemplate"].ToString()), BoardObjectName = KanbanSettings.Rows[0]["flxApp_KanbanSettings_BoardObjectName"].ToString(), ColumnViewName = KanbanSettings.Rows[0]["flxApp_KanbanSettings_ColumnViewName"].ToString(), ColumnDescripField = KanbanSettings.Rows[0]["flxApp_KanbanSettings_ColumnDescripField"].ToString(), ColumnIdField = KanbanSettings.Rows[0]["flxApp_KanbanSettings_ColumnIdField"].ToString(), ColumnCssClassField = KanbanSettings.Rows[0]["flxApp_KanbanSettings_ColumnCssClassField"].ToString(), ColumnIconIdField = KanbanSettings.Rows[0]["flxApp_KanbanSettings_ColumnIconIdField"].ToString(), CardObjectName = KanbanSettings.Rows[0]["flxApp_KanbanSettings_CardObjectName"].ToString(), CardViewName = KanbanSettings.Rows[0]["flxApp_KanbanSettings_CardViewName"].ToString(), CardIdField = KanbanSettings.Rows[0]["flxApp_KanbanSettings_CardIdField"].ToString(), CardColumnIdField = KanbanSettings.Rows[0]["flxApp_KanbanSettings_CardColumnIdField"].ToString(), CardDescripField = KanbanSettings.Rows[0]["flxApp_KanbanSettings_CardDescripField"].ToString(), CardContentTemplate = Translator.TranslateMarker(KanbanSettings.Rows[0]["flxApp_KanbanSettings_CardContentTemplate"].ToString()) , onChangeColumnProcess = KanbanSettings.Rows[0]["flxApp_KanbanSettings_onChangeColumnProcess"].ToString(), onCardClick = KanbanSettings.Rows[0]["flxApp_KanbanSettings_onCardClick"].ToString(), EndBoxLastState = KanbanSettings.Rows[0]["flxApp_KanbanSettings_EndBoxLastState"].ToString(), EndBoxProcess = KanbanSettings.Rows[0]["flxApp_KanbanSettings_EndBoxProcess"].ToString(), EndBoxText = Translator.Translate(KanbanSettings.Rows[0]["flxApp_KanbanSettings_EndBoxText"].ToString()), EndBoxIconName = KanbanSettings.Rows[0]["flxApp_KanbanSettings_EndBoxIconName"].ToString(), EndBoxCssClass = KanbanSettings.Rows[0]["flxApp_KanbanSettings_EndBoxCssClass"].ToString(), SettingOrders = LoadKanbanSettingOrders(KanbanSettingsName) };

        }

        /// <summary>
        /// Returns one sort term per row of flxApp_KanbanSettingsOrders for the name, or an empty
        /// list when there are none.
        /// </summary>
        private static List<KanbanSettingOrdersHelper> LoadKanbanSettingOrders(string KanbanSettingsName)
        {

            Translator Translator = new Translator();
            DataTable KanbanSettingsOrders = new DataTable();
            List<KanbanSettingOrdersHelper> ListOrders = new List<KanbanSettingOrdersHelper>();
            DataManager DataMgr = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[SecurityProvider.DefaultSecurityConnection]);

            System.String SQLStr = "SELECT " + "[flxApp_KanbanSettingsOrders_Field], " + "[flxApp_KanbanSettings_Order], " + "[flxApp_KanbanSettingsOrders_Type] " + " FROM [flxApp_KanbanSettingsOrders] WHERE [flxApp_KanbanSettings_Name] = @flxApp_KanbanSettings_Name";

            BaseCollection paramarray = new BaseCollection();


            paramarray.Add("@flxApp_KanbanSettings_Name", KanbanSettingsName);
            
            DataMgr.ExecuteStoredResult(SQLStr, paramarray, ref KanbanSettingsOrders);

            foreach (DataRow item in KanbanSettingsOrders.Rows)
            {
                // The cast to int unboxes the value, so a DBNull or a non-int numeric column
                // throws InvalidCastException.
                ListOrders.Add(new KanbanSettingOrdersHelper() { OrderField = item["flxApp_KanbanSettingsOrders_Field"].ToString(), OrderType = item["flxApp_KanbanSettingsOrders_Type"].ToString(), Order = (int)item["flxApp_KanbanSettings_Order"]});

            }

            return ListOrders;

        }

        #endregion
    }
}
