namespace OBRIVIA.Security
{
    /// <summary>A mail account: its address and the name mail from it shows.</summary>
    public class EmailAccount
    {
        public string Account { get; set; }
        public string VisibleName { get; set; }
        /// <summary>The server the account sends through; by default the config file's SMTP settings (system.net/mailSettings/smtp).</summary>
        public string SMTPHost { get; set; } = string.IsNullOrEmpty(Smtp.Host) ? "localhost" : Smtp.Host;
        public int SMTPPort { get; set; } = Smtp.Port;
        public bool UseSSL { get; set; } = Smtp.EnableSsl;
        public string UserName { get; set; } = (Smtp.Credentials as System.Net.NetworkCredential)?.UserName;
        public string MailPassword { get; set; } = (Smtp.Credentials as System.Net.NetworkCredential)?.Password;

        private static System.Net.Mail.SmtpClient Smtp => new System.Net.Mail.SmtpClient();
    }
}
