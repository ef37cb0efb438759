using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Objects.Settings;

namespace OBRIVIA.Objects
{
    /// <summary>The rows of a configured object that match a SQL filter (all rows without one).</summary>
    public class EntityCollection : IEntity, IEnumerable<EntityObject>
    {
        private readonly List<EntityObject> items = new List<EntityObject>();

        public ObjectSettings Configuration { get; }
        public ConfToken ConfToken { get; }
        public DataManager DataManager { get; }
        public string Where { get; }
        public Exception LastException { get; set; }
        public string ObjectName => Configuration.ObjectName;
        public string TableName => Configuration.TableName;
        public int Count => items.Count;

        public EntityObject this[int index] => items[index];

        public EntityCollection(string objectName, ConfToken confToken, DataManager dataManager = null)
            : this(objectName, null, confToken, dataManager) { }

        public EntityCollection(string objectName, string where, ConfToken confToken, DataManager dataManager = null)
        {
            ConfToken = confToken;
            Configuration = confToken.ObjectsConfiguration[objectName];
            DataManager = dataManager ?? confToken.GetDataManager(Configuration.ConnStringId);
            Where = where;
            foreach (DataRow row in EntityObject.Select(this, where).Rows)
            {
                items.Add(new EntityObject(this, row));
            }
        }

        public IEnumerator<EntityObject> GetEnumerator() => items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
