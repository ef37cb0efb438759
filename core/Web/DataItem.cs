namespace OBRIVIA.Web
{
    /// <summary>Names of the events the UI's calls answer with.</summary>
    public static class DataItem
    {
        /// <summary>No one is logged in: the browser goes back to its login.</summary>
        public const string UNAUTHORIZED_EVENT = "UNAUTHORIZED_EVENT";
    }
}
