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

        public static bool Send(string mailTo, string subject, string body, string plainBody, string from)
        {
            return SendTemplateMail(mailTo, subject, body, plainBody, from);
        }

        /// <summary>Sends the HTML mail with its images (base64 by content id, shown as cid:id; an empty one is left out).</summary>
        public static bool Send(string mailTo, string subject, string body, Dictionary<string, string> inlineImages)
        {
            using (var client = new SmtpClient())
            using (var message = new MailMessage { Subject = subject, Body = body, IsBodyHtml = true })
            {
                message.To.Add(mailTo);
                AlternateView html = AlternateView.CreateAlternateViewFromString(body, null, "text/html");
                foreach (var image in inlineImages ?? new Dictionary<string, string>())
                {
                    if (!Util.IsBlank(image.Value))
                    {
                        html.LinkedResources.Add(new LinkedResource(new System.IO.MemoryStream(System.Convert.FromBase64String(image.Value)), "image/png") { ContentId = image.Key });
                    }
                }
                message.AlternateViews.Add(html);
                client.Send(message);
            }
            return true;
        }

        /// <summary>
        /// Sends the mail with its attachments; the signature, when given, closes the HTML body and a copy goes
        /// to the cc addresses (separated by ',' or ';'). The campaign, language and the unnamed arguments that
        /// the callers leave empty are not used by this sender.
        /// </summary>
        public static bool SendTemplateMail(string mailTo, string subject, string body, string plainBody, string from, List<Attachment> attachments,
            string campaignId, object arg8, object arg9, string signature, string cc, string language, string templateSubject, object arg14, object arg15 = null)
        {
            using (var client = new SmtpClient())
            using (var message = new MailMessage { Subject = subject, Body = body + (Util.IsBlank(signature) ? "" : signature), IsBodyHtml = true })
            {
                if (!Util.IsBlank(from))
                {
                    message.From = new MailAddress(from);
                }
                message.To.Add(mailTo);
                if (!Util.IsBlank(cc))
                {
                    message.CC.Add(cc.Replace(';', ','));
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
