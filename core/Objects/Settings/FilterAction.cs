using System.Collections.Generic;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A change a filter dependency asks of a search's filter property: its list's SQL (encrypted) and rows.</summary>
    public class FilterAction
    {
        public string PropertyName { get; set; }
        public string ObjectName { get; set; }
        public bool changeSQL { get; set; }
        public string newSQL { get; set; }
        public List<BaseCollection> newSqlItems { get; set; }
    }
}
