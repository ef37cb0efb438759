using System;

namespace OBRIVIA.Environment
{
    /// <summary>A toolbar that a template names ({{FY_TOOLBAR|id}}), with its buttons.</summary>
    [Serializable]
    public class TemplateToolbar
    {
        public string ToolbarId { get; set; }
        public ModuleToolbar Toolbar { get; set; }
    }
}
