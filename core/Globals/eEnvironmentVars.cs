namespace OBRIVIA.Globals
{
    /// <summary>Values of the current session that the UI asks ICurrent for.</summary>
    public enum eEnvironmentVars { eSessionIsLogged }
}
