using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>How a search's filter property depends on another's value: its list's SQL sentence, or a filter added to its list's SQL.</summary>
    [Serializable]
    public class ObjectDependantFilterProperty
    {
        public string DependantPropertyName { get; set; }
        public string DependantObjectName { get; set; }
        public string SQLComboSentence { get; set; }
        public string SQLComboFilter { get; set; }
    }
}
