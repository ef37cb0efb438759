namespace OBRIVIA.Security
{
    /// <summary>
    /// A no-op stand-in for Windows impersonation, which Mono lacks: the code runs as the process's own user.
    /// </summary>
    public class Impersonate
    {
        public void startImpersonation() { }

        public void undoImpersonation() { }
    }
}
