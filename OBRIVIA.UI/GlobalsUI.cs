using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Web;

namespace OBRIVIA.UI
{
    /// <summary>The UI's session values.</summary>
    public static class GlobalsUI
    {
        /// <summary>The token of the current session.</summary>
        public static ConfToken ExtConfToken => GlobalVars.ConfToken;
    }
}
