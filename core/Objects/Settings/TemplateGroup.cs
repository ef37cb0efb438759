using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A group of a template's rows, by a column: the texts above and below each group.</summary>
    [Serializable]
    public class TemplateGroup
    {
        public string GroupField { get; set; }
        public string Header { get; set; }
        public string Footer { get; set; }
    }
}
