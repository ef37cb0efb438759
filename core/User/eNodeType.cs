namespace OBRIVIA.User.Interface.UserNavigateNodes
{
    /// <summary>What a node of an object's menu holds: its button processes, its menu processes, its reports, or its related objects.</summary>
    public enum eNodeType { EntityButtonProcess, EntityMenuProcess, EntityReportProcess, EntityRelatedObjects }
}
