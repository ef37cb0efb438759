using System;

namespace OBRIVIA.DataTasks
{
    /// <summary>The states of a mail in the outbox (sysOutboxMail.Status).</summary>
    public static class CRMMail
    {
        public enum eOutboxMailStatus { Pending = 1 }
    }

    public static class Mail
    {
        /// <summary>
        /// Mails a payment's receipt: the report informe of the follow-up, exported to path/fileName. Reports need the
        /// reporting stand-in (DevExpress), not yet in the build, so this stops there.
        /// </summary>
        public static bool CobroEnviarJustificante(object followUp, object ret, object informe, string to, string subject, string body, string path, string fileName, string from)
            => throw new NotSupportedException("the receipt's report " + informe + " needs the reporting stand-in (DevExpress), not yet in the build");
    }
}
