using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A property's value in a template, and the text it shows (a list's text for its value).</summary>
    [Serializable]
    public class BasicProperty
    {
        public string Name { get; set; }
        public object Value { get; set; }
        public string Label { get; set; }
        public object Text { get; set; }
    }
}
