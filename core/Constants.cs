using OBRIVIA.Configuration.Tokens;

namespace OBRIVIA
{
    public static class Constants
    {
        public const string INTERNAL_CONNECTION = ConfToken.ConfConnStringIdDefault;
        public const string ID = "id";
        public const string VERSION = "version";
        /// <summary>The application as the error log names it.</summary>
        public const string Product = "OBRIVIA";
    }
}
