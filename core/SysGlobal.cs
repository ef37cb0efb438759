namespace OBRIVIA
{
    /// <summary>The framework's fixed settings: its connections' names, folders and marks.</summary>
    public static class SysGlobal
    {
        public static FrameworkConfig FConfig { get; } = new FrameworkConfig();

        public class FrameworkConfig
        {
            public string DataConnectionString => "DataConnectionString";
            /// <summary>The connection to the database that holds the metadata of the data (a debug project's).</summary>
            public string DataMetaDataConnectionString => "DataMetaDataConnectionString";
            /// <summary>The reference and subreference a portal's logins go under.</summary>
            public string TypeAPIPortal => "PORTAL";
            /// <summary>The database the sessions' statements are logged in.</summary>
            public string LogDatabaseName => "OBRIVIA_Log";
            public string LogLineBreakMark => "<br/>";
            public string Slash => System.IO.Path.DirectorySeparatorChar.ToString();
            /// <summary>The libraries' folder beside the project, when the project runs under Visual Studio.</summary>
            public string DebugExternalToProject => Slash + "Libraries";
            public string CoreLibraryPathName => "Database";
        }
    }
}
