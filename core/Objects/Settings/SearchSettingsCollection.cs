using System;
using System.Collections.Generic;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>The searches of an object's list, by search id.</summary>
    [Serializable]
    public class SearchSettingsCollection : Dictionary<string, SearchSettings>
    {
        public SearchSettingsCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        protected SearchSettingsCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }
}
