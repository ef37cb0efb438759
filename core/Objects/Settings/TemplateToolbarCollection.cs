using System;
using System.Collections.Generic;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>The toolbars of a template, by id.</summary>
    [Serializable]
    public class TemplateToolbarCollection : Dictionary<string, TemplateToolbar>
    {
        public TemplateToolbarCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        protected TemplateToolbarCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }

        public bool Contains(string toolbarId) => ContainsKey(toolbarId);
    }
}
