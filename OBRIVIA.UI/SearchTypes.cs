namespace OBRIVIA.UI
{
    /// <summary>The saved searches' object (flxFilter_Searches), the filter on a search's id (followed by the id) and the column of the object it applies to.</summary>
    public static class SearchTypes
    {
        public const string FilterEntity = "flxFilter_Searches";
        public const string ViewFilter_Id = "flxFilter_Searches_Id = ";
        public const string ViewDataSent = "flxFilter_Searches_AppliesTo";
    }
}
