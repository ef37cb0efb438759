using System;

namespace OBRIVIA.Environment
{
    /// <summary>A window's help in a language (a row of sysHelpPage).</summary>
    [Serializable]
    public class HelpPage
    {
        public string HelpId { get; set; }
        public string Lang { get; set; }
        public string Title { get; set; }
        public string Body { get; set; }
    }
}
