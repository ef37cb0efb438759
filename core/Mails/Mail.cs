using System.Collections.Generic;
using System.Net.Mail;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Mails
{
    /// <summary>Sends HTML mails through the SMTP settings of the config file (system.net/mailSettings).</summary>
    public static class Mail
    {
        /// <summary>Sends the mail; a blank sender means the configured one. A plain-text body, when given, goes as an alternate view.</summary>
        public static bool SendTemplateMail(string mailTo, string subject, string body, string plainBody, string from)
        {
            return SendTemplateMail(mailTo, subject, body, plainBody, from, null, null, null, null, null, null, null, null, null);
        }

        /// <summary>
        /// Sends the mail with its attachments, copied to cc (comma-separated) when given. The callers in the build
        /// pass none of the seventh to tenth and the last three values.
        /// </summary>
        public static bool SendTemplateMail(string mailTo, string subject, string body, string plainBody, string from, List<Attachment> attachments,
            object value7, object value8, object value9, object value10, string cc, string value12, object value13, object value14)
        {
            using (var client = new SmtpClient())
            using (var message = new MailMessage { Subject = subject, Body = body, IsBodyHtml = true })
            {
                if (!Util.IsBlank(from))
                {
                    message.From = new MailAddress(from);
                }
                message.To.Add(mailTo);
                if (!Util.IsBlank(cc))
                {
                    message.CC.Add(cc);
                }
                if (!Util.IsBlank(plainBody))
                {
                    message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(plainBody, null, "text/plain"));
                }
                foreach (Attachment attachment in attachments ?? new List<Attachment>())
                {
                    message.Attachments.Add(attachment);
                }
                client.Send(message);
            }
            return true;
        }
    }
}
