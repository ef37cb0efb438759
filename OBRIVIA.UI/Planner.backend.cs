/*
 * Assembles everything a planner screen needs from configuration tables. That covers the planner's
 * modes and card types, the grouping rows shown in the first column, the dated cards in the
 * visible range, and the draggable items that can be dropped onto the grid. GetPlannerConfig is
 * the entry point: it resolves the module's object and filter, expands user variables, merges
 * search filters and computes a week or month range. It then loads modes through ListPlannerModes,
 * which calls ListModeCards for each mode, and fills rows and cards for the initial mode.
 * GetCellListCards and GetCardModeDraggableCards serve narrower refreshes, and every card table
 * passes through Merge_Settings so its columns are lower-case.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using OBRIVIA.UI;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Localization;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Filtering;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using System.Linq;
using System.Data;
using OBRIVIA.Utilities.Cryptography;
using OBRIVIA.Web;
using System.Data.Common;

namespace OBRIVIA.UI
{
    /// <summary>
    /// Static entry points plus the serializable shapes they return; all data access goes through
    /// GlobalVars.ConfToken and the connections it names.
    /// </summary>
    public class Planner
    {

        /// <summary>
        /// Result of GetPlannerConfig. When the planner has no modes, or the chosen mode has no
        /// card types, only PlannerId, PlannerModes and ErrorMessage are filled and the rest keep
        /// their defaults.
        /// </summary>
        [Serializable]
        public class PlannerSettings
        {
            public string PlannerId { get; set; }
            public string PlannerName { get; set; }
            public string PlannerObject { get; set; }
            public string PlannerWhere { get; set; }
            public string TimeMode { get; set; }
            public string PlannerTitle { get; set; }
            public bool MonthView { get; set; }
            public string PlannerInitMode { get; set; }
            public DateTime PlannerInitDate { get; set; }
            public DateTime StartDate { get; set; }
            public DateTime EndDate { get; set; }
            public List<PlannerModeSettings> PlannerModes { get; set; }
            public int PageSize { get; set; }
            public ModuleToolbar Toolbar { get; set; }
            public string CollectionName { get; set; }
            public SearchSettingsCollection SearchSettings { get; set; }
            public List<BaseCollection> ItemGroups { get; set; }
            public CardsData Items { get; set; }
            /// <summary>
            /// A public field rather than a property; it is assigned only in the two error branches
            /// of GetPlannerConfig, so a null value means the planner data was loaded.
            /// </summary>
            public string ErrorMessage;
        }

        /// <summary>
        /// One planner mode as built by ListPlannerModes from a modes row; the FirstCol members
        /// describe the grouping rows, and the Details members are filled only when Details is
        /// true.
        /// </summary>
        [Serializable]
        public class PlannerModeSettings
        {
            public string ModeId { get; set; }
            public string PlannerId { get; set; }
            public string ModeName { get; set; }
            public string ModeTitleTemplate { get; set; }
            /// <summary>
            /// Stored lower-cased by ListPlannerModes.
            /// </summary>
            public string FirstColObject { get; set; }
            public string FisrtColViewName { get; set; }
            /// <summary>
            /// Stored lower-cased so it matches the lower-cased column names returned by
            /// GetFirstColumnList.
            /// </summary>
            public string FirstColId { get; set; }
            public string FirstColTemplate { get; set; }
            public PlannerEntityConfiguration FirstColEntityConfiguration { get; set; }
            public bool Details { get; set; }
            public string DetailsCollection { get; set; }
            public string DetailsView { get; set; }
            public string DetailsTemplate { get; set; }
            public string CellMenuTemplate { get; set; }
            public string DayMenuTemplate { get; set; }
            /// <summary>
            /// Card types of this mode, sorted by Order in ListModeCards.
            /// </summary>
            public List<ModesCardsSettings> CardsMode { get; set; }
        }
        /// <summary>
        /// One card type of a mode as built by ListModeCards. The Draggable members and
        /// OnAddFunction are set only when the card row is draggable, and EditableTarget only when
        /// it is editable.
        /// </summary>
        [Serializable]
        public class ModesCardsSettings
        {
            public string ModeCardId { get; set; }
            public string PlannerModeId { get; set; }
            public string CardColName { get; set; }
            public string CardViewName { get; set; }
            public string CardId { get; set; }
            public PlannerEntityConfiguration CardEntityConfiguration { get; set; }
            /// <summary>
            /// Field names in this class are stored lower-cased so they match the columns produced
            /// by Merge_Settings and the draggable queries.
            /// </summary>
            public string CardRowId { get; set; }
            public string CardDateField { get; set; }
            public string CardTemplate { get; set; }
            public string CardClassNameField { get; set; }
            public string CardStyleField { get; set; }
            public bool Draggables { get; set; }
            public string DraggableCollection { get; set; }
            public string DraggableViewName { get; set; }
            public string DraggableObjectId { get; set; }
            public string DraggableTitle { get; set; }
            public string DraggableTemplate { get; set; }
            public bool DraggablesRefresh { get; set; }
            public PlannerEntityConfiguration DraggableEntityConfiguration { get; set; }
            public string OnAddFunction { get; set; }
            public string OnMoveFunction { get; set; }
            public string OnDeleteFunction { get; set; }
            public int Order { get; set; }
            public bool Active { get; set; }
            public bool Editable { get; set; }
            public string EditableTarget { get; set; }
        }
        /// <summary>
        /// Both lists start empty. GetCellListCards sets ItemsDraggable to null and
        /// GetCardModeDraggableCards sets Items to null, so callers of those two must handle null.
        /// </summary>
        [Serializable]
        public class CardsData
        {
            public List<BaseCollection> ItemsDraggable { get; set; } = new List<BaseCollection>();
            public List<BaseCollection> Items { get; set; } = new List<BaseCollection>();
        }

        /// <summary>
        /// Snapshot of one object's configuration combined with the current user's rights on it;
        /// every property is read-only and set once in the constructor.
        /// </summary>
        public class PlannerEntityConfiguration
        {
            public string ObjectName { get; }
            public string CollectionName { get; }
            public string Descrip { get; }
            public string Icon { get; }
            public string TableName { get; }
            public ArrayList ObjectKeys { get; }
            public bool CanInsert { get; }
            public bool CanUpdate { get; }
            public bool CanDelete { get; }

            /// <summary>
            /// Looks the object up in the configuration by name and copies its parent collection,
            /// description, icon, table and key fields. Each Can flag is true only when the object
            /// permits the action and the user security check agrees. The checks are passed null
            /// context arguments, so they are made for the object as a whole rather than for one
            /// record. Any exception during the lookup or the checks is rethrown wrapped in a
            /// LocalizedException.
            /// </summary>
            public PlannerEntityConfiguration(string ObjectName)
            {
                try
                {
                    this.ObjectName = ObjectName;
                    ObjectSettings objectSettings = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName];
                    CollectionName = objectSettings.ParentName;
                    Descrip = objectSettings.Description;
                    Icon = objectSettings.IconClass;
                    TableName = objectSettings.TableName;
                    ObjectKeys = objectSettings.KeyFields;
                    // The && short-circuits, so the user security is consulted only when the
                    // object itself allows the action.
                    CanInsert = objectSettings.CanInsert && GlobalVars.ConfToken.UserSecurity.CanInsertObject(objectSettings, null, null, null);
                    CanUpdate = objectSettings.CanUpdate && GlobalVars.ConfToken.UserSecurity.CanUpdateObject(objectSettings, null, null);
                    CanDelete = objectSettings.CanDelete && GlobalVars.ConfToken.UserSecurity.CanDeleteObject(objectSettings, null, null);
                }
                catch (Exception e)
                {
                    throw new LocalizedException(e, "Error loading planner object configuration", LocalizedException.SeverityTypes.Error, null);
                }
            }
        }

        /// <summary>
        /// Builds the full PlannerSettings for a module page. ObjectName and ObjectWhere may be
        /// rewritten by the module lookup. AdditionalWhere and DraggableFilter reach only the card
        /// queries, and GroupsFilter only the grouping-row query. PlannerInitDate is a date string
        /// parsed with DateTime.Parse. A blank PlannerInitMode or TimeMode falls back to the first
        /// mode or to week.
        /// </summary>
        public static PlannerSettings GetPlannerConfig(string ObjectName, string ObjectWhere, string ModuleName, string PageName, string AdditionalWhere, string GroupsFilter, string DraggableFilter, string PlannerInitDate, string PlannerInitMode, filterHelper[] FilterValues, object SearchId, string TimeMode = "week", KeyValuePairs[] Defaults = null)
        {
            DataManager dataManager = new DataManager(GlobalVars.ConfToken.ConnStringId);
            Translator trans = new Translator();
            try
            {
                Encryption fenc = new Encryption();
                PlannerSettings plannerSettings = new PlannerSettings();
                // GetModuleInfo receives ObjectName and ObjectWhere by ref, so both may be changed
                // by the module definition before anything below reads them.
                ModuleDefinition module = Utils.GetModuleInfo(ref ObjectName, ref ObjectWhere, ModuleName, PageName, Defaults);
                // AdditionalWhere can arrive encrypted; it is decrypted only when it is non-blank
                // and recognised as encrypted, otherwise it is used as given.
                if (!Util.IsBlank(AdditionalWhere) && fenc.IsEncrypted(AdditionalWhere))
                {
                    AdditionalWhere = fenc.DeCrypt(AdditionalWhere);
                }
                string PlannerId = module.PlannerSettings.ToString();

                // The module's object name always wins over the one the caller passed.
                if (ObjectName != module.ObjectName)
                {
                    ObjectName = module.ObjectName;
                }

                // A blank start date becomes today at midnight, written with ToString and parsed
                // back with DateTime.Parse under the same culture.
                if(Util.IsBlank(PlannerInitDate)) PlannerInitDate = DateTime.Now.Date.ToString();

                // For a collection object the default child is used instead; this name replaces
                // the collection placeholder and backs the user-variable parsing below.
                var DefaultCollection = ObjectName;

                if (!Util.IsBlank(ObjectName) && GlobalVars.ConfToken.ObjectsConfiguration.Objects(ObjectName).IsCollection)
                {
                    DefaultCollection = GlobalVars.ConfToken.ObjectsConfiguration.Objects(ObjectName).DefaultChild;
                }

                // Normalised to empty so the string checks and the EntityObject built below never
                // see null.
                if (ObjectWhere == null) ObjectWhere = "";

                var ObjectNamePlanner = module.ObjectName;
                var ObjectFilterPlanner = module.ObjectFilter;

                // The module value is lower-cased before the comparison, so this only matches when
                // the placeholder constant is itself lower case. A matching name is replaced by
                // the default collection, and a matching filter by the caller's ObjectWhere.
                if (ObjectNamePlanner.ToLower() == SQLUtilities.CollectionPlaceHolder)
                {
                    ObjectNamePlanner = DefaultCollection;
                }
                if (ObjectFilterPlanner.ToLower() == SQLUtilities.FilterPlaceHolder)
                {
                    ObjectFilterPlanner = ObjectWhere;
                }

                // The marker is the start of a user-variable token. When a default collection
                // exists, tokens are expanded by that collection's ParseString, with the
                // collection loaded using ObjectWhere. Otherwise they are expanded by the user
                // security's ParseDefaultVars.
                string dummy = "[%USER.";
                if (ObjectNamePlanner.Contains(dummy) || ObjectFilterPlanner.Contains(dummy))
                {
                    if (!Util.IsBlank(DefaultCollection))
                    {
                        EntityObject theCollection = new EntityObject(DefaultCollection, ObjectWhere, GlobalVars.ConfToken);
                        if (ObjectNamePlanner.Contains(dummy))
                        {
                            ObjectNamePlanner = theCollection.ParseString(ObjectNamePlanner);
                        }
                        if (ObjectFilterPlanner.Contains(dummy))
                        {
                            ObjectFilterPlanner = theCollection.ParseString(ObjectFilterPlanner);
                        }
                    }
                    else
                    {
                        if (ObjectNamePlanner.Contains(dummy))
                        {
                            ObjectNamePlanner = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(ObjectNamePlanner);
                        }
                        if (ObjectFilterPlanner.Contains(dummy))
                        {
                            ObjectFilterPlanner = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(ObjectFilterPlanner);
                        }
                    }
                }

                #region Filters

                var filter = "";
                
                // Filters are applied only when FilterValues is supplied. The saved search
                // definition is loaded by SearchId, formatted as a quoted string literal for
                // PostgreSQL. Its data and the values then go to Search.GetSearchWhere to produce
                // one condition for the planner object.
                if (FilterValues != null)
                {
                    EntityObject SearchObject = new EntityObject(SearchTypes.FilterEntity, string.Format(SearchTypes.ViewFilter_Id + "{0}", SQLUtilities.FormatField(typeof(string), SearchId, OBRIVIA.flxDataManager.eDBType.postgre, true, true, "")), GlobalVars.ConfToken);

                    filter = Search.GetSearchWhere(Convert.ToString(SearchId), SearchObject[SearchTypes.ViewDataSent].ToString(), FilterValues, ObjectNamePlanner, GlobalVars.ConfToken.UserSecurity.UserId);

                    if (!Util.IsBlank(filter))
                    {
                        if (Util.IsBlank(ObjectFilterPlanner))
                        {
                            ObjectFilterPlanner = filter;
                        }
                        else
                        {
                            // The existing filter is wrapped and ANDed with the search condition,
                            // for example "a=1" and "b=2" give "(a=1) AND b=2".
                            ObjectFilterPlanner = "(" + ObjectFilterPlanner + ") AND " + filter + "";
                        }
                    }
                }

                // QS filter

                if (!Util.IsBlank(ObjectWhere) && !Util.IsBlank(ObjectFilterPlanner))
                {
                    // Example: planner filter "(a=1) AND b=2" and ObjectWhere "c=3" give "((a=1)
                    // AND b=2) AND c=3"; this combined string is what both the grouping rows and
                    // the cards are filtered by.
                    ObjectWhere = "(" + ObjectFilterPlanner + ") AND " + ObjectWhere + "";
                }
                else
                {
                    // With only the planner filter it becomes the where clause; with only
                    // ObjectWhere that value stays as it is.
                    if (!Util.IsBlank(ObjectFilterPlanner))
                    {
                        ObjectWhere = ObjectFilterPlanner;
                    }
                }

                #endregion

                // Loads the planner definition by its id; the data manager is then rebound to the
                // planner entity's own connection string.
                EntityObject PlannerObject = new EntityObject(PlannerTypes.PlannerEntity, PlannerTypes.PlannerId + "'" + PlannerId + "'", GlobalVars.ConfToken);
                dataManager = new DataManager(PlannerObject.Configuration.ConnStringId);

                var DataModelObject = (string)dataManager.GetValue(string.Format(PlannerTypes.ObjectsName, ObjectName));

                // Any TimeMode other than the month value is treated as a week by CalculeRange.
                if (Util.IsBlank(TimeMode)) TimeMode = PlannerTypes.Week;
                // rangeDates[0] is the first shown day and rangeDates[1] the last, both inclusive
                // in the BETWEEN conditions built later.
                DateTime[] rangeDates = CalculeRange(DateTime.Parse(PlannerInitDate), TimeMode);

                var ModeId = PlannerObject[PlannerTypes.PlannerDefaultMode];

                // PlannerModes is always set, even when the planner then reports an error, so the
                // client can still list the available modes.
                plannerSettings.PlannerModes = ListPlannerModes(PlannerId);
                plannerSettings.PlannerId = PlannerId;
                if (plannerSettings.PlannerModes.Count > 0)
                {
                    // Without a requested mode, the first mode in the order returned by
                    // ListPlannerModes is used.
                    if (Util.IsBlank(PlannerInitMode)) PlannerInitMode = plannerSettings.PlannerModes[0].ModeId;
                    // The chosen mode must have at least one card type; otherwise nothing is
                    // loaded and only the "no info" message is returned.
                    if(plannerSettings.PlannerModes.Find(x => x.ModeId == PlannerInitMode).CardsMode.Count > 0)
                    {
                        plannerSettings.PlannerName = trans.Translate((string)PlannerObject[PlannerTypes.PlannerName], eTranslation_Areas.Entities);
                        plannerSettings.PlannerObject = module.ObjectName;
                        plannerSettings.PlannerWhere = module.ObjectFilter;
                        // The cast requires the stored value to be a boxed bool; a null or DBNull
                        // value throws here.
                        plannerSettings.MonthView = (bool)PlannerObject[PlannerTypes.PlannerMonthView];
                        plannerSettings.StartDate = rangeDates[0];
                        plannerSettings.EndDate = rangeDates[1];
                        plannerSettings.TimeMode = TimeMode;
                        plannerSettings.PlannerInitDate = DateTime.Parse(PlannerInitDate);
                        plannerSettings.PlannerInitMode = PlannerInitMode;
                        // A blank or zero page size falls back to 100.
                        plannerSettings.PageSize = Util.IsBlank(module.PageSize) || module.PageSize == 0 ? 100 : module.PageSize;
                        plannerSettings.CollectionName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].ParentName;

                        // Both lists are loaded only for the initial mode; other modes are fetched
                        // later through the public methods below with the same ObjectWhere.
                        plannerSettings.ItemGroups = GetFirstColumnList(PlannerInitMode, ObjectWhere, rangeDates, GroupsFilter);
                        plannerSettings.Items = GetListOfCards(PlannerInitMode, ObjectWhere, rangeDates[0], rangeDates[1], AdditionalWhere, Defaults, DraggableFilter);

                        plannerSettings.Toolbar = module.Toolbar;
                        plannerSettings.SearchSettings = List.LoadFilters(ObjectName);
                    }
                    else
                    {
                        plannerSettings.ErrorMessage = trans.Translate(PlannerTypes.NoInfoInPlanner, eTranslation_Areas.Errors);
                    }
                    
                }
                else
                {
                    plannerSettings.ErrorMessage = trans.Translate(PlannerTypes.NoPlannerModesSettings, eTranslation_Areas.Errors);
                }

                // Returns settings that are either fully populated or carry ErrorMessage.
                return plannerSettings; ;
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                // Closes whichever DataManager instance the variable holds at this point.
                if (dataManager != null) dataManager.Close();
            }
        }

        /// <summary>
        /// Reads every mode row of the planner into PlannerModeSettings, keeping the query's row
        /// order. Template and name texts are translated, and grouping object and id names are
        /// lower-cased. An entity configuration is built for the grouping object, which runs the
        /// permission checks once per mode. The card types come from ListModeCards, one extra query
        /// per mode. Any failure in a row stops the whole list.
        /// </summary>
        private static List<PlannerModeSettings> ListPlannerModes(string PlannerId)
        {
            Translator trans = new Translator();
            // The id is placed after an opening quote and is followed directly by
            // OrderByModesName, which completes the condition.
            var ViewsSent = PlannerTypes.PlannerId + "'" + PlannerId + PlannerTypes.OrderByModesName;

            EntityCollection ModesCollection = new EntityCollection(PlannerTypes.ModesCollection, ViewsSent, GlobalVars.ConfToken);
            // Rows are read into a DataTable through the collection's SQL sentence instead of
            // being enumerated as entity objects.
            DataTable modesDataTable = ModesCollection.DataManager.DataTable(ModesCollection.SQLDataSentence(PlannerTypes.ModesCollection));

            List<PlannerModeSettings> listPlannerModes = new List<PlannerModeSettings>();

            foreach (DataRow modeRow in modesDataTable.Rows)
            {
                PlannerModeSettings ms = new PlannerModeSettings();
                var ModeId = (string)modeRow[PlannerTypes.PlannerModesFieldId];
                ms.ModeId = ModeId;
                ms.PlannerId = PlannerId;
                ms.ModeName = trans.Translate((string)modeRow[PlannerTypes.ModeName], 
                                              eTranslation_Areas.Entities);
                // Blank values become empty strings so the client template never receives null.
                ms.ModeTitleTemplate = Util.IsBlank(modeRow[PlannerTypes.ModeTitle])
                                              ? "" 
                                              : (string)modeRow[PlannerTypes.ModeTitle];
                // Lower-cased so the name matches keys used elsewhere, such as the lower-cased
                // column names from GetFirstColumnList.
                ms.FirstColObject = modeRow[PlannerTypes.ModesGroupingObject].ToString().ToLower();
                ms.FisrtColViewName = (string)modeRow[PlannerTypes.ModesGroupingView];
                ms.FirstColId = modeRow[PlannerTypes.ModesGroupingId].ToString().ToLower ();
                ms.FirstColTemplate = trans.TranslateMarker((string)modeRow[PlannerTypes.ModesGroupingTemplate]);
                ms.FirstColEntityConfiguration = new PlannerEntityConfiguration(ms.FirstColObject);
                ms.DayMenuTemplate = Util.IsBlank(modeRow[PlannerTypes.ModesDayToolbar])
                                              ? ""
                                              : trans.TranslateMarker((string)modeRow[PlannerTypes.ModesDayToolbar]);
                ms.CellMenuTemplate = Util.IsBlank(modeRow[PlannerTypes.ModeCellToolbar])
                                             ? ""
                                             : trans.TranslateMarker((string)modeRow[PlannerTypes.ModeCellToolbar]);
                // The unboxing cast needs a stored bool; the three Details members stay null when
                // the flag is false.
                ms.Details = (bool)modeRow[PlannerTypes.ModeDetails];
                if(ms.Details)
                {
                    ms.DetailsCollection = (string)modeRow[PlannerTypes.ModeDetailCollection];
                    ms.DetailsView = (string)modeRow[PlannerTypes.ModeDetailView];
                    ms.DetailsTemplate = trans.TranslateMarker((string)modeRow[PlannerTypes.ModeDetailTemplate]);
                }
                // One query per mode; the returned list is already sorted by Order.
                ms.CardsMode = ListModeCards(ModeId);
                listPlannerModes.Add(ms);
            }
            return listPlannerModes;
        }

        /// <summary>
        /// Reads every card type row of a mode into ModesCardsSettings. Field names that are later
        /// matched against result columns are lower-cased. Templates are translated, and draggable
        /// settings are read only when the card row is flagged draggable. The list is sorted by
        /// Order before it is returned. List.Sort is not stable, so card types with the same Order
        /// may come back in either relative order.
        /// </summary>
        private static List<ModesCardsSettings> ListModeCards(string PlannerModeId)
        {
            Translator trans = new Translator();
            // Same quoting pattern as in ListPlannerModes: the mode id follows an opening quote
            // and OrderByModesName completes the condition.
            var ViewsSent = PlannerTypes.PlannerModesCardsPlannerModeId + "'" + PlannerModeId + PlannerTypes.OrderByModesName;

            EntityCollection ModesCardsCollection = new EntityCollection(PlannerTypes.ModesCardsCollection, ViewsSent, GlobalVars.ConfToken);
            List<ModesCardsSettings> listModesCards = new List<ModesCardsSettings>();

            foreach(EntityObject mCard in ModesCardsCollection)
            {
                ModesCardsSettings mcs = new ModesCardsSettings();
                mcs.ModeCardId = (string)mCard[PlannerTypes.PlannerModesCardsFieldId];
                mcs.PlannerModeId = (string)mCard[PlannerTypes.PlannerModesFieldId];
                mcs.CardColName = (string)mCard[PlannerTypes.CardColName];
                mcs.CardViewName = (string)mCard[PlannerTypes.CardView];
                // Builds the configuration for the card's collection, including the current user's
                // insert, update and delete rights.
                mcs.CardEntityConfiguration = new PlannerEntityConfiguration(mcs.CardColName);
                mcs.CardRowId = mCard[PlannerTypes.CardRowId].ToString().ToLower();
                // Lower-cased to match the date column name that Merge_Settings writes back in
                // lower case.
                mcs.CardDateField= mCard[PlannerTypes.CardDate].ToString().ToLower();
                mcs.CardTemplate = trans.TranslateMarker((string)mCard[PlannerTypes.CardBody]); 
                mcs.CardClassNameField = Util.IsBlank(mCard[PlannerTypes.CardClassName]) 
                                       ? "" 
                                       : mCard[PlannerTypes.CardClassName].ToString().ToLower();
                mcs.CardStyleField = Util.IsBlank(mCard[PlannerTypes.CardStyle]) 
                                       ? "" 
                                       : mCard[PlannerTypes.CardStyle].ToString().ToLower();
                // Only draggable card types read the draggable collection, view, template and add
                // handler; for others these stay null.
                if((bool)mCard[PlannerTypes.CardDraggable])
                {
                    mcs.DraggableCollection = (string)mCard[PlannerTypes.CardDraggableColName];
                    mcs.DraggableViewName = (string)mCard[PlannerTypes.CardDraggableView];
                    mcs.DraggableObjectId = mCard[PlannerTypes.CardDraggableObjectId].ToString().ToLower();
                    mcs.DraggableTemplate = trans.TranslateMarker((string)mCard[PlannerTypes.CardDraggableBody]);
                    mcs.DraggablesRefresh = (bool)mCard[PlannerTypes.CardDraggablesRefresh];
                    mcs.DraggableTitle = trans.Translate((string)mCard[PlannerTypes.CardDraggableTitle],
                                              eTranslation_Areas.Entities);
                    // Built only for draggable card types, so DraggableEntityConfiguration is null
                    // otherwise.
                    mcs.DraggableEntityConfiguration = new PlannerEntityConfiguration(mcs.DraggableCollection);
                    mcs.OnAddFunction = Util.IsBlank(mCard[PlannerTypes.CardOnAdd])
                                                ? ""
                                                : (string)mCard[PlannerTypes.CardOnAdd];
                }
                // Move and delete handlers are read for every card type, draggable or not; blank
                // values become empty strings.
                mcs.OnMoveFunction = Util.IsBlank(mCard[PlannerTypes.CardOnMove])
                                               ? ""
                                               : (string)mCard[PlannerTypes.CardOnMove];
                mcs.OnDeleteFunction = Util.IsBlank(mCard[PlannerTypes.CardOnDelete])
                                             ? ""
                                             : (string)mCard[PlannerTypes.CardOnDelete];
                // The unboxing cast requires the stored Order value to be exactly an int.
                mcs.Order = (int)mCard[PlannerTypes.Order];
                mcs.Editable = (bool)mCard[PlannerTypes.eEntity.Entity_Editable];
                // EditableTarget is read only when the card type is editable and stays null
                // otherwise.
                if((bool)mCard[PlannerTypes.eEntity.Entity_Editable])
                {
                    mcs.EditableTarget = (string)mCard[PlannerTypes.FieldEditableTarget];
                }
                listModesCards.Add(mcs);
            }
            listModesCards.Sort((x, y) => x.Order.CompareTo(y.Order));
            return listModesCards;
        }

        /// <summary>
        /// Returns the first and last day shown for a date. In month mode this is day 1 to the last
        /// day of that month, found as the first day plus one month minus one day, with the time
        /// dropped. Any other mode gives a Monday-to-Sunday week, keeping the time of day of
        /// DateSend.
        /// </summary>
        private static DateTime[] CalculeRange(DateTime DateSend, string TimeMode)
        {
            DateTime firstDate;
            DateTime lastDate;
            if (TimeMode == PlannerTypes.eTimeModes.month.ToString())
            {
                firstDate = new DateTime(DateSend.Year, DateSend.Month, 1);
                lastDate = firstDate.AddMonths(1).AddDays(-1);
            }
            else
            {
                // DayOfWeek counts from Sunday = 0; adding 6 modulo 7 makes Monday 0. For example
                // Sunday gives (0+6)%7 = 6, so the range starts six days earlier on Monday, and
                // Wednesday gives (3+6)%7 = 2.
                var dayOfWeek = ((int)DateSend.DayOfWeek + 6) % 7;
                firstDate = DateSend.AddDays(-dayOfWeek);
                lastDate = firstDate.AddDays(6);
            }
            return new DateTime[] { firstDate, lastDate };
        }

        /// <summary>
        /// Doubles single quotes so the value can sit inside a quoted SQL literal, for example it's
        /// becomes it''s; null is returned as null.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            return value?.Replace("'", "''");
        }

        /// <summary>
        /// Loads the grouping rows of the first column for a mode. It reads the mode, finds the
        /// grouping object's parent collection and connection, and builds the mode's grouping view
        /// filtered by PlannerFilter. It then adds GroupsFilter and, when the mode defines a date
        /// field for it, a range condition. Up to 50000 rows are read and returned with lower-cased
        /// column names, converted by SQLUtilities.DataTableToList.
        /// </summary>
        public static List<BaseCollection> GetFirstColumnList(string PlannerModeId, string PlannerFilter, DateTime[] RangeDates, string GroupsFilter = null)
        {
            DataManager dataManager = new DataManager(GlobalVars.ConfToken.ConnStringId);
            try
            {
                DataManager columnDataManager = null;
                EntityObject PlannerMode = new EntityObject(PlannerTypes.PlannerModesEntity, PlannerTypes.PlannerModesFieldId + " = '" + EscapeSqlValue(PlannerModeId) + "'", GlobalVars.ConfToken);
                var column = new EntityObject((string)PlannerMode[PlannerTypes.ModesGroupingObject], GlobalVars.ConfToken);
                EntityCollection columNames = new EntityCollection(GlobalVars.ConfToken.ObjectsConfiguration.Objects((string)PlannerMode[PlannerTypes.ModesGroupingObject]).ParentName, GlobalVars.ConfToken);
                var column_connstringId = GlobalVars.ConfToken.ObjectsConfiguration.Objects((string)PlannerMode[PlannerTypes.ModesGroupingObject]).ConnStringId;
                // When the user's connection defines an SQL context, the data manager is opened
                // with that context and its pre and post SQL; otherwise a plain manager on the
                // object's connection is used.
                if (columNames.UserConnectionString.SQLContext == null)
                {
                    columnDataManager = new DataManager(column_connstringId);
                }
                else
                {
                    columnDataManager = new DataManager(column_connstringId, true, columNames.UserConnectionString.SQLContext, columNames.UserConnectionString.PreSQLContext, columNames.UserConnectionString.PostSQLContext);
                }

                // The planner filter is applied as part of building the view sentence; the extra
                // conditions below are ANDed onto that SQL.
                var ViewSent = columNames.buildSQLViewSentence((string)PlannerMode[PlannerTypes.ModesGroupingView], PlannerFilter);

                if (!Util.IsBlank(GroupsFilter)) ViewSent = SQLUtilities.AddWhere(ViewSent, GroupsFilter, true);

                if (!Util.IsBlank(PlannerMode[PlannerTypes.ModeFirstColumnFilter]))
                {
                    // The configured field name is inserted verbatim, for example "start_at
                    // BETWEEN 'first' AND 'last'", with both bounds formatted by
                    // DateFormatPostgre; BETWEEN includes both ends.
                    ViewSent = SQLUtilities.AddWhere(ViewSent,
                       String.Format("{0} BETWEEN '{1}' AND '{2}'", PlannerMode[PlannerTypes.ModeFirstColumnFilter],
                       RangeDates[0].ToString(SQLUtilities.DateFormatPostgre),
                       RangeDates[1].ToString(SQLUtilities.DateFormatPostgre)),
                       true
                    );
                }
                // Reads at most 50000 rows starting from the first.
                DataTable ttt = columnDataManager.DataSet(ViewSent, 0, 50000).Tables[0];
                
                // Renaming a column does not change the collection, so it is safe to rename during
                // this loop; the lower-case names match the lower-cased FirstColId.
                foreach (DataColumn zx in ttt.Columns)
                {
                    ttt.Columns[zx.ColumnName].ColumnName = zx.ColumnName.ToLower();
                }

                return SQLUtilities.DataTableToList(ttt,GlobalVars.ConfToken);
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                if (dataManager != null) dataManager.Close();
            }
        }

        /// <summary>
        /// Loads the cards of every card type of a mode for a date range and, for draggable card
        /// types, the items that can be dragged. Each card type runs its own view with its own date
        /// field and row limit. The results go through Merge_Settings and are merged into one
        /// table, so the client gets one list mixing all card types. The draggable results are
        /// merged the same way into a second list.
        /// </summary>
        public static CardsData GetListOfCards(string PlannerModeId, string PlannerFilter, DateTime DateStart, DateTime DateEnd, string AdditionalWhere = null, KeyValuePairs[] Defaults = null, string DraggableFilter = null)
        {
            DataManager dataManager = new DataManager(GlobalVars.ConfToken.ConnStringId);
            try
            {
                DataManager draggableDataManager = null;
                CardsData cardsData = new CardsData();
                EntityCollection cardModes = new EntityCollection(PlannerTypes.ModesCardsCollection, PlannerTypes.PlannerModesCardsPlannerModeId + "'" + EscapeSqlValue(PlannerModeId) + "'", GlobalVars.ConfToken);
                DataTable TableMerge = new DataTable();
                DataTable draggables = new DataTable();
                foreach (EntityObject cardMode in cardModes)
                {
                    // Convert.ToInt16 throws an OverflowException for a configured limit above
                    // 32767.
                    var cardRows = Convert.ToInt16(cardMode[PlannerTypes.CardRows]);
                    var cardRowsDraggable = Convert.ToInt16(cardMode[PlannerTypes.CardDraggableRows]);

                    // The object name for the card collection is looked up through the card mode's
                    // own connection.
                    dataManager = new DataManager(cardMode.Configuration.ConnStringId);
                    var cardObjectName = (string)dataManager.GetValue(string.Format(PlannerTypes.ObjectsName, cardMode[PlannerTypes.CardColName]));
                    // Example: date field "due_date" gives "(due_date BETWEEN 'first' AND
                    // 'last')", then " AND " plus the planner filter and " AND " plus
                    // AdditionalWhere when those are non-blank.
                    string cardWhere = "(" + cardMode[PlannerTypes.CardDate]?.ToString() + " BETWEEN '" + DateStart.ToString(SQLUtilities.DateFormatPostgre) + "' AND '" + DateEnd.ToString(SQLUtilities.DateFormatPostgre) + "')";
                    if (!Util.IsBlank(PlannerFilter))
                    {
                        cardWhere += " AND " + PlannerFilter;
                    }
                    
                    if (!Util.IsBlank(AdditionalWhere))
                    {
                        cardWhere += " AND " + AdditionalWhere;
                    }
                    // Reads at most cardRows rows of the card view, starting from the first.
                    DataTable dtCardView = (new EntityCollection(cardObjectName, GlobalVars.ConfToken)).GetDataView(cardMode[PlannerTypes.CardView].ToString(), 0, (int)cardRows, cardWhere);
                    // Normalises the table (default columns, date as text, lower-case names)
                    // before merging, so all card types share column names.
                    Merge_Settings(ref dtCardView, cardMode);
                    // Merge adds columns a table lacks to the combined schema, so rows from a card
                    // type without some column hold DBNull in it.
                    TableMerge.Merge(dtCardView);

                    // Draggable items come from a separate collection, connection and view
                    // configured on the card type.
                    if((bool)cardMode[PlannerTypes.CardDraggable])
                    {
                        EntityCollection cardsDraggables = new EntityCollection(GlobalVars.ConfToken.ObjectsConfiguration.Objects((string)cardMode[PlannerTypes.CardDraggableColName]).ParentName, GlobalVars.ConfToken);
                        var draggable_connstringId = GlobalVars.ConfToken.ObjectsConfiguration.Objects((string)cardMode[PlannerTypes.CardDraggableColName]).ConnStringId;
                        if (cardsDraggables.UserConnectionString.SQLContext == null)
                        {
                            draggableDataManager = new DataManager(draggable_connstringId);
                        }
                        else
                        {
                            draggableDataManager = new DataManager(draggable_connstringId, true, cardsDraggables.UserConnectionString.SQLContext, cardsDraggables.UserConnectionString.PreSQLContext, cardsDraggables.UserConnectionString.PostSQLContext);
                        }
                        // The view is built without filters; any PlannerTypes.VarPlaceholder token
                        // in it is then replaced with the planner filter through Util.ParseString.
                        var draggableFilterSql = cardsDraggables.buildSQLViewSentence((string)cardMode[PlannerTypes.CardDraggableView], string.Empty, string.Empty);
                        BaseCollection Vars = new BaseCollection();
                        Vars.Add(PlannerTypes.VarPlaceholder, PlannerFilter);
                        var ViewSentParse = Util.ParseString(draggableFilterSql, Vars);
                        // The configured filter is first parsed with the collection's variables
                        // and then with Defaults. Here DraggableFilter is added only inside this
                        // branch, so it takes effect only for card types that also have a
                        // configured filter.
                        if (!Util.IsBlank(cardMode[PlannerTypes.CardDraggableFilter]))
                        {
                            var filterdata = cardsDraggables.ParseString((string)cardMode[PlannerTypes.CardDraggableFilter]);
                            filterdata = Utils.ParseTextWithDefaults(filterdata, Defaults);
                            ViewSentParse = SQLUtilities.AddWhere(ViewSentParse, filterdata, true);
                            ViewSentParse = SQLUtilities.AddWhere(ViewSentParse, DraggableFilter, true);
                        }
                        DataTable dtDraggable = draggableDataManager.DataSet(ViewSentParse, 0, (int)cardRowsDraggable).Tables[0];
                        // When the view has no class-name column, a string column defaulting to
                        // the card mode id is added, so each draggable row carries the id of the
                        // card type it came from.
                        if(!dtDraggable.Columns.Contains(PlannerTypes.FieldClassName))
                        {
                            dtDraggable.Columns.Add(new DataColumn() { ColumnName = PlannerTypes.FieldClassNameLower, DataType = typeof(string), DefaultValue = cardMode[PlannerTypes.PlannerModesCardsFieldId] });
                        }
                        draggables.Merge(dtDraggable);
                        // Lower-cases names after each merge; names that are already lower case
                        // are unchanged.
                        foreach (DataColumn zx in draggables.Columns)
                        {
                            draggables.Columns[zx.ColumnName].ColumnName = zx.ColumnName.ToLower();
                        }
                    }
                }

                // When the mode has no card types both tables stay empty and both lists come back
                // empty.
                cardsData.Items = SQLUtilities.DataTableToList(TableMerge, GlobalVars.ConfToken);
                cardsData.ItemsDraggable = SQLUtilities.DataTableToList(draggables, GlobalVars.ConfToken);
                return cardsData;
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                if (dataManager != null) dataManager.Close();
            }
        }

        /// <summary>
        /// Loads the cards of one grid cell, that is one day and one grouping row, for every card
        /// type of a mode. Object and table names are looked up on the default connection. Each
        /// card type contributes at most 5000 rows, normalised by Merge_Settings and merged;
        /// ItemsDraggable is null in the result.
        /// </summary>
        public static CardsData GetCellListCards(string PlannerModeId, string CellDay, string CellRowId)
        {
            DataManager dataManager = new DataManager(GlobalVars.ConfToken.ConnStringId);
            try
            {
                CardsData cardsData = new CardsData();
                EntityCollection cardModes = new EntityCollection(PlannerTypes.ModesCardsCollection, PlannerTypes.PlannerModesCardsPlannerModeId + "'" + EscapeSqlValue(PlannerModeId) + "'", GlobalVars.ConfToken);
                DataTable dt = new DataTable();
                foreach (EntityObject cardMode in cardModes)
                {
                    string ObjectName = (string)dataManager.GetValue(string.Format(PlannerTypes.ObjectsName, cardMode[PlannerTypes.CardColName]));
                    var table = (string)dataManager.GetValue(string.Format(PlannerTypes.ObjectsTableName, cardMode[PlannerTypes.CardColName]));
                    EntityCollection collection = new EntityCollection(ObjectName,GlobalVars.ConfToken);
                    // The CardWhere template receives, in order: the date field, the escaped day,
                    // the table name, the row-id field and the escaped row id.
                    string Where = string.Format(PlannerTypes.CardWhere, cardMode[PlannerTypes.CardDate], EscapeSqlValue(CellDay), table, cardMode[PlannerTypes.CardRowId], EscapeSqlValue(CellRowId));

                    DataTable dtCardView = collection.GetDataView(cardMode[PlannerTypes.CardView].ToString(), 0, 5000, Where);

                    Merge_Settings(ref dtCardView, cardMode);

                    dt.Merge(dtCardView);
                }
                cardsData.Items = SQLUtilities.DataTableToList(dt, GlobalVars.ConfToken);
                cardsData.ItemsDraggable = null;
                return cardsData;
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                if (dataManager != null) dataManager.Close();
            }
        }

        /// <summary>
        /// Reloads the draggable items of a single card type, looked up by ModeCardId. It uses the
        /// same collection, connection, view, configured filter and Defaults handling as
        /// GetListOfCards. Items is always null, and ItemsDraggable is null when the card type is
        /// not draggable.
        /// </summary>
        public static CardsData GetCardModeDraggableCards(string ModeCardId, string DraggableFilter, KeyValuePairs[] Defaults = null)
        {
            DataManager draggableDataManager = null;
            DataManager dataManager = new DataManager(GlobalVars.ConfToken.ConnStringId);
            try
            {
                EntityObject cardMode = new EntityObject(PlannerTypes.ModesCardsEntity, PlannerTypes.PlannerModesCardsFieldId + " = '" + EscapeSqlValue(ModeCardId) + "'", GlobalVars.ConfToken);
                CardsData cardsData = new CardsData();
                if ((bool)cardMode[PlannerTypes.CardDraggable])
                {
                    DataTable draggables = new DataTable();
                    EntityCollection cardsDraggables = new EntityCollection(GlobalVars.ConfToken.ObjectsConfiguration.Objects((string)cardMode[PlannerTypes.CardDraggableColName]).ParentName, GlobalVars.ConfToken);
                    var draggable_connstringId = GlobalVars.ConfToken.ObjectsConfiguration.Objects((string)cardMode[PlannerTypes.CardDraggableColName]).ConnStringId;
                    if (cardsDraggables.UserConnectionString.SQLContext == null)
                    {
                        draggableDataManager = new DataManager(draggable_connstringId);
                    }
                    else
                    {
                        draggableDataManager = new DataManager(draggable_connstringId, true, cardsDraggables.UserConnectionString.SQLContext, cardsDraggables.UserConnectionString.PreSQLContext, cardsDraggables.UserConnectionString.PostSQLContext);
                    }
                    
                    var filterdata = cardsDraggables.buildSQLViewSentence((string)cardMode[PlannerTypes.CardDraggableView], string.Empty, string.Empty);
                    // Parsed with an empty variable set, unlike GetListOfCards which supplies the
                    // planner filter under VarPlaceholder.
                    var data = Util.ParseString(filterdata, new BaseCollection());
                    if (!Util.IsBlank(cardMode[PlannerTypes.CardDraggableFilter]))
                    {
                        // The variable is reused: from here it holds the configured filter, parsed
                        // with the collection's variables and then with Defaults.
                        filterdata = cardsDraggables.ParseString((string)cardMode[PlannerTypes.CardDraggableFilter]);
                        filterdata = Utils.ParseTextWithDefaults(filterdata, Defaults);
                        data = SQLUtilities.AddWhere(data, filterdata, true);
                    }
                    // Here DraggableFilter is applied whenever it is non-blank, independent of any
                    // configured filter.
                    if(!Util.IsBlank(DraggableFilter))
                    {
                        data = SQLUtilities.AddWhere(data, DraggableFilter, true);

                    }
                    // Convert.ToInt16 throws an OverflowException above 32767; the value is the
                    // maximum number of draggable rows read.
                    var cardRowsDraggable = Convert.ToInt16(cardMode[PlannerTypes.CardDraggableRows]);
                    DataTable dtDraggable = draggableDataManager.DataSet(data, 0, (int)cardRowsDraggable).Tables[0];
                    if (!dtDraggable.Columns.Contains(PlannerTypes.FieldClassName))
                    {
                        // Tags every draggable row with the card mode id when the view has no
                        // class-name column, as in GetListOfCards.
                        dtDraggable.Columns.Add(new DataColumn() { ColumnName = PlannerTypes.FieldClassNameLower, DataType = typeof(string), DefaultValue = cardMode[PlannerTypes.PlannerModesCardsFieldId] });
                    }
                    draggables.Merge(dtDraggable);
                    foreach (DataColumn zx in draggables.Columns)
                    {
                        draggables.Columns[zx.ColumnName].ColumnName = zx.ColumnName.ToLower();
                    }
                    cardsData.ItemsDraggable = SQLUtilities.DataTableToList(draggables, GlobalVars.ConfToken);
                }
                else
                {
                    cardsData.ItemsDraggable = null;
                }
                cardsData.Items = null;
                return cardsData;
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                if (dataManager != null) dataManager.Close();
            }
        }

        /// <summary>
        /// Prepares one card table for merging. Class name, order, editable and editable-target
        /// columns are added only when the view lacks them, each defaulting to the card mode's
        /// value, so a view column of the same name takes precedence. The configured date column is
        /// replaced by a string column of the same name holding the date in cardViewDateFormat.
        /// Finally every column name is lower-cased.
        /// </summary>
        private static void Merge_Settings(ref DataTable dataTable, EntityObject cardMode)
        {
            if (!dataTable.Columns.Contains(PlannerTypes.FieldClassName))
            {
                dataTable.Columns.Add(new DataColumn() { ColumnName = PlannerTypes.FieldClassNameLower, DataType = typeof(string), DefaultValue = cardMode[PlannerTypes.PlannerModesCardsFieldId] });
            }

            if (!dataTable.Columns.Contains(PlannerTypes.CardViewOrderColName))
            {
                dataTable.Columns.Add(new DataColumn() { ColumnName = PlannerTypes.CardViewOrderColName, DataType = typeof(int), DefaultValue = cardMode[PlannerTypes.Order] });
            }

            if (!dataTable.Columns.Contains(PlannerTypes.FieldEditable))
            {
                dataTable.Columns.Add(new DataColumn() { ColumnName = PlannerTypes.FieldEditable, DataType = typeof(bool), DefaultValue = cardMode[PlannerTypes.eEntity.Entity_Editable] });
            }

            if (!dataTable.Columns.Contains(PlannerTypes.FieldEditableTargetCard))
            {
                dataTable.Columns.Add(new DataColumn() { ColumnName = PlannerTypes.FieldEditableTargetCard, DataType = typeof(string), DefaultValue = cardMode[PlannerTypes.FieldEditableTarget] });
            }

            if (!dataTable.Columns.Contains(PlannerTypes.cardViewDateColName))
            {
                // Temporary text column that receives the formatted date before it takes over the
                // original column's name.
                dataTable.Columns.Add(new DataColumn() { ColumnName = PlannerTypes.cardViewDateColName, DataType = typeof(string) });
            }

            // Every row's date field must hold a DateTime; a DBNull or other type makes the cast
            // throw an InvalidCastException.
            foreach (DataRow dr in dataTable.Rows)
            {
                dr[PlannerTypes.cardViewDateColName] = ((DateTime)dr[((string)cardMode[PlannerTypes.CardDate])]).ToString(PlannerTypes.cardViewDateFormat);
                dr[((string)cardMode[PlannerTypes.CardDate])] = DBNull.Value;
            }

            // The original typed column is dropped so the text column can take its name.
            dataTable.Columns.Remove((string)cardMode[PlannerTypes.CardDate]);
            // Example: date field "Due_Date" ends up as a string column named "due_date", matching
            // CardDateField from ListModeCards.
            dataTable.Columns[PlannerTypes.cardViewDateColName].ColumnName = ((string)cardMode[PlannerTypes.CardDate]).ToLower();

            // Renaming a column does not change the collection, so it is safe to rename during
            // this loop.
            foreach(DataColumn col in dataTable.Columns)
            {
                dataTable.Columns[col.ColumnName].ColumnName = col.ColumnName.ToLower();    
            }
        }
    }
}
