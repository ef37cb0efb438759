using System;
using System.Collections.Generic;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>What the UI renders a module's rows with: its texts, of a type (e.g. ORGCHART), and the rows.</summary>
    [Serializable]
    public class Template
    {
        public string Id { get; set; }
        public string ObjectName { get; set; }
        public string Description { get; set; }
        /// <summary>The row's values by property, as the template shows them.</summary>
        public BasicPropertyCollection Data { get; set; } = new BasicPropertyCollection();
        public string TemplateType { get; set; }
        public string Header { get; set; }
        public string Body { get; set; }
        public string Footer { get; set; }
        public string Empty { get; set; }
        public string ScriptText { get; set; }
        public string CSSText { get; set; }
        public List<BaseCollection> TableData { get; set; }
        public int PageSize { get; set; }
        /// <summary>The view the rows come from (the object's table when empty), and a filter of its own.</summary>
        public string DataViewName { get; set; }
        public string WhereSentence { get; set; }
        /// <summary>Whether the template is the default of its type (sysDefaultTemplate), not one of the object's.</summary>
        public bool IsDefaultGrid { get; set; }
        public List<BaseCollection> TableColumns { get; set; }
        /// <summary>The SQL of the rows, encrypted, for the next pages.</summary>
        public string TableSQL { get; set; }
        public bool RemoveKeys { get; set; }
        public Dictionary<string, TemplateGroup> GroupList { get; set; } = new Dictionary<string, TemplateGroup>();
    }
}
