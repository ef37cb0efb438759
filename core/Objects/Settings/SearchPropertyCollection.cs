/*
 * A dictionary of a search's filter properties that ignores case in its keys (ordinal), so "Code"
 * and "CODE" are one key.
 */
using System;
using System.Collections.Generic;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>The filter properties of a search, by name.</summary>
    [Serializable]
    public class SearchPropertyCollection : Dictionary<string, SearchProperty>
    {
        public SearchPropertyCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        /// <summary>
        /// Lets the serializable dictionary be rebuilt when deserialized.
        /// </summary>
        protected SearchPropertyCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }
}
