using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects
{
    /// <summary>
    /// The templates of objects (Objects_Templates: an object's active templates by type, its default first) and the
    /// default template of each type (sysDefaultTemplate) for an object that has none.
    /// </summary>
    internal static class ObjectTemplates
    {
        /// <summary>The active templates of the objects (of the type, when given), by id, the default ones first.</summary>
        internal static Dictionary<string, Template> Load(ConfToken confToken, string templateType, string templateId, params string[] objectNames)
        {
            var dm = confToken.GetDataManager(confToken.ConnStringId);
            var values = new BaseCollection { { "@Object0", objectNames[0] }, { "@Object1", objectNames.Length > 1 ? objectNames[1] : objectNames[0] } };
            string sql = "select * from Objects_Templates where Active = 1 and ObjectName in (@Object0, @Object1)";
            if (!Util.IsBlank(templateType))
            {
                sql += " and TemplateType = @TemplateType";
                values.Add("@TemplateType", templateType);
            }
            if (!Util.IsBlank(templateId))
            {
                sql = "select * from Objects_Templates where TemplateId = @TemplateId";
                values.Add("@TemplateId", templateId);
            }
            DataTable rows = dm.DataTable(sql + " order by IsDefault desc, TemplateId", values) ?? throw dm.LastException;
            var templates = new Dictionary<string, Template>(StringComparer.OrdinalIgnoreCase);
            foreach (DataRow row in rows.Rows)
            {
                templates.Add((string)row["TemplateId"], new Template
                {
                    Id = (string)row["TemplateId"],
                    ObjectName = Util.ObjectToStr(row["ObjectName"]),
                    TemplateType = Util.ObjectToStr(row["TemplateType"]),
                    Description = Util.ObjectToStr(row["Description"]),
                    Header = Util.ObjectToStr(row["Header"]),
                    Body = Util.ObjectToStr(row["Body"]),
                    Footer = Util.ObjectToStr(row["Footer"]),
                    Empty = Util.ObjectToStr(row["Empty"]),
                    ScriptText = Util.ObjectToStr(row["ScriptText"]),
                    CSSText = Util.ObjectToStr(row["CSSText"]),
                    DataViewName = Util.ObjectToStr(row["DataViewName"]),
                    WhereSentence = Util.ObjectToStr(row["WhereSentence"]),
                    PageSize = Util.IsBlank(row["PageSize"]) ? 0 : Convert.ToInt32(row["PageSize"])
                });
            }
            return templates;
        }

        /// <summary>The template of that id.</summary>
        internal static Template Get(ConfToken confToken, string templateId, params string[] objectNames)
        {
            Dictionary<string, Template> templates = Load(confToken, null, templateId, objectNames);
            if (templates.Count == 0)
            {
                throw new LocalizedException("Template " + templateId + " is not configured.");
            }
            return templates.Values.First();
        }

        /// <summary>The default template of the type, for an object that has none of it.</summary>
        internal static Template Default(ConfToken confToken, string templateType)
        {
            if (!confToken.EnvironmentSettings.DefaultTemplates.TryGetValue(templateType, out DefaultTemplate template))
            {
                throw new LocalizedException("There is no template of type " + templateType + ".");
            }
            return new Template { Id = "0", TemplateType = template.TemplateType, Description = template.Description, Header = template.Header, Body = template.Body, Footer = template.Footer, Empty = "", IsDefaultGrid = true };
        }

        /// <summary>The object's confirmation text for a delete (sysObject.DeleteConfirm), or an empty text.</summary>
        internal static string DeleteConfirm(ConfToken confToken, string objectName)
        {
            var dm = confToken.GetDataManager(confToken.ConnStringId);
            return Util.ObjectToStr(dm.GetValue("select DeleteConfirm from sysObject where ObjectName = @ObjectName", new BaseCollection { { "@ObjectName", objectName } }));
        }

        /// <summary>The order by clause of the columns given: names of words only, each in brackets.</summary>
        internal static string OrderBy(List<PropertyOrder> orderInfo)
        {
            if (orderInfo == null)
            {
                return "";
            }
            return string.Join(", ", orderInfo.Where(order => order != null && Regex.IsMatch(order.PropertyName ?? "", @"^\w+$")).Select(order => "[" + order.PropertyName + "]" + (order.Asc ? " asc" : " desc")));
        }
    }
}
