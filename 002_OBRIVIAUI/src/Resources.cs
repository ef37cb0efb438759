namespace OBRIVIA.UI
{
    /// <summary>Named texts of the UI.</summary>
    public static class Resources
    {
        public static class Queries
        {
            /// <summary>The start of a variable, e.g. {UserId}.</summary>
            public const string Generic_DataBase_SearchVariables = "{";
        }

        public static class UI_Literals
        {
            /// <summary>Blazor's escaped @ (@@), replaced by a plain @.</summary>
            public const string Blazor = "@@";
            public const string BlazorReplace = "@";
            public const string KeyWord = "keyword";
            public const string Value = "value";
            public const string BackgroundColor = "backgroundcolor";
            /// <summary>The file browser's actions.</summary>
            public const string Get = "Get";
            public const string Remove = "Remove";
            public const string Add = "Add";
            public const string Zip = "Zip";
            /// <summary>The document types the file browser writes.</summary>
            public const string Default = "Default";
            public const string DataString = "DataString";
            /// <summary>A module's folder is application-relative ("~/...") and never climbs out of it.</summary>
            public const string VarSymbol = "~";
            public const string DotDot = "..";
            public const string SlashBar = "/";
            public const string PathSeparator = "/";
            /// <summary>A module's object and filter taken from the page (as Utils.GetModuleInfo reads them).</summary>
            public const string ObjectMarker = "#object#";
            public const string ObjectWhereMarker = "#where#";
            public const string ZipFileName = "Download.zip";
            public const string TempName = "Temp";
        }

        public static class Messages
        {
            public const string m219311_ValidHTMLField = "m219311_ValidHTMLField";
            public const string m219403_ValidateDocument = "m219403_ValidateDocument";
            public const string m219404_ErrorRemovingDocument = "m219404_ErrorRemovingDocument";
            public const string m219404_ValidDocument = "m219404_ValidDocument";
            public const string m219406_LocationCreated = "m219406_LocationCreated";
            public const string m219407_InvalidPathText = "m219407_InvalidPathText";
            public const string m219408_ErrorAppendingDocument = "m219408_ErrorAppendingDocument";
        }
    }
}
