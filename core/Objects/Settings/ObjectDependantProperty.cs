using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>
    /// How a property (DependantPropertyName) depends on the value of another (PropertyName): a row of
    /// sysObjectPropertyDependency. Each state is given by a SQL sentence on ConnStringId (the form's values
    /// as {Property}) or by lists of values separated by |.
    /// </summary>
    [Serializable]
    public class ObjectDependantProperty
    {
        public string PropertyName { get; set; }
        public string DependantPropertyName { get; set; }
        public string ConnStringId { get; set; }
        public string SQLCustomProperty { get; set; }
        public string PropertyValue { get; set; }
        public string CusPropName { get; set; }
        public string SQLEnabled { get; set; }
        public string EnabledValues { get; set; }
        public string DisabledValues { get; set; }
        public string SQLVisible { get; set; }
        public string VisibleValues { get; set; }
        public string HiddenValues { get; set; }
        public string SQLRequired { get; set; }
        public string RequiredValues { get; set; }
        public string NotRequiredValues { get; set; }
        public string SQLComboSentence { get; set; }
        public string SQLComboFilter { get; set; }
        public string SQLValue { get; set; }
        public string SQLClass { get; set; }
        public string SQLLabel { get; set; }
    }
}
