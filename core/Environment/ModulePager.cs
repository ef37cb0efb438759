using System;

namespace OBRIVIA.Environment
{
    /// <summary>How a list module pages its rows (sysModule.PagerType: e.g. pages, more, none).</summary>
    [Serializable]
    public class ModulePager
    {
        public string PagerType { get; set; }
    }
}
