/*
 * Builds the navigation nodes of an entity's menu. Node makes one parent node named after the node
 * type: for report nodes its children are the object's reports, otherwise the object's processes
 * from sysObjectProcess, button or menu ones by node type. Related makes one child per related
 * collection.
 */
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Objects.Settings;
using OBRIVIA.User.Interface.UserNavigateNodes;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects
{
    /// <summary>The nodes of an object's menu: its processes (sysObjectProcess, IsButton for the buttons), reports and related objects.</summary>
    internal static class EntityMenu
    {
        internal static NavigationNode Node(IEntity entity, eNodeType nodeType, KeyValuePairs[] defaults)
        {
            var node = new NavigationNode { Id = nodeType.ToString(), Text = nodeType.ToString() };
            // Report nodes put the report's icon class in Description and its parameters target in
            // Url, and skip the process query.
            if (nodeType == eNodeType.EntityReportProcess)
            {
                foreach (ObjectReport report in ObjectReport.Load(entity.ConfToken, entity.ObjectName, null).Values)
                {
                    node.ChildNodes.Add(new NavigationNode { Id = report.ReportName, Text = report.ReportDescrip, Description = report.IconClass, Url = report.ParamsTargetId });
                }
                return node;
            }
            var dm = entity.ConfToken.GetDataManager(entity.ConfToken.ConnStringId);
            // IsButton is true only for EntityButtonProcess, so any other process node type lists
            // the menu processes. A failed read gives null, and the data manager's exception is
            // thrown.
            DataTable processes = dm.DataTable("select ProcessName, MenuText, IconClass, TargetId, Defaults from sysObjectProcess where ObjectName = @ObjectName and IsButton = @IsButton order by MenuOrder",
                new BaseCollection { { "@ObjectName", entity.ObjectName }, { "@IsButton", nodeType == eNodeType.EntityButtonProcess } }) ?? throw dm.LastException;
            foreach (DataRow process in processes.Rows)
            {
                // Text and Defaults are filled by the entity's own ParseString, so a row fills
                // them from its columns and a collection from its parent defaults; Defaults are
                // then combined with the given defaults.
                node.ChildNodes.Add(new NavigationNode
                {
                    Id = (string)process["ProcessName"],
                    Text = entity.ParseString(Util.ObjectToStr(process["MenuText"])),
                    Description = entity.ConfToken.UserSecurity.ParseKeyPairsValues(entity.ParseString(Util.ObjectToStr(process["Defaults"])), defaults),
                    Url = Util.ObjectToStr(process["TargetId"])
                });
            }
            return node;
        }

        internal static NavigationNode Related(Dictionary<string, EntityCollection> related)
        {
            var node = new NavigationNode { Id = eNodeType.EntityRelatedObjects.ToString(), Text = eNodeType.EntityRelatedObjects.ToString() };
            foreach (KeyValuePair<string, EntityCollection> relation in related)
            {
                // Url carries the related rows' filter, and Description the related object's name.
                node.ChildNodes.Add(new NavigationNode { Id = relation.Key, Text = relation.Value.Description, Description = relation.Value.ObjectName, Url = relation.Value.Where });
            }
            return node;
        }
    }
}
