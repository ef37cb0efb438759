using System;
using System.Configuration;
using System.Reflection;
using OBRIVIA.Stubs.Smtp;

namespace OBRIVIA.Tests
{
    /// <summary>The SMTP stand-in that App.config points at (port 2525), started once for every test that mails, and its pickup folder.</summary>
    internal static class MailPickup
    {
        public const string Folder = "/tmp/obrivia-mail";
        private static SmtpStandIn smtp;

        public static void Start()
        {
            smtp = smtp ?? new SmtpStandIn(2525, Folder);
        }

        /// <summary>
        /// Under Mono, System.Web takes the config system over once a test has made an HTTP context, and SmtpClient reads its
        /// SMTP host and port through it on each construction: the sends run under the App.config's own config system.
        /// </summary>
        public static T WithAppConfig<T>(Func<T> send)
        {
            MethodInfo change = typeof(ConfigurationManager).GetMethod("ChangeConfigurationSystem", BindingFlags.Static | BindingFlags.NonPublic);
            object client = Activator.CreateInstance(typeof(ConfigurationManager).Assembly.GetType("System.Configuration.ClientConfigurationSystem"), true);
            object web = change.Invoke(null, new[] { client });
            try
            {
                return send();
            }
            finally
            {
                change.Invoke(null, new[] { web });
            }
        }
    }
}
