using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A search of an object's list, with its filter properties.</summary>
    [Serializable]
    public class SearchSettings
    {
        public string SearchId { get; set; }
        public SearchPropertyCollection Properties { get; set; } = new SearchPropertyCollection();
    }
}
