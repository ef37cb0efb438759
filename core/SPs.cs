namespace OBRIVIA
{
    /// <summary>The connections the system processes read from.</summary>
    public static class SPs
    {
        /// <summary>The application's own data (its tables and their changes).</summary>
        public const string OAppServer = "DataConnectionString";
    }
}
