namespace OBRIVIA
{
    /// <summary>The names of a user's own variables (UserSecurity.DefaultVars, sysUserVar) that an ERP login reads.</summary>
    public static class DefaultUserConstants
    {
        /// <summary>"true" when the user logs in on the ERP itself, whose connection needs no context.</summary>
        public const string USER_ERP = "USER_ERP";
        public const string USER_REF = "USER_REF";
        public const string USER_SUBREF = "USER_SUBREF";
    }
}
