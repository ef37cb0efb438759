using System;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>An object's row of sysObject, its properties and the rights of the token's user on it.</summary>
    [Serializable]
    public class ObjectSettings : IObjectSettings
    {
        public enum eUpdateType { Standard, ERPStoredProcedure }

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
        /// <summary>The object's image, beside its icon.</summary>
        public string ImagePath { get; }
        /// <summary>The object's title; {Column} markers give a row's own.</summary>
        public string Description { get; }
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
        /// <summary>The key fields, in key order.</summary>
        public ObjectPropertyCollection Keys { get; } = new ObjectPropertyCollection();
        /// <summary>The (first) key field, which identifies a row.</summary>
        public string UniqueIdentifier => (string)KeyFields[0];
        /// <summary>The key fields and then the other defined properties.</summary>
        public ObjectPropertyCollection PropertiesWithDefinitionAndKeys
        {
            get
            {
                var all = new ObjectPropertyCollection();
                foreach (ObjectProperty property in Keys.Values)
                {
                    all[property.Name] = Properties.TryGetValue(property.Name, out var defined) ? defined : property;
                }
                foreach (ObjectProperty property in Properties.Values)
                {
                    all[property.Name] = property;
                }
                return all;
            }
        }
        /// <summary>The object's data views by name (sysObjectDataView).</summary>
        public ObjectDataViewCollection DataViews { get; } = new ObjectDataViewCollection();

        /// <summary>What a select of the view reads from: the view's sentence under the table's name, or the table when the object has no such view.</summary>
        public string ViewSource(string viewName) => DataViews.Contains(viewName) ? "(" + DataViews[viewName].SQLSentence + ") " + TableName : TableName;

        public ObjectSettings(string objectName, ConfToken confToken)
        {
            DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
            var name = new BaseCollection { { "@ObjectName", objectName } };
            DataTable obj = dm.DataTable("select ObjectName, TableName, KeyFields, IdentityField, ConnStringId, IsCollection, DefaultChild, IconClass, Description, BeforeInsert, AfterInsert, BeforeUpdate, AfterUpdate, BeforeDelete, AfterDelete, "
                + "InsertProcessName, UpdateProcessName, DeleteProcessName, InsertType, UpdateType from sysObject where ObjectName = @ObjectName", name)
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
                Keys.Add(key, new ObjectProperty(key));
            }
            IdentityField = row["IdentityField"] as string;
            ConnStringId = (string)row["ConnStringId"];
            IsCollection = (bool)row["IsCollection"];
            DefaultChild = row["DefaultChild"] as string;
            IconClass = row["IconClass"] as string;
            Description = row["Description"] as string;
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

            foreach (DataRow property in dm.DataTable("select PropertyName, DataType, SQLSentence, SQLValueField, RootPathType, RootPath from sysObjectProperty where ObjectName = @ObjectName order by PropertyOrder", name).Rows)
            {
                Properties.Add((string)property["PropertyName"], new ObjectProperty((string)property["PropertyName"])
                {
                    DataType = (string)property["DataType"],
                    SQLSentence = property["SQLSentence"] as string,
                    SQLValueField = property["SQLValueField"] as string,
                    RootPathType = property["RootPathType"] as string,
                    RootPath = property["RootPath"] as string
                });
            }

            foreach (DataRow view in dm.DataTable("select ViewName, SQLSentence, ConnStringId, PrimaryKeys from sysObjectDataView where ObjectName = @ObjectName", name).Rows)
            {
                DataViews.Add((string)view["ViewName"], new ObjectDataViewSettings { ViewName = (string)view["ViewName"], SQLSentence = (string)view["SQLSentence"], ConnStringId = view["ConnStringId"] as string ?? ConnStringId,
                    PrimaryKeys = (view["PrimaryKeys"] as string ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries) });
            }

            ParentName = dm.GetValue("select ObjectName from sysObject where DefaultChild = @ObjectName", name) as string ?? ObjectName;
            ImagePath = dm.GetValue("select ImagePath from sysObject where ObjectName = @ObjectName", name) as string;

            name.Add("@RoleId", confToken.UserSecurity.RoleId);
            DataTable rights = dm.DataTable("select CanInsert, CanUpdate, CanDelete from sysObjectRight where ObjectName = @ObjectName and RoleId = @RoleId", name);
            bool admin = confToken.UserSecurity.IsAdministrator, granted = rights.Rows.Count > 0;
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
        public string DataType { get; set; } = "string";
        /// <summary>The SQL that gives the property's values to choose from (a drop-down's items), or null.</summary>
        public string SQLSentence { get; set; }
        public string _SQlSentence => SQLSentence;
        /// <summary>The column of SQLSentence's rows that holds the value.</summary>
        public string SQLValueField { get; set; }
        public bool DetachedFromDB { get; set; }
        /// <summary>The value a parameter takes when none is given.</summary>
        public string DefaultValue { get; set; }
        /// <summary>Where a file property's files are: "document", "file-shared" (under RootPath), "absolute", else the application's folder.</summary>
        public string RootPathType { get; set; }
        public string RootPath { get; set; }

        public ObjectProperty() { }

        public ObjectProperty(string name)
        {
            Name = name;
        }
    }

    [Serializable]
    public class ObjectPropertyCollection : Dictionary<string, ObjectProperty>
    {
        public ObjectPropertyCollection() : base(StringComparer.OrdinalIgnoreCase) { }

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
