/*
 * Holds the toolbars a template names, keyed by toolbar id ignoring case; Contains is ContainsKey.
 */
using System;
using System.Collections.Generic;

namespace OBRIVIA.Environment
{
    /// <summary>The toolbars a template's texts name ({{Tlbr-|id}}), by toolbar id.</summary>
    [Serializable]
    public class TemplateToolbarCollection : Dictionary<string, TemplateToolbar>
    {
        public TemplateToolbarCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        /// <summary>
        /// Lets a serialized collection be read back, since Dictionary implements ISerializable.
        /// </summary>
        protected TemplateToolbarCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }

        public bool Contains(string toolbarId) => ContainsKey(toolbarId);
    }
}
