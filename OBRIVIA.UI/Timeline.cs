/*
 * Builds everything a module's timeline view needs: its configuration, the records to draw as
 * items, the rows to draw as groups, and the toolbar and search data. GetTimeline decrypts the
 * incoming object filter, lets the module info resolve the object name and filter, and builds a
 * TimelineHelper. That constructor loads a TimelineSetting, which builds a
 * TimelineEntityConfiguration. It then combines the object filter with any saved-search filter
 * through CheckSearchWhere and AddFilterWhere, and queries items and groups. Each step reads the
 * shared GlobalVars.ConfToken for configuration and user security, and failures are rethrown as
 * LocalizedException.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Collections;
using Newtonsoft.Json;

using OBRIVIA.Data;
using OBRIVIA;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.Cryptography;
using OBRIVIA.Objects;
using OBRIVIA.Environment;
using OBRIVIA.Utilities;

namespace OBRIVIA.UI
{
    /// <summary>
    /// Groups the static timeline entry points with the nested types that load a timeline's
    /// configuration and data.
    /// </summary>
    public class Timeline
    {
        /// <summary>
        ///     Returns the timeline of a module.
        /// </summary>
        /// <returns></returns>
        public static TimelineHelper GetTimeline(string PageName,
            string ModuleName,
            string ObjectName,
            string ObjectWhere,
            string SearchId,
            filterHelper[] FilterValues)
        {
            // Steps run in a fixed order: decrypt the filter, resolve module info, then build the
            // helper. The helper depends on the plaintext filter and on the names that
            // GetModuleInfo leaves behind.
            try
            {
                Encryption enc = new Encryption();
                // A blank ObjectWhere skips decryption entirely and goes on as it is. A non-blank
                // one must pass IsEncrypted, so a plaintext filter sent by a caller is rejected
                // instead of reaching SQL.
                if (!Util.IsBlank(ObjectWhere))
                {
                    if (!enc.IsEncrypted(ObjectWhere))
                    {
                        // Thrown inside the try, so the caller receives it wrapped in a
                        // LocalizedException, not as a bare ArgumentException.
                        throw new ArgumentException("The object filter is not in the expected encrypted form.", nameof(ObjectWhere));
                    }

                    // From here ObjectWhere holds plaintext; TimelineHelper.ObjectWhere encrypts
                    // it again when read, so the value sent out can come back through this method.
                    ObjectWhere = enc.DeCrypt(ObjectWhere);
                }

                // ObjectName and ObjectWhere are passed by reference, so TimelineHelper receives
                // whatever GetModuleInfo leaves in them, not necessarily the arguments.
                Utils.GetModuleInfo(ref ObjectName, ref ObjectWhere, ModuleName, PageName);

                // The module is looked up twice, once for the timeline setting name and once for
                // its toolbar definition.
                return new TimelineHelper(ObjectName, ObjectWhere, OBRIVIA.Web.GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName).TimelineSettingName, SearchId, FilterValues, OBRIVIA.Web.GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName).Toolbar);
            }
            catch (Exception ex)
            {
                // Every failure, including the filter check above, leaves this method as a
                // LocalizedException.
                throw new LocalizedException(ex);
            }
        }

        public static string GetItems()
        {
            return null;
        }

        /// <summary>
        /// Produces a SQL condition for a saved search only when SearchId is non-blank and
        /// FilterValues is not null. If either is missing it returns null, so a SearchId without
        /// filter values is ignored. It loads the Searches record, then hands its SearchWhere text,
        /// the filter values, the collection name and the current user id to Search.GetSearchWhere.
        /// </summary>
        internal static string CheckSearchWhere(object SearchId, filterHelper[] FilterValues, EntityCollection _entities)
        {
            if (!Util.IsBlank(SearchId) && FilterValues != null)
            {
                // The id is formatted as a string field for the key condition whatever its runtime
                // type, since SearchId arrives as object.
                var search = new EntityObject("Searches", "SearchId=" + SQLUtilities.FormatField(typeof(string), SearchId), GlobalVars.ConfToken);

                return OBRIVIA.Filtering.Search.GetSearchWhere(System.Convert.ToString(SearchId), search["SearchWhere"].ToString(), FilterValues, _entities.Name, OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.UserId);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Combines two conditions with AND, wrapping each in parentheses so an OR inside either
        /// one keeps its scope. For example, "A=1 OR A=2" and "B=3" give " ( A=1 OR A=2) AND
        /// (B=3)". A blank FilterWhere returns ExternalWhere unchanged, even if that is null. A
        /// blank ExternalWhere returns FilterWhere alone.
        /// </summary>
        internal static string AddFilterWhere(string ExternalWhere, string FilterWhere)
        {
            if (!Util.IsBlank(FilterWhere))
            {
                if (Util.IsBlank(ExternalWhere))
                {
                    ExternalWhere = FilterWhere;
                }
                else
                {
                    ExternalWhere = " ( " + ExternalWhere + ") AND (" + FilterWhere + ")";
                }
            }

            return ExternalWhere;
        }


        /// <summary>
        /// Read-only snapshot of one timeline setting row. Every value is set in the constructor
        /// and the properties only expose the fields.
        /// </summary>
        public class TimelineSetting
        {
            private readonly string _TimelineSettingName;
            private readonly string _TimelineSettingDescrip;
            private readonly TimelineEntityConfiguration _EntityConfiguration;
            private readonly bool _Advanced;
            private readonly bool _Editable;
            private readonly string _EventPageTypeId;
            private readonly bool _WithGroups;
            private readonly bool _ShowItemsWithoutGroup;
            private readonly string _TitleItemsWithoutGroup;
            private readonly string _LayoutName;
            private readonly string _DefaultRangeName;
            private readonly bool _ShowControls;
            private readonly bool _OnInsertOpenNewWithDefaults;
            private readonly string _PropertyDescrip;
            private readonly string _PropertyStartDate;
            /// <summary>
            /// The three CanEdit flags are not stored in the setting row; they come from the
            /// current user's security for the entity's property, so they differ from user to user.
            /// </summary>
            private readonly bool _CanEditPropertyStartDate;
            private readonly string _PropertyEndDate;
            private readonly bool _CanEditPropertyEndDate;
            private readonly string _PropertyGroup;
            private readonly bool _CanEditPropertyGroup;
            private readonly string _GroupViewName;
            private readonly string _GroupIdField;
            private readonly string _GroupDescripField;
            /// <summary>
            /// Group class-name and style fields stay null when the group list comes from a
            /// combo-box or look-up property.
            /// </summary>
            private readonly string _GroupClassNameField;
            private readonly string _GroupStyleField;
            /// <summary>
            /// Null in simple mode unless the group property is a combo-box or look-up; advanced
            /// mode reads it from the row.
            /// </summary>
            private readonly string _GroupContentTemplate;
            private readonly string _ItemViewName;
            private readonly string _ItemDescripField;
            private readonly string _ItemStartDateField;
            private readonly string _ItemEndDateField;
            private readonly string _ItemGroupField;
            private readonly string _ItemEditableField;
            private readonly string _ItemClassNameField;
            private readonly string _ItemStyleField;
            private readonly string _ItemTypeField;
            private readonly string _ItemContentTemplate;
            private readonly string _ItemVisibleFrameTemplate;
            /// <summary>
            /// The move, delete and add handlers stay null when the setting row has no column for
            /// them.
            /// </summary>
            private readonly string _OnMovingFunction;
            private readonly string _OnMoveFunction;
            private readonly string _OnDropObjectOnItemFunction;
            private readonly string _OnDeleteFunction;
            private readonly string _OnAddFunction;
            private readonly string _CustomOptions;
            private readonly int _DefaultTime;
            /// <summary>
            /// Caps how many item rows are queried. It is 5000 when the row has no MaxItems value.
            /// </summary>
            private readonly int _MaxItems;

            public string TimelineSettingName => _TimelineSettingName;

            public string TimelineSettingDescrip => _TimelineSettingDescrip;

            public TimelineEntityConfiguration EntityConfiguration => _EntityConfiguration;

            public bool Advanced => _Advanced;

            public bool Editable => _Editable;

            public string EventPageTypeId => _EventPageTypeId;

            public bool WithGroups => _WithGroups;

            public bool ShowItemsWithoutGroup => _ShowItemsWithoutGroup;

            public string TitleItemsWithoutGroup => _TitleItemsWithoutGroup;

            public string LayoutName => _LayoutName;

            public string DefaultRangeName => _DefaultRangeName;

            public bool ShowControls => _ShowControls;

            public bool OnInsertOpenNewWithDefaults => _OnInsertOpenNewWithDefaults;

            public string PropertyDescrip => _PropertyDescrip;

            public string PropertyStartDate => _PropertyStartDate;

            public bool CanEditPropertyStartDate => _CanEditPropertyStartDate;

            public string PropertyEndDate => _PropertyEndDate;

            public bool CanEditPropertyEndDate => _CanEditPropertyEndDate;

            public string PropertyGroup => _PropertyGroup;

            public bool CanEditPropertyGroup => _CanEditPropertyGroup;

            public string GroupViewName => _GroupViewName;

            public string GroupIdField => _GroupIdField;

            public string GroupDescripField => _GroupDescripField;

            public string GroupClassNameField => _GroupClassNameField;

            public string GroupStyleField => _GroupStyleField;

            public string GroupContentTemplate => _GroupContentTemplate;

            public string ItemViewName => _ItemViewName;

            public string ItemDescripField => _ItemDescripField;

            public string ItemStartDateField => _ItemStartDateField;

            public string ItemEndDateField => _ItemEndDateField;

            public string ItemGroupField => _ItemGroupField;

            public string ItemEditableField => _ItemEditableField;

            public string ItemClassNameField => _ItemClassNameField;

            public string ItemStyleField => _ItemStyleField;

            public string ItemTypeField => _ItemTypeField;

            public string ItemContentTemplate => _ItemContentTemplate;

            public string ItemVisibleFrameTemplate => _ItemVisibleFrameTemplate;

            public string OnMovingFunction => _OnMovingFunction;

            public string OnMoveFunction => _OnMoveFunction;

            public string OnDropObjectOnItemFunction => _OnDropObjectOnItemFunction;

            public string OnDeleteFunction => _OnDeleteFunction;

            public string OnAddFunction => _OnAddFunction;

            public string CustomOptions => _CustomOptions;

            public int DefaultTime => _DefaultTime;

            public int MaxItems => _MaxItems;

            /// <summary>
            /// Runs the stored procedure cgGetTimelineSetting on the Common connection and reads
            /// only the first row. If no row comes back, Rows[0] throws and the caller receives
            /// LocalizedException code LST_TIMELINE_SETTINGS_002. Assignment order matters:
            /// EntityConfiguration and each Property* field must be set before the CanEdit flag
            /// that reads them through the properties.
            /// </summary>
            public TimelineSetting(string TimelineSettingName)
            {
                try
                {
                    OBRIVIA.Localization.Translator tr = new OBRIVIA.Localization.Translator();
                    DataTable oTimelineSetting = new DataTable();
                    DataManager theDataManager = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings["Common"]);

                    // The result table is passed by reference and filled by the call; the setting
                    // name is the only parameter.
                    theDataManager.ExecuteStoredResult("[dbo].[cgGetTimelineSetting]", new BaseCollection() { { "TimelineSettingName", TimelineSettingName } }, ref oTimelineSetting);

                    this._TimelineSettingName = oTimelineSetting.Rows[0]["TimelineSettingName"].ToString();
                    // Only the descriptive texts are translated, in the Config area; names of
                    // fields, views and functions are kept as stored.
                    this._TimelineSettingDescrip = tr.Translate(oTimelineSetting.Rows[0]["TimelineSettingDescrip"].ToString(), OBRIVIA.Localization.eTranslation_Areas.Config);
                    // Builds the entity's configuration and user rights. Any failure there is
                    // caught below and rewrapped with this constructor's error code.
                    this._EntityConfiguration = new TimelineEntityConfiguration(oTimelineSetting.Rows[0]["ObjectName"].ToString());
                    // Convert.ToBoolean throws on a database null, so every flag column must hold
                    // a value or the whole setting fails to load.
                    this._Advanced = Convert.ToBoolean(oTimelineSetting.Rows[0]["Advanced"]);
                    this._Editable = Convert.ToBoolean(oTimelineSetting.Rows[0]["Editable"]);
                    this._EventPageTypeId = oTimelineSetting.Rows[0]["EventPageTypeId"].ToString();
                    this._WithGroups = Convert.ToBoolean(oTimelineSetting.Rows[0]["WithGroups"]);
                    this._ShowItemsWithoutGroup = Convert.ToBoolean(oTimelineSetting.Rows[0]["ShowItemsWithoutGroup"]);
                    this._TitleItemsWithoutGroup = tr.Translate(oTimelineSetting.Rows[0]["TitleItemsWithoutGroup"].ToString(), OBRIVIA.Localization.eTranslation_Areas.Config);
                    this._LayoutName = oTimelineSetting.Rows[0]["LayoutName"].ToString();
                    this._DefaultRangeName = oTimelineSetting.Rows[0]["DefaultRangeName"].ToString();
                    this._ShowControls = Convert.ToBoolean(oTimelineSetting.Rows[0]["ShowControls"]);
                    this._OnInsertOpenNewWithDefaults = Convert.ToBoolean(oTimelineSetting.Rows[0]["OnInsertOpenNewWithDefaults"]);
                    this._PropertyDescrip = oTimelineSetting.Rows[0]["PropertyDescrip"].ToString();
                    this._PropertyStartDate = oTimelineSetting.Rows[0]["PropertyStartDate"].ToString();
                    // Reads the property getters, which return the fields assigned just above;
                    // moving this before those assignments would check permissions for a null
                    // property name.
                    this._CanEditPropertyStartDate = GlobalVars.ConfToken.UserSecurity.CanEditProperty(this.EntityConfiguration.ObjectName, this.PropertyStartDate);
                    this._PropertyEndDate = oTimelineSetting.Rows[0]["PropertyEndDate"].ToString();
                    this._CanEditPropertyEndDate = GlobalVars.ConfToken.UserSecurity.CanEditProperty(this.EntityConfiguration.ObjectName, this.PropertyEndDate);
                    this._PropertyGroup = oTimelineSetting.Rows[0]["PropertyGroup"].ToString();
                    this._CanEditPropertyGroup = GlobalVars.ConfToken.UserSecurity.CanEditProperty(this.EntityConfiguration.ObjectName, this.PropertyGroup);
                    this._GroupViewName = oTimelineSetting.Rows[0]["GroupViewName"].ToString();

                    // Chooses where group field names come from. In simple mode with groups, a
                    // combo-box or look-up group property supplies its value field, display field
                    // and template. Any other case reads them from the setting row.
                    if (!Advanced && WithGroups)
                    {
                        // Indexes the object configuration by PropertyGroup, so in simple mode
                        // with groups the group property must exist on the entity.
                        if (GlobalVars.ConfToken.ObjectsConfiguration[this._EntityConfiguration.ObjectName].Properties[_PropertyGroup].ControlType == "fxControlComboBox" ||
                            GlobalVars.ConfToken.ObjectsConfiguration[this._EntityConfiguration.ObjectName].Properties[_PropertyGroup].ControlType == "fxControlLookUp")
                        {
                            this._GroupIdField = GlobalVars.ConfToken.ObjectsConfiguration[this._EntityConfiguration.ObjectName].Properties[_PropertyGroup].SQLValueField;
                            this._GroupDescripField = GlobalVars.ConfToken.ObjectsConfiguration[this._EntityConfiguration.ObjectName].Properties[_PropertyGroup].SQLDisplayField;

                            // The template comes from the property's own configuration, not from
                            // the setting row's GroupContentTemplate.
                            this._GroupContentTemplate = tr.TranslateMarker(GlobalVars.ConfToken.ObjectsConfiguration[this._EntityConfiguration.ObjectName].Properties[_PropertyGroup].Template);
                        }
                        else
                        {
                            this._GroupIdField = oTimelineSetting.Rows[0]["GroupIdField"].ToString();
                            this._GroupDescripField = oTimelineSetting.Rows[0]["GroupDescripField"].ToString();
                            this._GroupClassNameField = oTimelineSetting.Rows[0]["GroupClassNameField"].ToString();
                            this._GroupStyleField = oTimelineSetting.Rows[0]["GroupStyleField"].ToString();

                            // This branch is reached only when Advanced is false, so the condition
                            // always yields null here.
                            this._GroupContentTemplate = Advanced ? tr.TranslateMarker(oTimelineSetting.Rows[0]["GroupContentTemplate"].ToString()) : null;
                        }
                    }
                    else
                    {
                        this._GroupIdField = oTimelineSetting.Rows[0]["GroupIdField"].ToString();
                        this._GroupDescripField = oTimelineSetting.Rows[0]["GroupDescripField"].ToString();
                        this._GroupClassNameField = oTimelineSetting.Rows[0]["GroupClassNameField"].ToString();
                        this._GroupStyleField = oTimelineSetting.Rows[0]["GroupStyleField"].ToString();

                        // Reached in advanced mode or when groups are off; the group template is
                        // translated only in advanced mode.
                        this._GroupContentTemplate = Advanced ? tr.TranslateMarker(oTimelineSetting.Rows[0]["GroupContentTemplate"].ToString()) : null;
                    }

                    this._ItemViewName = oTimelineSetting.Rows[0]["ItemViewName"].ToString();
                    this._ItemDescripField = oTimelineSetting.Rows[0]["ItemDescripField"].ToString();
                    this._ItemStartDateField = oTimelineSetting.Rows[0]["ItemStartDateField"].ToString();
                    this._ItemEndDateField = oTimelineSetting.Rows[0]["ItemEndDateField"].ToString();
                    this._ItemGroupField = oTimelineSetting.Rows[0]["ItemGroupField"].ToString();
                    this._ItemEditableField = oTimelineSetting.Rows[0]["ItemEditableField"].ToString();
                    this._ItemClassNameField = oTimelineSetting.Rows[0]["ItemClassNameField"].ToString();
                    this._ItemStyleField = oTimelineSetting.Rows[0]["ItemStyleField"].ToString();
                    this._ItemTypeField = oTimelineSetting.Rows[0]["ItemTypeField"].ToString();
                    // Item templates are translated in every mode, unlike the group template.
                    this._ItemContentTemplate = tr.TranslateMarker(oTimelineSetting.Rows[0]["ItemContentTemplate"].ToString());
                    this._ItemVisibleFrameTemplate = tr.TranslateMarker(oTimelineSetting.Rows[0]["ItemVisibleFrameTemplate"].ToString());
                    this._OnMovingFunction = oTimelineSetting.Rows[0]["OnMovingFunction"].ToString();

                    // Column checks let a result set without these handler columns still load; the
                    // matching field then stays null.
                    if (oTimelineSetting.Columns.Contains("OnMoveFunction"))
                    {
                        this._OnMoveFunction = oTimelineSetting.Rows[0]["OnMoveFunction"].ToString();
                    }
                    this._OnDropObjectOnItemFunction = oTimelineSetting.Rows[0]["OnDropObjectOnItemFunction"].ToString();

                    if (oTimelineSetting.Columns.Contains("OnDeleteFunction"))
                    {
                        this._OnDeleteFunction = oTimelineSetting.Rows[0]["OnDeleteFunction"].ToString();
                    }
                    if (oTimelineSetting.Columns.Contains("OnAddFunction"))
                    {
                        this._OnAddFunction = oTimelineSetting.Rows[0]["OnAddFunction"].ToString();
                    }

                    // Placeholders in the custom options are resolved against the current user
                    // through ParseDefaultVars before the text is stored.
                    this._CustomOptions = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(oTimelineSetting.Rows[0]["CustomOptions"].ToString());
                    // Convert.ToInt32 throws on a database null, so DefaultTime must always have a
                    // value.
                    this._DefaultTime = Convert.ToInt32(oTimelineSetting.Rows[0]["DefaultTime"]);

                    // A present, non-null MaxItems is converted with ToInt16, so it must be at
                    // most 32767. A larger value throws OverflowException and fails the whole
                    // setting.
                    if (oTimelineSetting.Columns.Contains("MaxItems") && !Convert.IsDBNull(oTimelineSetting.Rows[0]["MaxItems"]))
                    {
                        this._MaxItems = Convert.ToInt16(oTimelineSetting.Rows[0]["MaxItems"]);
                    }
                    else
                    {
                        this._MaxItems = 5000;
                    }

                }
                catch (Exception ex)
                {
                    // Wraps any failure, including one from the nested entity configuration, with
                    // the settings error code.
                    throw new LocalizedException(ex, "LST_TIMELINE_SETTINGS_002");
                }
            }
        }

        /// <summary>
        /// Resolves an object's configuration and combines its insert, update and delete switches
        /// with the current user's rights for that object.
        /// </summary>
        public class TimelineEntityConfiguration
        {

            private readonly string _ObjectName;
            private readonly string _CollectionName;
            private readonly string _TableName;
            private readonly ArrayList _ObjectKeys;

            private readonly bool _CanInsert;
            private readonly bool _CanUpdate;
            private readonly bool _CanDelete;

            public string ObjectName => _ObjectName;

            public string CollectionName => _CollectionName;

            public string TableName => _TableName;

            public ArrayList ObjectKeys => _ObjectKeys;

            public bool CanInsert => _CanInsert;

            public bool CanUpdate => _CanUpdate;

            public bool CanDelete => _CanDelete;

            /// <summary>
            /// Looks the object up by name in the shared configuration; an unknown name fails and
            /// becomes LocalizedException code LST_TIMELINE_SETTINGS_001.
            /// </summary>
            public TimelineEntityConfiguration(string ObjectName)
            {
                try
                {
                    this._ObjectName = ObjectName;

                    var obj = OBRIVIA.Web.GlobalVars.ConfToken.ObjectsConfiguration[ObjectName];

                    _CollectionName = obj.ParentName;
                    _TableName = obj.TableName;
                    // Stores the configuration's own KeyFields ArrayList reference, so changes
                    // made through ObjectKeys reach that same list.
                    _ObjectKeys = obj.KeyFields;

                    // Because && short-circuits, the user security check runs only when the object
                    // itself allows inserts; the optional arguments are passed as null.
                    _CanInsert = obj.CanInsert && OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.CanInsertObject(OBRIVIA.Web.GlobalVars.ConfToken.ObjectsConfiguration[ObjectName],
                        null,
                        null,
                        null);

                    // Follows the same rule for updates: the object must allow it and the current
                    // user must pass CanUpdateObject.
                    _CanUpdate = obj.CanUpdate && OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.CanUpdateObject(OBRIVIA.Web.GlobalVars.ConfToken.ObjectsConfiguration[ObjectName],
                        null,
                        null);

                    // Follows the same rule for deletes.
                    _CanDelete = obj.CanDelete && OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.CanDeleteObject(OBRIVIA.Web.GlobalVars.ConfToken.ObjectsConfiguration[ObjectName],
                        null,
                        null);
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, "LST_TIMELINE_SETTINGS_001");
                }
            }
        }

        /// <summary>
        /// Payload for the timeline view: its setting, item rows, group rows, defaults, toolbar and
        /// search data, all filled in one constructor. When serialized with Newtonsoft.Json,
        /// FilterWhere is left out and ObjectWhere is sent encrypted.
        /// </summary>
        public class TimelineHelper
        {
            /// <summary>
            /// Holds the plaintext filter; the constructor reads this field directly so that SQL
            /// never receives the encrypted text the property returns.
            /// </summary>
            private string _ObjectWhere;
            private string _FilterWhere;

            private readonly TimelineSetting _TimelineSetting;
            /// <summary>
            /// Although readonly, the constructor may replace this list with group rows from a
            /// property or a view. Otherwise it stays empty or is filled with distinct item values.
            /// </summary>
            private readonly List<BaseCollection> _Groups = new List<BaseCollection>();
            private List<BaseCollection> _Items = new List<BaseCollection>();
            private readonly BaseCollection _Defaults;

            private readonly ModuleToolbar _Toolbar;

            private readonly SearchSettingsCollection _SearchSettings;
            private readonly UserSavedSearchesCollection _SavedSearches;

            public TimelineSetting TimelineSetting => _TimelineSetting;

            public List<BaseCollection> Groups => _Groups;

            public List<BaseCollection> Items
            {
                get { return _Items; }
                set { _Items = value; }
            }

            public BaseCollection Defaults => _Defaults;

            public ModuleToolbar Toolbar => _Toolbar;

            /// <summary>
            /// The getter encrypts the plaintext on every read, and the setter stores plaintext as
            /// given.
            /// </summary>
            public string ObjectWhere
            {
                get
                {
                    Encryption enc = new Encryption();

                    return enc.Encrypt(_ObjectWhere);
                }
                set => _ObjectWhere = value;
            }

            [JsonIgnore]
            public string FilterWhere
            {
                get => _FilterWhere;
                set => _FilterWhere = value;
            }

            public SearchSettingsCollection SearchSettings => _SearchSettings;

            public UserSavedSearchesCollection SavedSearches => _SavedSearches;

            /// <summary>
            ///     Controls Timeline helper constructor
            ///     Create Timeline by timeline configuration name and object configuration name
            /// </summary>
            /// <param name="ObjectName">Object Settings Name</param>
            /// <param name="TimelineSettingName">Timeline Setting Name</param>
            public TimelineHelper(string ObjectName, string ObjectWhere, string TimelineSettingName, string searchId, filterHelper[] filterValues, ModuleToolbar Toolbar)
            {
                // The order is: load the setting, check that it belongs to ObjectName, load items,
                // then groups, defaults, toolbar and search data.
                try
                {
                    // A blank setting name is rejected before any database access.
                    if (Util.IsBlank(TimelineSettingName))
                    {
                        throw new LocalizedException("pelleNo_Exceptions_00011", LocalizedException.SeverityTypes.Error);
                    }

                    ////Recupera la configuración del timeline
                    _TimelineSetting = new TimelineSetting(TimelineSettingName);

                    ////Comprueba que el timeline sea del objeto mostrado
                    if (this.TimelineSetting.EntityConfiguration.ObjectName != ObjectName)
                    {
                        // The setting must describe the same object the module shows; otherwise
                        // construction stops with LST_TIMELINE_003.
                        throw new LocalizedException("LST_TIMELINE_003", LocalizedException.SeverityTypes.Error);
                    }

                    //recupera objeto
                    var Entities = new EntityCollection(GlobalVars.ConfToken.ObjectsConfiguration[this.TimelineSetting.EntityConfiguration.ObjectName].ParentName,
                        GlobalVars.ConfToken);

                    // Stores plaintext through the setter; later steps read _ObjectWhere, never
                    // the encrypting getter.
                    this.ObjectWhere = ObjectWhere;

                    // Null unless both a search id and filter values were supplied.
                    this.FilterWhere = Timeline.CheckSearchWhere(searchId, filterValues, Entities);

                    // Simple mode pages the entity's own data and advanced mode reads the
                    // ItemViewName data view. Both are limited to MaxItems rows and use the
                    // combined filter. For example, an object filter "X" with no search gives "X"
                    // unchanged.
                    this.Items = SQLUtilities.DataTableToList(!this.TimelineSetting.Advanced ? Entities.GetPageData(0, this.TimelineSetting.MaxItems, Timeline.AddFilterWhere(_ObjectWhere, this.FilterWhere), true) : Entities.GetDataView(this.TimelineSetting.ItemViewName, 0, this.TimelineSetting.MaxItems, Timeline.AddFilterWhere(_ObjectWhere, this.FilterWhere), ""), GlobalVars.ConfToken);

                    ////Recupera grupos
                    if (!this.TimelineSetting.Advanced)
                    {
                        // Simple mode builds groups only when WithGroups is set; without it Groups
                        // stays empty.
                        if (this.TimelineSetting.WithGroups)
                        {
                            // The group list comes from the property's list values for three
                            // control types. This check also accepts fxControlMoneyCurrency, which
                            // the TimelineSetting constructor does not, so for that type the group
                            // field names come from the setting row.
                            if (GlobalVars.ConfToken.ObjectsConfiguration[this.TimelineSetting.EntityConfiguration.ObjectName].Properties[this.TimelineSetting.PropertyGroup].ControlType == "fxControlComboBox" ||
                                GlobalVars.ConfToken.ObjectsConfiguration[this.TimelineSetting.EntityConfiguration.ObjectName].Properties[this.TimelineSetting.PropertyGroup].ControlType == "fxControlLookUp" ||
                                GlobalVars.ConfToken.ObjectsConfiguration[this.TimelineSetting.EntityConfiguration.ObjectName].Properties[this.TimelineSetting.PropertyGroup].ControlType == "fxControlMoneyCurrency")
                            {
                                // The changes below are made on a new ObjectProperty filled by
                                // CloneFrom, not on the configured property itself.
                                ObjectProperty myProp = new ObjectProperty();

                                myProp.CloneFrom(GlobalVars.ConfToken.ObjectsConfiguration[this.TimelineSetting.EntityConfiguration.ObjectName].Properties[this.TimelineSetting.PropertyGroup]);

                                // DropDownRows is raised to Int32.MaxValue before LoadListvalues
                                // runs, so that setting does not cap the number of groups.
                                myProp.DropDownRows = Int32.MaxValue;

                                // When the property names a security object, the list query is
                                // narrowed to rows the user may see in that object's default child
                                // collection.
                                if (!Util.IsBlank(myProp.SecurityObject))
                                {
                                    myProp.SQLSentence = SQLUtilities.AddWhere(myProp._SQlSentence, GlobalVars.ConfToken.UserSecurity.GetCollectionVisibleFilter(GlobalVars.ConfToken.ObjectsConfiguration.Objects(myProp.SecurityObject).DefaultChild));
                                }

                                myProp.LoadListvalues(GlobalVars.ConfToken);

                                // Replaces the initial empty list with the loaded list values.
                                _Groups = myProp.DropDownValues;
                            }
                            else
                            {
                                // Any other control type makes one group per distinct group value
                                // among the loaded items. Items with values A, B, A give groups A
                                // and B. Only loaded items count, so the MaxItems cap also limits
                                // groups.
                                foreach (var Group in (from x in Items.AsEnumerable() select x[this.TimelineSetting.PropertyGroup]).Distinct())
                                {
                                    _Groups.Add(new BaseCollection { { this.TimelineSetting.PropertyGroup, Group } });
                                }
                            }
                        }
                    }
                    else
                    {
                        // Advanced mode reads groups from the GroupViewName data view when
                        // WithGroups is set.
                        if (this.TimelineSetting.WithGroups)
                        {
                            DataManager theDataManager = null;
                            try
                            {
                                // The connection id comes from the group view's data view
                                // configuration on the collection's child object.
                                string ConnStringId = GlobalVars.ConfToken.ObjectsConfiguration[Entities.ChildConfiguration.ObjectName].DataViews[this.TimelineSetting.GroupViewName].ConnStringId;

                                // A user connection without an SQL context gets a plain
                                // DataManager; otherwise its context and pre and post statements
                                // are passed on.
                                if (Entities.UserConnectionString.SQLContext == null)
                                {
                                    theDataManager = new DataManager(ConnStringId);
                                }
                                else
                                {
                                    theDataManager = new DataManager(ConnStringId, true, Entities.UserConnectionString.SQLContext, Entities.UserConnectionString.PreSQLContext, Entities.UserConnectionString.PostSQLContext);
                                }

                                string ViewSentence = Entities.buildSQLViewSentence(this.TimelineSetting.GroupViewName, "", "", true);

                                // Only the object filter is substituted for _Where, so groups are
                                // not narrowed by the saved-search filter that applies to items.
                                this._Groups = SQLUtilities.DataTableToList(theDataManager.DataSet(Util.ParseString(ViewSentence, new BaseCollection { { "_Where", _ObjectWhere } })).Tables[0], GlobalVars.ConfToken);
                            }
                            catch (Exception ex)
                            {
                                // The failure names the group view in the localized message.
                                throw new LocalizedException(ex, "LST_TIMELINE_004", new string[] { this.TimelineSetting.GroupViewName });
                            }
                            finally
                            {
                                // The null-conditional call covers a failure before the
                                // DataManager was created.
                                theDataManager?.Close();
                            }
                        }
                    }

                    this._Defaults = Entities.ParentDefaults;

                    // A toolbar is built only when the module defines one; otherwise it stays
                    // null.
                    this._Toolbar = !Util.IsBlank(Toolbar) ? Entities.GetToolBar(Toolbar) : null;

                    // Search settings and saved searches are both loaded for the object's parent
                    // collection name.
                    this._SearchSettings = List.LoadFilters(GlobalVars.ConfToken.ObjectsConfiguration[this.TimelineSetting.EntityConfiguration.ObjectName].ParentName);
                    this._SavedSearches = List.LoadUserSavedSearches(GlobalVars.ConfToken.ObjectsConfiguration[this.TimelineSetting.EntityConfiguration.ObjectName].ParentName);
                }
                catch (Exception ex)
                {
                    // Any failure in the steps above goes to
                    // LocalizedException.ThrowLocalizedException.
                    LocalizedException.ThrowLocalizedException(ex);
                }
            }
        }
    }
}
