namespace OBRIVIA.Utilities
{
    /// <summary>Application-relative addresses (starting with "~") of the UI's pages.</summary>
    public static class URL
    {
        public enum PageType { Edit }

        /// <summary>The page of that type for an object's row, given by its filter.</summary>
        public static string GeObjecttUrlByType(PageType pageType, string objectName, string where, string moduleName, string templateId, string returnUrl)
        {
            return "~/" + pageType + "?ObjectName=" + System.Uri.EscapeDataString(objectName ?? "") + "&Where=" + System.Uri.EscapeDataString(where ?? "");
        }
    }
}
