using System;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;

namespace OBRIVIA.Objects
{
    /// <summary>What processes receive as their Entity: one row (EntityObject) or many (EntityCollection).</summary>
    public interface IEntity
    {
        string ObjectName { get; }
        ConfToken ConfToken { get; }
        DataManager DataManager { get; }
        Exception LastException { get; set; }
        Settings.ObjectSettings Configuration { get; }
        string Description { get; }
        bool IsCollection { get; }
        string ParseString(string text, bool parseDefaultVars = true);
        /// <summary>A node of the object's menu: its processes of that kind, its reports, or (without a kind) its related objects.</summary>
        User.Interface.UserNavigateNodes.NavigationNode NavigationNode(User.Interface.UserNavigateNodes.eNodeType nodeType, Utilities.General.KeyValuePairs[] defaults = null);
        User.Interface.UserNavigateNodes.NavigationNode NavigationNode();
    }
}
