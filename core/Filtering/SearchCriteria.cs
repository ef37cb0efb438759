using System;

namespace OBRIVIA.Filtering
{
    /// <summary>One object that the global search looks in (flxFilter_SearchCriteria), as the user ordered and checked it, and how many rows it found.</summary>
    [Serializable]
    public class SearchCriteria
    {
        public string SearchId { get; set; }
        public string ObjectName { get; set; }
        public string Description { get; set; }
        public int Order { get; set; }
        public bool Checked { get; set; }
        /// <summary>The filter that selects the found rows of the object.</summary>
        public string Where { get; set; }
        public int Count { get; set; }
    }
}
