using OBRIVIA.Configuration.Tokens;

namespace OBRIVIA
{
    public static partial class Constants
    {
        public const string INTERNAL_CONNECTION = ConfToken.ConfConnStringIdDefault;
        public const string ID = "id";
        public const string VERSION = "version";
    }
}
