using System.Collections.Generic;
using System.Data;
using System.Linq;
using OBRIVIA.Environment;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.Cryptography;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;

namespace OBRIVIA.Objects
{
    /// <summary>A collection's templates and pages of rows, as its lists show them.</summary>
    public partial class EntityCollection
    {
        public bool CanInsert => ChildConfiguration.CanInsert;
        public bool CanUpdate => ChildConfiguration.CanUpdate;
        public bool CanDelete => ChildConfiguration.CanDelete;

        /// <summary>The properties of the collection's rows, each a copy the caller may change.</summary>
        public ObjectPropertyCollection Properties()
        {
            var properties = new ObjectPropertyCollection();
            foreach (ObjectProperty configured in ChildConfiguration.Properties.Values)
            {
                var property = new ObjectProperty();
                property.CloneFrom(configured);
                properties.Add(property.Name, property);
            }
            return properties;
        }

        /// <summary>The toolbar's buttons for the collection, their texts parsed with the user's variables and the defaults ({Name}).</summary>
        public ModuleToolbar GetToolBar(ModuleToolbar toolbar, KeyValuePairs[] defaults)
        {
            ModuleToolbar buttons = GetToolBar(toolbar);
            foreach (ToolbarButton button in buttons?.Values ?? Enumerable.Empty<ToolbarButton>())
            {
                button.Text = ConfToken.UserSecurity.ParseKeyPairsValues(button.Text, defaults);
            }
            return buttons;
        }

        /// <summary>The collection's active templates of the type: id and description.</summary>
        public BaseCollection GetBasicTemplateList(string templateType)
        {
            var list = new BaseCollection();
            foreach (Template template in GetTemplateList(templateType).Values)
            {
                list.Add(template.Id, template.Description);
            }
            return list;
        }

        /// <summary>The views of the collection and of its rows' object, by name.</summary>
        public BaseCollection GetBasicViewList()
        {
            var list = new BaseCollection();
            foreach (string view in Configuration.DataViews.Keys.Concat(ChildConfiguration.DataViews.Keys).Distinct())
            {
                list.Add(view, view);
            }
            return list;
        }

        /// <summary>The collection's active templates (of the type, when given), by id, the default first.</summary>
        public Dictionary<string, Template> GetTemplateList(string templateType) => ObjectTemplates.Load(ConfToken, templateType, null, ObjectName, ChildConfiguration.ObjectName);

        public Template GetTemplate(string templateId) => ObjectTemplates.Get(ConfToken, templateId, ObjectName, ChildConfiguration.ObjectName);

        /// <summary>The template of that id with a page of the collection's rows (none with templateOnly, the caller filling them).</summary>
        public Template GetTemplate(string templateId, bool templateOnly, ref List<PropertyOrder> orderInfo, int page, int pageSize, string additionalWhere, Dictionary<string, TemplateGroup> groups = null, KeyValuePairs[] defaults = null)
        {
            return Fill(GetTemplate(templateId), null, templateOnly, orderInfo, page, pageSize, additionalWhere, groups, defaults);
        }

        /// <summary>
        /// The collection's default template of the type (the type's default template when it has none) with a page of its rows,
        /// read from the view viewId (else the template's view, else the table); none with templateOnly.
        /// </summary>
        public Template GetTemplateType(string templateType, int page, int pageSize, string additionalWhere, List<PropertyOrder> orderInfo, string viewId, bool templateOnly = false, Dictionary<string, TemplateGroup> groups = null, KeyValuePairs[] defaults = null)
        {
            Dictionary<string, Template> templates = GetTemplateList(templateType);
            Template template = templates.Count > 0 ? templates.Values.First() : ObjectTemplates.Default(ConfToken, templateType);
            return Fill(template, viewId, templateOnly, orderInfo, page, pageSize, additionalWhere, groups, defaults);
        }

        /// <summary>The grid template that a list edits its rows in, with a page of them.</summary>
        public Template GetDefaultEditListTemplate(int page, int pageSize, string additionalWhere, List<PropertyOrder> orderInfo, string viewId = "")
        {
            return GetTemplateType("IsErpGrid", page, pageSize, additionalWhere, orderInfo, viewId);
        }

        private Template Fill(Template template, string viewId, bool templateOnly, List<PropertyOrder> orderInfo, int page, int pageSize, string additionalWhere, Dictionary<string, TemplateGroup> groups, KeyValuePairs[] defaults)
        {
            template.GroupList = groups ?? new Dictionary<string, TemplateGroup>();
            template.PageSize = pageSize;
            template.ObjectName = ObjectName;
            if (templateOnly)
            {
                return template;
            }
            var conditions = new List<string>();
            foreach (string condition in new[] { Where, additionalWhere, template.WhereSentence })
            {
                if (!Util.IsBlank(condition))
                {
                    conditions.Add("(" + ConfToken.UserSecurity.ParseKeyPairsValues(condition, defaults) + ")");
                }
            }
            string sql = buildSQLViewSentence(Util.IsBlank(viewId) ? template.DataViewName : viewId, string.Join(" and ", conditions), ObjectTemplates.OrderBy(orderInfo), true);
            DataTable rows = DataManager.DataSet(sql, page, pageSize)?.Tables[0] ?? throw DataManager.LastException;
            template.TableData = rows.DataTableToList(ConfToken);
            template.TableColumns = ColumnUtils.TranslateColumnNames(ObjectName, rows, ConfToken);
            template.TableSQL = new Encryption().Encrypt(sql);
            return template;
        }

        /// <summary>How many rows of the view (the table without one) the collection's filter and filter select.</summary>
        public int GetDataViewCount(string viewName, string filter)
        {
            string where = Util.IsBlank(Where) ? filter : Util.IsBlank(filter) ? Where : "(" + Where + ") and (" + filter + ")";
            int count = DataManager.RecordCount(buildSQLViewSentence(viewName, where));
            return count < 0 ? throw DataManager.LastException : count;
        }

        /// <summary>The SQL that gives the identifier of each of the collection's rows.</summary>
        public string GetIdentifierSQL()
        {
            return "select " + ChildConfiguration.UniqueIdentifier + " from " + TableName + (Util.IsBlank(Where) ? "" : " where " + Where);
        }
    }
}
