using System;
using System.Collections.Generic;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A filter property of a search: the object's property it filters and the filter properties that depend on it.</summary>
    [Serializable]
    public class SearchProperty
    {
        public string ObjectName { get; set; }
        public string PropertyName { get; set; }
        /// <summary>How a value given for it is compared: =, like, in (values separated by |), &lt;, &lt;=, &gt;, &gt;=.</summary>
        public string Operator { get; set; }
        /// <summary>The control it is shown with (dropdown, dropdownex, modal, modalex, ...).</summary>
        public string Type { get; set; }
        public ObjectProperty Config { get; set; }
        public List<ObjectDependantFilterProperty> DependingFilterProperties { get; set; } = new List<ObjectDependantFilterProperty>();
    }
}
