using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>The template of a type that a list takes when its object has none (a row of sysDefaultTemplate).</summary>
    [Serializable]
    public class DefaultTemplate
    {
        public string TemplateType { get; set; }
        public string Description { get; set; }
        public string Header { get; set; }
        public string Body { get; set; }
        public string Footer { get; set; }
    }
}
