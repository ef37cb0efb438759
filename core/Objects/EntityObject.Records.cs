using System.Collections.Generic;
using System.Data;
using OBRIVIA.Objects.Settings;
using OBRIVIA.User.Interface.UserNavigateNodes;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects
{
    /// <summary>A row as the UI's record calls read it: its values, menu, templates and delete confirmation.</summary>
    public partial class EntityObject
    {
        public BasicPropertyCollection BasicProperties() => BasicProperties(string.Empty, false);

        /// <summary>The object's confirmation text for deleting the row (sysObject.DeleteConfirm), its {Column} markers replaced.</summary>
        public string DeleteConfirm => ParseString(ObjectTemplates.DeleteConfirm(ConfToken, ObjectName));

        public NavigationNode NavigationNode(eNodeType nodeType, KeyValuePairs[] defaults = null) => EntityMenu.Node(this, nodeType, defaults);

        public NavigationNode NavigationNode() => EntityMenu.Related(RelatedMenuVisibleObjects());

        /// <summary>How many rows of the view (the table without one) the row's filter and filter select.</summary>
        public int GetDataViewCount(string viewName, string filter)
        {
            string where = Util.IsBlank(Where) ? filter : Util.IsBlank(filter) ? Where : "(" + Where + ") and (" + filter + ")";
            int count = DataManager.RecordCount("select * from " + Configuration.ViewSource(viewName) + (Util.IsBlank(where) ? "" : " where " + where));
            return count < 0 ? throw DataManager.LastException : count;
        }

        /// <summary>The active list templates (Objects_Templates) of the object or its collection (of the type, when given), the default first.</summary>
        public Dictionary<string, Template> GetTemplateList(string templateType) => ObjectTemplates.Load(ConfToken, templateType, null, ObjectName, ParentName);

        /// <summary>The list template (Objects_Templates) of that id.</summary>
        public Template GetTemplate(string templateId) => ObjectTemplates.Get(ConfToken, templateId, ObjectName, ParentName);
    }
}
