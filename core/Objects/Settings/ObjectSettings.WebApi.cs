using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>An object's settings as its REST calls (WA_Entity) read them.</summary>
    public partial class ObjectSettings
    {
        /// <summary>The properties the REST calls neither show nor take (sysObjectProperty.WebApiHidden).</summary>
        public ObjectPropertyCollection PropertiesHiddenFromApi => Select(property => property.WebApiHidden);

        /// <summary>The properties that have a row of sysObjectProperty.</summary>
        public ObjectPropertyCollection PropertiesWithDefinition => Select(property => property.HasDefinition);

        /// <summary>The properties that have a row of sysObjectProperty, and the key fields.</summary>
        public ObjectPropertyCollection PropertiesWithDefinitionAndKeys
        {
            get
            {
                ObjectPropertyCollection properties = PropertiesWithDefinition;
                foreach (KeyValuePair<string, ObjectProperty> key in Keys.Where(key => !properties.ContainsKey(key.Key)))
                {
                    properties.Add(key.Key, key.Value);
                }
                return properties;
            }
        }

        private ObjectPropertyCollection Select(Func<ObjectProperty, bool> selected)
        {
            var properties = new ObjectPropertyCollection();
            foreach (KeyValuePair<string, ObjectProperty> property in Properties.Where(property => selected(property.Value)))
            {
                properties.Add(property.Key, property.Value);
            }
            return properties;
        }

        /// <summary>The key fields' table and type, from the properties' types (text without a definition).</summary>
        private void CompleteKeys()
        {
            foreach (ObjectProperty key in Keys.Values)
            {
                key.TableName = TableName;
                key.FieldType = Properties.TryGetValue(key.Name, out ObjectProperty property) ? Type.GetType(property.DataType) ?? typeof(string) : typeof(string);
            }
        }

        /// <summary>The columns of the object's table, by name.</summary>
        public FieldSettingsCollection Fields
        {
            get
            {
                DataTable columns = settingsDataManager.DataTable("select * from " + TableName + " where 1 = 0") ?? throw settingsDataManager.LastException;
                var fields = new FieldSettingsCollection();
                foreach (DataColumn column in columns.Columns)
                {
                    bool key = KeyFields.Cast<string>().Any(keyField => keyField.Equals(column.ColumnName, StringComparison.OrdinalIgnoreCase));
                    bool identity = column.ColumnName.Equals(IdentityField, StringComparison.OrdinalIgnoreCase);
                    fields.Add(column.ColumnName, new FieldSettings(settingsDataManager, column.ColumnName, null, key, identity, !key, column.DataType, key, TableName, -1, false,
                        column.DataType == typeof(int) ? DbType.Int32 : column.DataType == typeof(bool) ? DbType.Boolean : column.DataType == typeof(DateTime) ? DbType.DateTime : column.DataType == typeof(decimal) ? DbType.Decimal : DbType.String));
                }
                return fields;
            }
        }

        /// <summary>The related objects (RelatedObjects), each with the REST calls' right to insert it with a row.</summary>
        public ObjectRelationsSettingsCollection WebAPI_Relations
        {
            get
            {
                DataTable rows = settingsDataManager.DataTable("select RelatedObject, WebApiCanInsert from sysObjectRelation where ObjectName = @ObjectName", new BaseCollection { { "@ObjectName", ObjectName } })
                    ?? throw settingsDataManager.LastException;
                var relations = new ObjectRelationsSettingsCollection();
                foreach (DataRow row in rows.Rows)
                {
                    ObjectRelationSettings relation = RelatedObjects[(string)row["RelatedObject"]];
                    relations[relation.ObjectName] = new ObjectRelationSettings { RelationName = relation.RelationName, ObjectName = relation.ObjectName, Description = relation.Description, Relation = relation.Relation, CanInsert = (bool)row["WebApiCanInsert"] };
                }
                return relations;
            }
        }

        /// <summary>Whether inserts into the object are audited (sysObject.Auditable; -1: not audited).</summary>
        public int Auditable => Convert.ToInt32(settingsDataManager.GetValue("select Auditable from sysObject where ObjectName = @ObjectName", new BaseCollection { { "@ObjectName", ObjectName } }) ?? -1);
    }

    /// <summary>The columns of a table, by name.</summary>
    public class FieldSettingsCollection : Dictionary<string, FieldSettings>
    {
        public FieldSettingsCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        public bool Contains(string fieldName) => ContainsKey(fieldName);

        /// <summary>Adds the column under its name.</summary>
        public void Add(FieldSettings field) => Add(field.FieldName, field);
    }
}
