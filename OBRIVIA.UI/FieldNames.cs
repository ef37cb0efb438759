/*
 * Names of columns and procedure parameters, kept as constants so each name is spelled in one
 * place.
 */
namespace OBRIVIA.UI
{
    /// <summary>Names of columns and of the configuration procedures' parameters.</summary>
    public static class FieldNames
    {
        /// <summary>
        /// Every constant here holds exactly its own identifier as its value, so a new entry keeps
        /// that pattern and a rename changes both sides at once.
        /// </summary>
        public const string Above = "Above";
        public const string AttachmentId = "AttachmentId";
        public const string ContextVars = "ContextVars";
        public const string CreationDate = "CreationDate";
        public const string CreationUserId = "CreationUserId";
        public const string Dependencies = "Dependencies";
        public const string Id = "Id";
        public const string ObjectName = "ObjectName";
        public const string ProcessName = "ProcessName";
        public const string Properties = "Properties";
        public const string PropertyName = "PropertyName";
        public const string ReportName = "ReportName";
        public const string RetVal = "RetVal";
        public const string SearchId = "SearchId";
        public const string Xml = "Xml";
    }
}
