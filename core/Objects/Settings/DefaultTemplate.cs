using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A template of the system, by name (sysDefaultTemplate): "eo" (a form), "view", "blank", "blocks", ...</summary>
    [Serializable]
    public class DefaultTemplate
    {
        public string TemplateName { get; set; }
        public string TemplateType { get; set; }
        public string Header { get; set; }
        public string Body { get; set; }
        public string Footer { get; set; }
        public string Description { get; set; }
    }
}
