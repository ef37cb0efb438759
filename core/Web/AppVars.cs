namespace OBRIVIA.Web
{
    public static class AppVars
    {
        /// <summary>The name of the connection to the application's data.</summary>
        public const string DefaultConnStringId = "DataConnectionString";
    }
}
