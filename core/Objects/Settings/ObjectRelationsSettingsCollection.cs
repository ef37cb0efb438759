/*
 * Relations keyed by related object name, ignoring case. The protected constructor lets
 * deserialization rebuild the dictionary.
 */
using System;
using System.Collections.Generic;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>An object's relations, by related object.</summary>
    [Serializable]
    public class ObjectRelationsSettingsCollection : Dictionary<string, ObjectRelationSettings>
    {
        public ObjectRelationsSettingsCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        protected ObjectRelationsSettingsCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }
}
