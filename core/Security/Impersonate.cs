using System;

namespace OBRIVIA.Security
{
    /// <summary>
    /// A no-op stand-in for Windows impersonation, which Mono lacks: the code runs as the process's own user.
    /// </summary>
    public class Impersonate
    {
        public void startImpersonation() { }

        /// <summary>
        /// Runs the work as the process's own user and hands back its result.
        /// </summary>
        public object startImpersonation(Func<object> work)
        {
            return work();
        }

        /// <summary>
        /// Runs the work as the process's own user.
        /// </summary>
        public void startImpersonation(Action work)
        {
            work();
        }

        public void undoImpersonation() { }
    }
}
