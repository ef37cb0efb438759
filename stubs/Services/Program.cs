// Stand-in launcher: starts, on 127.0.0.1, the stand-ins of the outside services that Web.config points
// the web start at (Microsoft Graph, SMTP, the SMS gateway), and serves until killed.
using System;
using System.Threading;
using OBRIVIA.Stubs.Graph;
using OBRIVIA.Stubs.Smtp;
using OBRIVIA.Stubs.Sms;

namespace OBRIVIA.Stubs.Services
{
    public static class Program
    {
        /// <summary>Usage: OBRIVIA.Services.exe graphPrefix smtpPort mailFolder smsPrefix</summary>
        public static void Main(string[] args)
        {
            using (new GraphStandIn(args[0]))
            using (new SmtpStandIn(int.Parse(args[1]), args[2]))
            using (new SmsStandIn(args[3]))
            {
                Console.WriteLine("Stand-ins listening: Graph on " + args[0] + ", SMTP on port " + args[1] + ", SMS on " + args[3]);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
