using System;
using System.IO;
using System.Net.Mail;
using DevExpress.XtraReports.UI;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;
using static OBRIVIA.flxCrystal.ReportMode;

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
        /// Mails a payment's receipt: the report informe on the follow-up, exported as a PDF to the folder path (an
        /// application path "~/..." or a folder on the server) under fileName, attached to a mail to the addresses in to
        /// (comma-separated); a blank sender means the configured one.
        /// </summary>
        public static bool CobroEnviarJustificante(EntityObject followUp, ProcessManager.ProcessHelper ret, object informe, string to, string subject, string body, string path, string fileName, string from)
        {
            string folder = path.StartsWith("~") ? ret.ConfToken.MapPath(path) : path;
            Directory.CreateDirectory(folder);
            string file = Path.Combine(folder, fileName);
            using (XtraReport report = flxSysReports.Reports.getReportDocument(followUp, Convert.ToString(informe), null, eReportModes.Portable, null, ret.ConfToken))
            {
                report.ExportToPdf(file);
            }
            using (var client = new SmtpClient())
            using (var message = new MailMessage { Subject = subject, Body = body, IsBodyHtml = true })
            {
                if (!Util.IsBlank(from))
                {
                    message.From = new MailAddress(from);
                }
                message.To.Add(to);
                message.Attachments.Add(new Attachment(file, "application/pdf"));
                client.Send(message);
            }
            return true;
        }
    }
}
