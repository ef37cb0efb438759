/*
 * A template's property values keyed by name, looked up without regard to case.
 */
using System;
using System.Collections.Generic;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A template's values by property name.</summary>
    [Serializable]
    public class BasicPropertyCollection : Dictionary<string, BasicProperty>
    {
        /// <summary>
        /// Add throws on a name that differs from an existing key only in case.
        /// </summary>
        public BasicPropertyCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        /// <summary>
        /// Lets the serializer rebuild the dictionary, with its comparer.
        /// </summary>
        protected BasicPropertyCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }
}
