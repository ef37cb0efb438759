using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A search of an object's list, with its filter properties.</summary>
    [Serializable]
    public class SearchSettings
    {
        public string SearchId { get; set; }
        public string Name { get; set; }
        /// <summary>The search's own condition (flxFilter_Searches_AppliesTo).</summary>
        public string AppliesTo { get; set; }
        public SearchPropertyCollection Properties { get; set; } = new SearchPropertyCollection();
    }
}
