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
        }

        public static class Messages
        {
            public const string m219311_ValidHTMLField = "m219311_ValidHTMLField";
        }
    }
}
