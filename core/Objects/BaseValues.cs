namespace OBRIVIA.Objects
{
    /// <summary>Named values of the objects' forms: SQL, values and labels.</summary>
    public static class BaseValues
    {
        public static class SqlStatements
        {
            /// <summary>The extensions (.a|.b, or * for all) of a file property's ExtensionId ({0}).</summary>
            public const string selExtentions = "SELECT VALUE FROM OBRIVIA_Configurations WHERE NAME = '{0}'";
            /// <summary>The extensions an administrator may upload to a record.</summary>
            public const string selectUpotoadExtensions = "SELECT VALUE FROM OBRIVIA_Configurations WHERE NAME = 'UploadExtensions'";
            /// <summary>The extensions other users may upload to a record.</summary>
            public const string selectUploadExtensionsSecurityInd = "SELECT VALUE FROM OBRIVIA_Configurations WHERE NAME = 'UploadExtensionsUsers'";
        }

        public static class Values
        {
            /// <summary>Every extension.</summary>
            public const string strE = "*";
            /// <summary>The read-only view's template mode.</summary>
            public const string View = "view";
            /// <summary>The id of the system's template.</summary>
            public const string Main = "main";
            /// <summary>The system's template's name in a template list.</summary>
            public const string Detail = "Detail";
        }

        public static class LabelValues
        {
            public const string lblServerRejectsFileException = "The server does not accept this type of file.";
            public const string lblExtensionNotAllowed = "The file's extension is not allowed.";
            public const string lblNoAccessToTheRecord = "You have no access to the record.";
        }
    }
}
