namespace OBRIVIA
{
    public static class CurrentExtensions
    {
        /// <summary>A value of the current session: whether someone is logged in, or the session's value of that name.</summary>
        public static object LGetValue(this ICurrent current, Globals.eEnvironmentVars value)
        {
            return value == Globals.eEnvironmentVars.eSessionIsLogged ? Web.GlobalVars.IsLoggedIn : current.LGetValue(value.ToString());
        }
    }
}
