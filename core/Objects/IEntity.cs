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
    }
}
