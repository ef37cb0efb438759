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
            using (var client = new SmtpClient())
            using (var message = new MailMessage { Subject = subject, Body = body, IsBodyHtml = true })
            {
                if (!Util.IsBlank(from))
                {
                    message.From = new MailAddress(from);
                }
                message.To.Add(mailTo);
                if (!Util.IsBlank(plainBody))
                {
                    message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(plainBody, null, "text/plain"));
                }
                client.Send(message);
            }
            return true;
        }
    }
}
