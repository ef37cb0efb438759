// Stand-in launcher: starts, on 127.0.0.1, the stand-ins of the outside services that web.config points
// the web start at (Microsoft Graph, SMTP, the SMS gateway, Azure Blob Storage and Form Recognizer,
// Sendinblue, the push service, Google Translate, MailChimp), and serves until killed.
using System;
using System.Threading;
using OBRIVIA.Stubs.Azure;
using OBRIVIA.Stubs.GoogleTranslate;
using OBRIVIA.Stubs.Graph;
using OBRIVIA.Stubs.MailChimp;
using OBRIVIA.Stubs.Push;
using OBRIVIA.Stubs.Sendinblue;
using OBRIVIA.Stubs.Smtp;
using OBRIVIA.Stubs.Sms;

namespace OBRIVIA.Stubs.Services
{
    public static class Program
    {
        /// <summary>Usage: OBRIVIA.Services.exe graphPrefix smtpPort mailFolder smsPrefix blobPrefix formRecognizerPrefix sendinbluePrefix pushPrefix translatePrefix mailChimpPrefix</summary>
        public static void Main(string[] args)
        {
            using (new GraphStandIn(args[0]))
            using (new SmtpStandIn(int.Parse(args[1]), args[2]))
            using (new SmsStandIn(args[3]))
            using (var storage = new BlobStorageStandIn(args[4]))
            using (new FormRecognizerStandIn(args[5], storage))
            using (new SendinblueStandIn(args[6]))
            using (new PushStandIn(args[7]))
            using (new TranslateStandIn(args[8]))
            using (new MailChimpStandIn(args[9]))
            {
                Console.WriteLine("Stand-ins listening: Graph on " + args[0] + ", SMTP on port " + args[1] + ", SMS on " + args[3]
                    + ", Blob Storage on " + args[4] + ", Form Recognizer on " + args[5] + ", Sendinblue on " + args[6] + ", push service on " + args[7]
                    + ", Google Translate on " + args[8] + ", MailChimp on " + args[9]);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
