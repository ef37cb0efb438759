using OBRIVIA.Configuration.Tokens;

namespace OBRIVIA.Security
{
    /// <summary>Where the users' security and the UI's own settings are kept.</summary>
    public static class SecurityProvider
    {
        /// <summary>The name of the user's connection to the database of security and settings: the configuration database.</summary>
        public const string DefaultSecurityConnection = ConfToken.ConfConnStringIdDefault;
    }
}
