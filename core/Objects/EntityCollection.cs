using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Environment;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects
{
    public enum eWhereType { Type_AND }

    /// <summary>The rows of a configured object that match a SQL filter (all rows without one).</summary>
    public partial class EntityCollection : IEntity, IEnumerable<EntityObject>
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
            Where = Utilities.SQL.SQLUtilities.WithoutKeyword(where);
            Name = Configuration.ObjectName;
            Description = Configuration.Description;
            foreach (DataRow row in EntityObject.Select(this, Where).Rows)
            {
                items.Add(new EntityObject(this, row));
            }
        }

        /// <summary>The rows of the collection's view (its table when it has no view of that name) that addWhere also selects, ordered by orderBy: page (from 0) of pageSize rows, in a data set of their own.</summary>
        public DataTable GetDataView(string viewName, int page, int pageSize, string addWhere, string orderBy = null, object value = null)
        {
            DataTable table = EntityObject.Select(this, Util.IsBlank(Where) ? addWhere : Util.IsBlank(addWhere) ? Where : "(" + Where + ") and (" + addWhere + ")", orderBy, ViewSettings(viewName).ViewSource(viewName));
            DataTable rows = table.Clone();
            foreach (DataRow row in table.Rows.Cast<DataRow>().Skip(page * pageSize).Take(pageSize))
            {
                rows.ImportRow(row);
            }
            new DataSet().Tables.Add(rows);
            return rows;
        }

        /// <summary>A page (from 0) of pageSize of the collection's rows that filter also selects, ordered by orderBy. The list values' descriptions that withDescrips asks for are not added yet.</summary>
        public DataTable GetPageData(int page, int pageSize, string filter, bool withDescrips, string orderBy = null) => GetDataView(null, page, pageSize, filter, orderBy);

        /// <summary>The connection the collection's rows are read on.</summary>
        public UserConnection UserConnectionString => DataManager.Connection;

        /// <summary>The settings that hold the view: the collection's own, else those of the object that stands for its rows.</summary>
        private ObjectSettings ViewSettings(string viewName) => Configuration.DataViews.Contains(viewName) ? Configuration : ChildConfiguration;

        /// <summary>
        /// The SQL of the view (of the table when there is no view of that name) filtered by where and ordered by orderBy; its own
        /// {Name} markers stay for the caller to fill, but with parseUserVars the user's variables ({UserId}, ...) are filled.
        /// </summary>
        public string buildSQLViewSentence(string viewName, string where, string orderBy = "", bool parseUserVars = false)
        {
            string sentence = "select * from " + ViewSettings(viewName).ViewSource(viewName);
            if (!Util.IsBlank(where))
            {
                sentence = Utilities.SQL.SQLUtilities.AddWhere(sentence, where, true);
            }
            if (!Util.IsBlank(orderBy))
            {
                sentence += " order by " + orderBy;
            }
            return parseUserVars ? ConfToken.UserSecurity.ParseDefaultVars(sentence) : sentence;
        }

        /// <summary>The SQL that reads the collection's rows from the table of the object of that name.</summary>
        public string SQLDataSentence(string objectName) => "select * from " + ConfToken.ObjectsConfiguration[objectName].TableName + (Util.IsBlank(Where) ? "" : " where " + Where);

        /// <summary>The text with each {Column} replaced by the value a new row takes from its parent row, then the user's variables.</summary>
        public string ParseString(string text, bool parseDefaultVars = true)
        {
            text = System.Text.RegularExpressions.Regex.Replace(text, @"(?<!\\)\{(\w+)\}", m => ParentDefaults.TryGetValue(m.Groups[1].Value, out object value) ? Util.ObjectToStr(value) : m.Value);
            return parseDefaultVars ? ConfToken.UserSecurity.ParseDefaultVars(text) : text;
        }

        /// <summary>The toolbar's buttons for the collection: their texts parsed with the user's variables.</summary>
        public ModuleToolbar GetToolBar(ModuleToolbar toolbar)
        {
            if (toolbar == null)
            {
                return null;
            }
            var buttons = new ModuleToolbar();
            foreach (ToolbarButton button in toolbar.Values)
            {
                buttons.Add(button.ButtonName, new ToolbarButton { ButtonName = button.ButtonName, TypeId = button.TypeId, Text = ConfToken.UserSecurity.ParseDefaultVars(button.Text), ProcessName = button.ProcessName });
            }
            return buttons;
        }

        /// <summary>The object's default edit-list template: page (from 0) of pageSize of the collection's rows as its data (DBNull kept).</summary>
        public Template GetDefaultEditListTemplate(int page, int pageSize)
        {
            var rows = new List<BaseCollection>();
            foreach (DataRow row in GetDataView(null, page, pageSize, null).Rows)
            {
                var item = new BaseCollection();
                foreach (DataColumn column in row.Table.Columns)
                {
                    item[column.ColumnName] = row[column];
                }
                rows.Add(item);
            }
            return new Template { TableData = rows };
        }

        /// <summary>The collection's filter: its conditions joined with and.</summary>
        public string GetWhere(eWhereType whereType) => Where;

        public IEnumerator<EntityObject> GetEnumerator() => items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
