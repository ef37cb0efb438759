using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Globalization;
using System.Linq;
using System.Reflection;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.Cryptography;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>An object's row of sysObject, its properties and the rights of the token's user on it.</summary>
    [Serializable]
    public partial class ObjectSettings : IObjectSettings
    {
        public enum eUpdateType { Standard, ERPStoredProcedure }
        /// <summary>What a reload of an object's settings refreshes: in this core, the whole object each time.</summary>
        public enum eReloadType { All, Properties, FilterPropertiesDesign, search, datagrid }

        public string ObjectName { get; }
        public string TableName { get; }
        /// <summary>The key columns, in key order (strings).</summary>
        public System.Collections.ArrayList KeyFields { get; }
        public string IdentityField { get; }
        public string ConnStringId { get; }
        public ObjectPropertyCollection Properties { get; } = new ObjectPropertyCollection();
        public bool CanInsert { get; }
        public bool CanUpdate { get; }
        public bool CanDelete { get; }
        /// <summary>Whether the user sees the object's rows: an administrator, or a role with a rights row.</summary>
        public bool CanView { get; }
        /// <summary>The collection object whose rows this object stands for (its DefaultChild), or the object itself.</summary>
        public string ParentName { get; }
        /// <summary>Whether the object is handed to processes as a collection of its rows.</summary>
        public bool IsCollection { get; }
        /// <summary>The object that stands for a collection's rows.</summary>
        public string DefaultChild { get; }
        public string IconClass { get; }
        /// <summary>The form-logic process run when the object's form opens.</summary>
        public string LoadProcessName { get; }
        /// <summary>The object's title, its row's values as {Column}.</summary>
        /// <summary>The object's image, beside its icon.</summary>
        public string ImagePath { get; }
        /// <summary>The object's title; {Column} markers give a row's own.</summary>
        public string Description { get; }
        public bool Offline { get; }
        /// <summary>The database schema of the object's table.</summary>
        public string Schema { get; }
        /// <summary>The description, its {Column} markers to be parsed.</summary>
        public string ParsedDescription => Description;
        /// <summary>The processes run before and after an insert, update and delete, and the chains that hold the step itself.</summary>
        public string BeforeInsert { get; }
        public string AfterInsert { get; }
        public string BeforeUpdate { get; }
        public string AfterUpdate { get; }
        public string BeforeDelete { get; }
        public string AfterDelete { get; }
        public string InsertProcessName { get; }
        public string UpdateProcessName { get; }
        public string DeleteProcessName { get; }
        public eUpdateType InsertType { get; }
        public eUpdateType UpdateType { get; }
        /// <summary>What the Web API offers of the object: insert, view a row, edit, delete, view the collection.</summary>
        public bool WebAPICanInsert { get; }
        public bool WebAPICanView { get; }
        public bool WebAPICanEdit { get; }
        public bool WebAPICanDelete { get; }
        public bool WebAPICanViewCollection { get; }
        /// <summary>The object's relations to the rows of other objects (sysObjectRelation), by related object.</summary>
        public ObjectRelationsSettingsCollection RelatedObjects { get; } = new ObjectRelationsSettingsCollection();
        /// <summary>The processes of the object's menu (sysObjectProcess), by process name, in menu order.</summary>
        public Dictionary<string, ObjectProcess> ProcessCollection { get; } = new Dictionary<string, ObjectProcess>(StringComparer.OrdinalIgnoreCase);
        /// <summary>The key fields (FieldSettings of the table's key columns), in key order.</summary>
        public ObjectPropertyCollection Keys { get; } = new ObjectPropertyCollection();
        /// <summary>The (first) key field, which identifies a row.</summary>
        public string UniqueIdentifier => (string)KeyFields[0];
        /// <summary>The object's data views by name (sysObjectDataView).</summary>
        public ObjectDataViewCollection DataViews { get; } = new ObjectDataViewCollection();

        /// <summary>What a select of the view reads from: the view's sentence under the table's name, or the table when the object has no such view.</summary>
        public string ViewSource(string viewName) => DataViews.Contains(viewName) ? "(" + DataViews[viewName].SQLSentence + ") " + TableName : TableName;

        /// <summary>Whether the object is the parent of the other: it has a relation to the other's rows.</summary>
        public bool AreParents(string objectName) => RelatedObjects.ContainsKey(objectName);

        [NonSerialized]
        private readonly DataManager settingsDataManager;

        /// <summary>The object's searches with their properties (flxFilter_Searches).</summary>
        public SearchSettingsCollection SearchSettings() => SearchSettingsCollection.Load(settingsDataManager, ObjectName);

        /// <summary>The object's names, keys, rights and properties, as the UI reads them.</summary>
        public ObjBasicConfig getObjBasicConfig()
        {
            var config = new ObjBasicConfig
            {
                ObjectName = ObjectName,
                Description = Description,
                ParentName = ParentName,
                IconClass = IconClass,
                ImagePath = ImagePath,
                KeyFields = KeyFields.Cast<string>().ToArray(),
                CanInsert = CanInsert,
                CanUpdate = CanUpdate,
                CanDelete = CanDelete,
                CanView = CanView
            };
            foreach (ObjectProperty property in Properties.Values)
            {
                config.Properties.Add(new BaseCollection { { "Name", property.Name }, { "Label", property.Label }, { "DataType", property.DataType } });
            }
            return config;
        }

        public ObjectSettings(string objectName, ConfToken confToken) : this(objectName, confToken.GetDataManager(confToken.ConnStringId), confToken.UserSecurity) { }

        /// <summary>The object's settings read through dm, with the user's rights; without a user, as the system sees them (every right).</summary>
        internal ObjectSettings(string objectName, DataManager dm, UserSecurity user)
        {
            settingsDataManager = dm;
            var name = new BaseCollection { { "@ObjectName", objectName } };
            DataTable obj = dm.DataTable("select * from sysObject where ObjectName = @ObjectName", name)
                ?? throw dm.LastException;
            if (obj.Rows.Count == 0)
            {
                throw new LocalizedException("Object " + objectName + " is not configured.");
            }
            DataRow row = obj.Rows[0];
            ObjectName = (string)row["ObjectName"];
            TableName = (string)row["TableName"];
            KeyFields = new System.Collections.ArrayList(((string)row["KeyFields"]).Replace(" ", "").Split(','));
            foreach (string key in KeyFields)
            {
                Keys.Add(key, new FieldSettings(null, key, row["SchemaName"] as string, true, key.Equals(row["IdentityField"] as string, StringComparison.OrdinalIgnoreCase), false, typeof(object), true, TableName, -1, false, DbType.Object));
            }
            IdentityField = row["IdentityField"] as string;
            ConnStringId = (string)row["ConnStringId"];
            IsCollection = (bool)row["IsCollection"];
            DefaultChild = row["DefaultChild"] as string;
            IconClass = row["IconClass"] as string;
            LoadProcessName = row["LoadProcessName"] as string;
            Description = row["Description"] as string;
            Offline = (bool)row["Offline"];
            Schema = row["SchemaName"] as string;
            BeforeInsert = row["BeforeInsert"] as string;
            AfterInsert = row["AfterInsert"] as string;
            BeforeUpdate = row["BeforeUpdate"] as string;
            AfterUpdate = row["AfterUpdate"] as string;
            BeforeDelete = row["BeforeDelete"] as string;
            AfterDelete = row["AfterDelete"] as string;
            InsertProcessName = row["InsertProcessName"] as string;
            UpdateProcessName = row["UpdateProcessName"] as string;
            DeleteProcessName = row["DeleteProcessName"] as string;
            InsertType = (eUpdateType)Convert.ToInt32(row["InsertType"]);
            UpdateType = (eUpdateType)Convert.ToInt32(row["UpdateType"]);
            WebAPICanInsert = (bool)row["WebAPICanInsert"];
            WebAPICanView = (bool)row["WebAPICanView"];
            WebAPICanEdit = (bool)row["WebAPICanEdit"];
            WebAPICanDelete = (bool)row["WebAPICanDelete"];
            WebAPICanViewCollection = (bool)row["WebAPICanViewCollection"];

            foreach (DataRow property in dm.DataTable("select * from sysObjectProperty where ObjectName = @ObjectName order by PropertyOrder", name).Rows)
            {
                Properties.Add((string)property["PropertyName"], ObjectProperty.FromRow<ObjectProperty>(property));
            }
            CompleteKeys();
            // The table's other columns are properties too, without a definition (the designer offers them to be defined).
            DataTable columns = new DataManager(DataManager.Resolve(ConnStringId, user?.ConnectionStrings)).DataTable("select * from " + TableName + " where 1 = 0");
            foreach (DataColumn column in columns?.Columns.Cast<DataColumn>().Where(column => !Properties.ContainsKey(column.ColumnName)) ?? Enumerable.Empty<DataColumn>())
            {
                Properties.Add(column.ColumnName, new ObjectProperty(column.ColumnName) { ObjectName = ObjectName, DataType = column.DataType.FullName });
            }
            ObjectProperty.AddDependencies(Properties, dm.DataTable("select * from sysObjectPropertyDependency where ObjectName = @ObjectName", name));

            foreach (DataRow relation in dm.DataTable("select RelationName, RelatedObject, Description, ParentFields, ChildFields from sysObjectRelation where ObjectName = @ObjectName order by MenuOrder", name).Rows)
            {
                string[] parentFields = ((string)relation["ParentFields"]).Replace(" ", "").Split(','), childFields = ((string)relation["ChildFields"]).Replace(" ", "").Split(',');
                RelatedObjects[(string)relation["RelatedObject"]] = new ObjectRelationSettings
                {
                    RelationName = (string)relation["RelationName"],
                    ObjectName = (string)relation["RelatedObject"],
                    Description = relation["Description"] as string,
                    Relation = string.Join("|", parentFields.Select((field, i) => field + "=" + childFields[i]))
                };
            }

            foreach (DataRow process in dm.DataTable("select ProcessName from sysObjectProcess where ObjectName = @ObjectName order by MenuOrder", name).Rows)
            {
                ProcessCollection.Add((string)process["ProcessName"], new ObjectProcess { ProcessName = (string)process["ProcessName"], ObjectName = ObjectName });
            }

            foreach (DataRow view in dm.DataTable("select ViewName, SQLSentence, ConnStringId, IsDefault, WebApiCanView, PrimaryKeys from sysObjectDataView where ObjectName = @ObjectName", name).Rows)
            {
                DataViews.Add((string)view["ViewName"], new ObjectDataViewSettings
                {
                    Name = (string)view["ViewName"],
                    SQLSentence = (string)view["SQLSentence"],
                    ConnStringId = view["ConnStringId"] as string ?? ConnStringId,
                    IsDefault = (bool)view["IsDefault"],
                    WebApiCanView = (bool)view["WebApiCanView"],
                    PrimaryKeys = (view["PrimaryKeys"] as string ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
                });
            }

            ParentName = dm.GetValue("select ObjectName from sysObject where DefaultChild = @ObjectName", name) as string ?? ObjectName;
            ImagePath = dm.GetValue("select ImagePath from sysObject where ObjectName = @ObjectName", name) as string;

            name.Add("@RoleId", user?.RoleId ?? 0);
            DataTable rights = dm.DataTable("select CanInsert, CanUpdate, CanDelete from sysObjectRight where ObjectName = @ObjectName and RoleId = @RoleId", name);
            bool admin = user == null || user.IsAdministrator, granted = rights.Rows.Count > 0;
            CanInsert = admin || granted && (bool)rights.Rows[0]["CanInsert"];
            CanUpdate = admin || granted && (bool)rights.Rows[0]["CanUpdate"];
            CanDelete = admin || granted && (bool)rights.Rows[0]["CanDelete"];
            CanView = admin || granted;
        }
    }

    /// <summary>A property of an object (a row of sysObjectProperty) or a parameter of a process.</summary>
    [Serializable]
    public class ObjectProperty
    {
        public string Name { get; set; }
        public string ObjectName { get; set; }
        public string DataType { get; set; } = "string";
        public bool DetachedFromDB { get; set; }
        public string Label { get; set; }
        public string PlaceHolder { get; set; }
        public string IsRequiredMessage { get; set; }
        public string DefaultValue { get; set; }
        public string ControlType { get; set; }
        public string CssClass { get; set; }
        public bool IsRequired { get; set; }
        public bool Locked { get; set; }
        public bool Hide { get; set; }
        public bool ClientReadOnly { get; set; }
        public bool CanView { get; set; } = true;
        public bool CanEdit { get; set; } = true;
        public bool CauseRefresh { get; set; }
        /// <summary>Whether the property has a row of sysObjectProperty (not only a column of the table).</summary>
        public bool HasDefinition { get; set; }
        public int PositionX { get; set; }
        public int PositionY { get; set; }
        public int Height { get; set; } = 1;
        public int Width { get; set; }
        /// <summary>The SQL that gives the property's values to choose from (a drop-down's items), as configured.</summary>
        public string _SQlSentence { get; set; }
        public string _SQLEditSentence { get; set; }
        /// <summary>The list's SQL as the browser gets it: encrypted.</summary>
        public string SQLSentence { get; set; }
        /// <summary>The column of the list's rows that holds the value.</summary>
        public string SQLValueField { get; set; }
        /// <summary>The column of the list's rows that the user sees, and the template an item is shown with.</summary>
        public string SQLDisplayField { get; set; }
        public string Template { get; set; }
        /// <summary>A list property's extra join conditions: "ListColumn=TableColumn", separated by '|'.</summary>
        public string WhereSentence { get; set; }
        /// <summary>Whether the Web API's definition leaves the property out.</summary>
        public bool WebApiHidden { get; set; }
        /// <summary>The property's description in the Web API's definition.</summary>
        public string DescriptionInApi { get; set; }
        /// <summary>Whether the Web API's definition lists the values of the property's list.</summary>
        public bool ShowValuesInApi { get; set; }
        public string SQLValidator { get; set; }
        public string ConnStringId { get; set; }
        public int DropDownRows { get; set; }
        public List<BaseCollection> DropDownValues { get; set; }
        public string OnChangeProcessName { get; set; }
        public string WebComponent { get; set; }
        public string Separator { get; set; }
        public string ObjNameLink { get; set; }
        public string SecurityObject { get; set; }
        /// <summary>Whether a row the REST calls insert keeps the property's default value when none is given.</summary>
        public bool PersistDefaultValue { get; set; }
        /// <summary>A key field's table and type, and its column.</summary>
        public string TableName { get; set; }
        public Type FieldType { get; set; }
        public string FieldName { get => Name; set => Name = value; }
        public string AllowNewObject { get; set; }
        public string ComboAllowSave_Object { get; set; }
        public bool CanView_ComboObject { get; set; } = true;
        public bool CanEdit_ComboObject { get; set; } = true;
        public bool CanInsert_ComboObject { get; set; } = true;
        public bool ComboAllowSave_CanInsert { get; set; } = true;
        /// <summary>The extensions a file or image property takes: a name of OBRIVIA_Configurations.</summary>
        public string ExtensionId { get; set; }
        public string RootPath { get; set; }
        public string RootPathType { get; set; }
        /// <summary>Whether a change to the property re-evaluates the dependencies of the properties it changes.</summary>
        public bool CascadeDependencies { get; set; }
        /// <summary>The properties whose state depends on this one's value (ObjectDependantProperty).</summary>
        public ArrayList DependingProperties { get; set; } = new ArrayList();

        /// <summary>Whether the property holds a value of the row: one that is a column of its table.</summary>
        public bool IsValuableType() => !DetachedFromDB;

        public ObjectProperty() { }

        public ObjectProperty(string name)
        {
            Name = name;
        }

        /// <summary>Sets each property of target that the row holds a column of, by name.</summary>
        internal static void Fill(object target, DataRow row)
        {
            foreach (DataColumn column in row.Table.Columns)
            {
                PropertyInfo property = target.GetType().GetProperty(column.ColumnName, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                if (property != null && property.CanWrite && row[column] != DBNull.Value)
                {
                    property.SetValue(target, Convert.ChangeType(row[column], property.PropertyType, CultureInfo.InvariantCulture));
                }
            }
        }

        /// <summary>Adds each row of dependencies (sysObjectPropertyDependency's columns) to its property's DependingProperties.</summary>
        internal static void AddDependencies(ObjectPropertyCollection properties, DataTable dependencies)
        {
            foreach (DataRow dependency in dependencies.Rows)
            {
                var depending = new ObjectDependantProperty();
                Fill(depending, dependency);
                if (properties.TryGetValue(depending.PropertyName, out ObjectProperty property))
                {
                    property.DependingProperties.Add(depending);
                }
            }
        }

        internal static T FromRow<T>(DataRow row) where T : ObjectProperty, new()
        {
            var property = new T();
            property.Configure(row);
            return property;
        }

        /// <summary>
        /// Takes the settings of a row of sysObjectProperty (or of a parameter, named by ParamName): its list's SQL
        /// (SQLSentence, SQLEditSentence) in _SQlSentence and _SQLEditSentence, and encrypted for the browser in
        /// SQLSentence; its validator encrypted.
        /// </summary>
        internal void Configure(DataRow row)
        {
            HasDefinition = true;
            Fill(this, row);
            Name = (string)row[row.Table.Columns.Contains("PropertyName") ? "PropertyName" : "ParamName"];
            _SQLEditSentence = row.Table.Columns.Contains("SQLEditSentence") ? Util.ObjectToStr(row["SQLEditSentence"]) : null;
            if (!Util.IsBlank(SQLSentence))
            {
                _SQlSentence = SQLSentence;
                SQLSentence = new Encryption().Encrypt(_SQlSentence);
            }
            if (!Util.IsBlank(SQLValidator))
            {
                SQLValidator = new Encryption().Encrypt(SQLValidator);
            }
        }

        /// <summary>Loads the list's rows (its SQL on its connection, the user's variables parsed).</summary>
        public void LoadListvalues(ConfToken confToken)
        {
            if (Util.IsBlank(SQLSentence) || Util.IsBlank(ConnStringId))
            {
                return;
            }
            DataManager dm = confToken.GetDataManager(ConnStringId);
            DataTable rows = dm.DataTable(confToken.UserSecurity.ParseDefaultVars(new Encryption().DeCrypt(SQLSentence))) ?? throw dm.LastException;
            DropDownValues = rows.DataTableToList(confToken);
        }

        /// <summary>Takes the settings of another definition (a custom property) for this one.</summary>
        public void SetNewvalues(ObjectProperty custom)
        {
            MergeValues(this, custom);
        }

        /// <summary>Copies every setting of source.</summary>
        public void CloneFrom(ObjectProperty source)
        {
            foreach (PropertyInfo property in typeof(ObjectProperty).GetProperties())
            {
                property.SetValue(this, property.GetValue(source));
            }
        }

        /// <summary>This takes baseProperty's settings, then each setting that custom gives (not empty), its name aside.</summary>
        public void MergeValues(ObjectProperty baseProperty, ObjectProperty custom)
        {
            var blank = new ObjectProperty();
            foreach (PropertyInfo property in typeof(ObjectProperty).GetProperties())
            {
                object value = property.GetValue(custom);
                bool given = property.Name != "Name" && !Equals(value, property.GetValue(blank)) && !(value is ArrayList list && list.Count == 0);
                property.SetValue(this, given ? value : property.GetValue(baseProperty));
            }
        }
    }

    [Serializable]
    public class ObjectPropertyCollection : Dictionary<string, ObjectProperty>
    {
        public ObjectPropertyCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        public bool Contains(string name) => ContainsKey(name);

        public void Add(ObjectProperty property) => Add(property.Name, property);

        protected ObjectPropertyCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }

    /// <summary>The settings of the objects a token has used, each loaded on first use.</summary>
    [Serializable]
    public class ObjectSettingsCollection
    {
        private readonly Dictionary<string, ObjectSettings> loaded = new Dictionary<string, ObjectSettings>(StringComparer.OrdinalIgnoreCase);
        private readonly ConfToken confToken;

        public ObjectSettingsCollection(ConfToken confToken)
        {
            this.confToken = confToken;
        }

        public ObjectSettings this[string objectName]
        {
            get
            {
                lock (loaded)
                {
                    if (!loaded.TryGetValue(objectName, out ObjectSettings settings))
                    {
                        loaded[objectName] = settings = new ObjectSettings(objectName, confToken);
                    }
                    return settings;
                }
            }
        }

        /// <summary>The names of all configured objects.</summary>
        public HashSet<string> Objects()
        {
            DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
            DataTable names = dm.DataTable("select ObjectName from sysObject") ?? throw dm.LastException;
            var objects = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (DataRow name in names.Rows)
            {
                objects.Add((string)name["ObjectName"]);
            }
            return objects;
        }

        public ObjectSettings Objects(string objectName) => this[objectName];

        /// <summary>Forgets the object's settings: they are read again on next use.</summary>
        public void Reload(string objectName, ObjectSettings.eReloadType reloadType = ObjectSettings.eReloadType.All) => Reload(null, objectName);

        /// <summary>Forgets the object's settings (of the area named, e.g. its QuickSettings), so they are read again on next use.</summary>
        public void Reload(string area, string objectName)
        {
            lock (loaded)
            {
                loaded.Remove(objectName);
            }
        }

        /// <summary>Every configured object, its settings loaded on first use.</summary>
        public AllObjectsCollection AllObjects() => new AllObjectsCollection(this, Objects());

        /// <summary>The configured objects by name; an object's settings are loaded when read.</summary>
        public class AllObjectsCollection
        {
            private readonly ObjectSettingsCollection settings;
            private readonly HashSet<string> names;

            internal AllObjectsCollection(ObjectSettingsCollection settings, HashSet<string> names)
            {
                this.settings = settings;
                this.names = names;
            }

            public bool ContainsKey(string objectName) => names.Contains(objectName);

            public ObjectSettings this[string objectName] => settings[objectName];

            public IEnumerable<string> Keys => names;
        }
    }
}
