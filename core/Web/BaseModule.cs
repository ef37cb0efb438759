namespace OBRIVIA.Web
{
    /// <summary>Names shared by the UI's modules.</summary>
    public static class BaseModule
    {
        /// <summary>The key of an item's id in the data a module hands to the browser (a network map's nodes).</summary>
        public const string KEY_ID = "ID";
    }
}
