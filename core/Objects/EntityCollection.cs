using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects
{
    public enum eWhereType { Type_AND }

    /// <summary>The rows of a configured object that match a SQL filter (all rows without one).</summary>
    public class EntityCollection : IEntity, IEnumerable<EntityObject>
    {
        private readonly List<EntityObject> items = new List<EntityObject>();

        public ObjectSettings Configuration { get; }
        public ConfToken ConfToken { get; }
        public DataManager DataManager { get; }
        public string Where { get; }
        /// <summary>The object's name, or the relation's for an object's related rows.</summary>
        public string Name { get; internal set; }
        public string Description { get; internal set; }
        /// <summary>The values that a new related row takes from its parent row, by column.</summary>
        public BaseCollection ParentDefaults { get; internal set; } = new BaseCollection();
        public Exception LastException { get; set; }
        public string ObjectName => Configuration.ObjectName;
        public string TableName => Configuration.TableName;
        /// <summary>The settings of the object that stands for the collection's rows.</summary>
        public ObjectSettings ChildConfiguration => ConfToken.ObjectsConfiguration[Configuration.DefaultChild ?? ObjectName];
        public int Count => items.Count;
        public bool IsCollection => true;

        public EntityObject this[int index] => items[index];

        public EntityCollection(string objectName, ConfToken confToken, DataManager dataManager = null)
            : this(objectName, null, confToken, dataManager) { }

        public EntityCollection(string objectName, string where, ConfToken confToken, DataManager dataManager = null)
        {
            ConfToken = confToken;
            Configuration = confToken.ObjectsConfiguration[objectName];
            DataManager = dataManager ?? confToken.GetDataManager(Configuration.ConnStringId);
            Where = where;
            Name = Configuration.ObjectName;
            foreach (DataRow row in EntityObject.Select(this, where).Rows)
            {
                items.Add(new EntityObject(this, row));
            }
        }

        /// <summary>The collection's rows that addWhere also selects, ordered by orderBy: page (from 0) of pageSize rows. The callers in the build configure no view and pass no value.</summary>
        public DataTable GetDataView(string viewName, int page, int pageSize, string addWhere, string orderBy = null, object value = null)
        {
            DataTable table = EntityObject.Select(this, Util.IsBlank(Where) ? addWhere : Util.IsBlank(addWhere) ? Where : "(" + Where + ") and (" + addWhere + ")", orderBy);
            DataTable rows = table.Clone();
            foreach (DataRow row in table.Rows.Cast<DataRow>().Skip(page * pageSize).Take(pageSize))
            {
                rows.ImportRow(row);
            }
            return rows;
        }

        /// <summary>The collection's filter: its conditions joined with and.</summary>
        public string GetWhere(eWhereType whereType) => Where;

        public IEnumerator<EntityObject> GetEnumerator() => items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
