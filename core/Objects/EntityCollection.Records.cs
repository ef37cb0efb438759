using System.Data;
using OBRIVIA.User.Interface.UserNavigateNodes;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects
{
    /// <summary>A collection as the UI's record calls read it: its menu, views and deletion.</summary>
    public partial class EntityCollection
    {
        /// <summary>The object's confirmation text for deleting the rows (sysObject.DeleteConfirm), {Count} the number of rows.</summary>
        public string DeleteConfirm => ParseString(ObjectTemplates.DeleteConfirm(ConfToken, ObjectName).Replace("{Count}", Count.ToString()));

        public NavigationNode NavigationNode(eNodeType nodeType, KeyValuePairs[] defaults = null) => EntityMenu.Node(this, nodeType, defaults);

        public NavigationNode NavigationNode() => EntityMenu.Related(new System.Collections.Generic.Dictionary<string, EntityCollection>());

        /// <summary>A page of the view's rows that filter also selects, ordered by orderBy; the defaults fill the view's {Name} markers.</summary>
        public DataTable GetDataView(string viewName, int page, int pageSize, string filter, string orderBy, object connection, KeyValuePairs[] defaults)
        {
            string where = Util.IsBlank(Where) ? filter : Util.IsBlank(filter) ? Where : "(" + Where + ") and (" + filter + ")";
            string sql = ConfToken.UserSecurity.ParseKeyPairsValues(buildSQLViewSentence(viewName, where, orderBy, true), defaults);
            return DataManager.DataSet(sql, page, pageSize)?.Tables[0] ?? throw DataManager.LastException;
        }

        /// <summary>A page of the collection's rows ordered by orderBy (the REST calls' form; no property lists values, so no descriptions are added).</summary>
        public DataTable GetPageData(int page, int pageSize, bool withDescrips, string orderBy, bool formatted, bool isDefined) => GetPageData(page, pageSize, null, withDescrips, Util.IsBlank(orderBy) ? null : orderBy);

        /// <summary>The columns of the view (the table without one): name and type.</summary>
        public System.Collections.Generic.List<Utilities.SQL.SQLUtilities.FieldData> GetDataViewSchema(string viewName)
        {
            DataTable columns = DataManager.DataTable(buildSQLViewSentence(viewName, "1 = 0")) ?? throw DataManager.LastException;
            var fields = new System.Collections.Generic.List<Utilities.SQL.SQLUtilities.FieldData>();
            foreach (DataColumn column in columns.Columns)
            {
                fields.Add(new Utilities.SQL.SQLUtilities.FieldData { FieldName = column.ColumnName, FieldType = column.DataType.FullName });
            }
            return fields;
        }

        /// <summary>Deletes the collection's rows (the filter it was read with) in one statement; false, with the data manager's LastException.</summary>
        public bool Delete(bool closeConnection)
        {
            return DataManager.ExecuteSql("delete from " + TableName + " where " + Where);
        }
    }
}
