/*
 * Runs the mail-sending exports through ProcessManager and checks the mail files they leave in the
 * pickup folder. Send logs in as admin and passes the recipient as the only value. It binds the
 * process to the entity picked by the where clause, or to none when that clause is null. Tests
 * that read a mail first delete earlier mails to the same recipient, so Single finds only this
 * run's mail. The calendar tests then parse the iCalendar body into a lookup of property names to
 * values.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>
    /// OBRIVIA.Processes' iCalendar and vCard exports (db/87_exports.sql) and BrireZa's payment receipts (db/76_reports.sql), mailed through
    /// the SMTP stand-in to the pickup folder of App.config.
    /// </summary>
    [TestClass]
    public class ExportTests
    {
        private const string MailFolder = MailPickup.Folder;

        [ClassInitialize]
        public static void StartSmtp(TestContext context) => MailPickup.Start();

        private static ProcessManager.ProcessHelper Send(string processName, string objectName, string where, string email)
        {
            var confToken = Session.LogIn("admin");
            var values = new[] { new KeyValuePairs("email", email) };
            // WithAppConfig returns whatever the lambda returns, here the process result.
            return MailPickup.WithAppConfig(() => new ProcessManager(processName, confToken).run(where == null ? null : new EntityObject(objectName, where, confToken), ref values));
        }

        [TestMethod]
        public void AnEventIsMailedAsAnInvitationWhoseCalendarParsesBack()
        {
            foreach (string old in Directory.GetFiles(MailFolder, "*.eml").Where(f => File.ReadAllText(f).Contains("guest@example.com")))
            {
                File.Delete(old);
            }

            var ret = Send("sysSendVcalendar", "sysCalendarEvent", "EventId = -1", "guest@example.com");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            string mail = Directory.GetFiles(MailFolder, "*.eml").Select(File.ReadAllText).Single(m => m.Contains("guest@example.com"));
            // Lines run from BEGIN:VCALENDAR up to END:VCALENDAR with CR stripped. Each key is
            // everything before the first colon, so parameters stay part of it, as in
            // ATTENDEE;RSVP=FALSE. A lookup allows repeated keys, and Single then asserts that
            // each checked key occurs once.
            var ics = mail.Substring(mail.IndexOf("BEGIN:VCALENDAR")).Split('\n').Select(l => l.TrimEnd('\r')).TakeWhile(l => l != "END:VCALENDAR")
                .Where(l => l.Contains(':')).ToLookup(l => l.Substring(0, l.IndexOf(':')), l => l.Substring(l.IndexOf(':') + 1));
            // Local start and end times are expected in UTC, in basic format with a trailing Z.
            Assert.AreEqual(new DateTime(2030, 3, 4, 9, 30, 0).ToUniversalTime().ToString("yyyyMMddTHHmmssZ"), ics["DTSTART"].Single());
            Assert.AreEqual(new DateTime(2030, 3, 4, 11, 0, 0).ToUniversalTime().ToString("yyyyMMddTHHmmssZ"), ics["DTEND"].Single());
            Assert.AreEqual(@"Review\, plan\; go", ics["SUMMARY"].Single(), "TEXT values escape ',' and ';'");
            Assert.AreEqual(@"Room 2", ics["LOCATION"].Single());
            Assert.AreEqual("MAILTO:guest@example.com", ics["ATTENDEE;RSVP=FALSE"].Single());
            Assert.AreEqual("040000008200E00074C5B7101A82E00800000000EVT-110", ics["UID"].Single());
            StringAssert.Contains(mail.ToLower(), "content-type: text/calendar; method=request", "the calendar view is a meeting request");
        }

        [TestMethod]
        public void AnInvitationToItsOwnOrganizerComesFromTheConfiguredAccount()
        {
            foreach (string old in Directory.GetFiles(MailFolder, "*.eml").Where(f => File.ReadAllText(f).Contains("MAILTO:ana@example.com")))
            {
                File.Delete(old);
            }

            var ret = Send("sysSendVcalendar", "sysCalendarEvent", "EventId = -1", "ana@example.com");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            string mail = Directory.GetFiles(MailFolder, "*.eml").Select(File.ReadAllText).Single(m => m.Contains("MAILTO:ana@example.com"));
            // The organizer line names the configured account, not the recipient.
            StringAssert.Contains(mail, "ORGANIZER:CN=\"Ana Org\":MAILTO:agenda@obrivia.local");
        }

        [TestMethod]
        public void AnEventWithoutDatesFailsTheSend()
        {
            var ret = Send("sysSendVcalendar", "sysCalendarEvent", "EventId = -2", "nobody@example.com");

            Assert.IsFalse(ret.Success);
            Assert.IsNotNull(ret.LastException, "a row without dates fails the cast to DateTime");
        }

        [TestMethod]
        public void TheReminderOffsetCountsDaysHoursAndMinutes()
        {
            var start = new DateTime(2030, 3, 4, 10, 0, 0);

            // A gap of 1 day, 2 h and 30 min gives P1DT2H30M. 8 days give P8DT0H0M, so days are
            // not folded into weeks.
            Assert.AreEqual("P1DT2H30M", Vcalendar.CalcReminderDate(start, start.AddDays(1).AddHours(2).AddMinutes(30)));
            Assert.AreEqual("P8DT0H0M", Vcalendar.CalcReminderDate(start, start.AddDays(8)), "a week counts as seven days");
            // An alarm time one hour before the start becomes a trigger of minus 60 minutes
            // relative to the start.
            string invitation = MailPickup.WithAppConfig(() => new Vcalendar(start, start.AddHours(1), "Room 2", "Ana", "ana@example.com", "Review", "Review", "guest@example.com", "EVT-1", "", true, true, start.AddHours(-1)).VCalendarBody());
            StringAssert.Contains(invitation, "TRIGGER;RELATED=START:-PT60M", "a reminder an hour before the start");
        }

        [TestMethod]
        public void ContactCardsStopAtAHiddenString()
        {
            var ret = Send("sysSendVcard", null, null, "guest@example.com");

            Assert.IsFalse(ret.Success);
            Assert.AreEqual("hidden string oi.nb is not part of the project", ret.LastException.Message);
        }
    
        /// <summary>A payment's follow-up (as BrireZa's Actuaciones.AddSeguimientoCobro makes it) gets its receipt mailed as a PDF that lists the follow-up.</summary>
        [TestMethod]
        public void APaymentsReceiptIsMailedAsAPdfListingItsFollowUp()
        {
            string folder = Path.Combine(Path.GetTempPath(), "obrivia-receipts");
            var confToken = Session.LogIn("admin");
            var data = new Data.DataManager("DataConnectionString");
            // RETURNING gives back the new follow-up's id, which is used both for the entity and
            // for the expected PDF file name.
            object id = data.GetValue("insert into Seguimiento (Clave, Descrip, IdCliente, Pcrm_Cobro, Pcrm_ImporteCobrado) values ('COB', 'Pago (enero)', 'ACT', true, 200) returning IdSeguimiento");
            foreach (string old in Directory.GetFiles(MailFolder, "*.eml").Where(f => File.ReadAllText(f).Contains("cobros@example.com")))
            {
                File.Delete(old);
            }

            // The arguments after the helper are the report, recipient, subject, HTML body, output
            // folder, file name and an empty last argument.
            MailPickup.WithAppConfig(() => DataTasks.Mail.CobroEnviarJustificante(new EntityObject("crm_Actuacion", "IdSeguimiento = " + id, confToken), new ProcessManager.ProcessHelper { ConfToken = confToken },
                "crm_JustificanteCobro", "cobros@example.com", "Justificante", "<p>Adjunto</p>", folder, "Justificante_" + id + ".pdf", ""));

            // The follow-up row is deleted before any assertion, so a failing check does not leave
            // it behind.
            data.ExecuteSql("delete from Seguimiento where IdSeguimiento = " + id);
            string mail = Directory.GetFiles(MailFolder, "*.eml").Select(File.ReadAllText).Single(m => m.Contains("cobros@example.com"));
            // Skips to the PDF part, then past its headers at the first blank line. The base64
            // runs up to the next "--" of the MIME boundary, with its line breaks removed.
            string attachment = mail.Substring(mail.IndexOf("application/pdf"));
            attachment = attachment.Substring(attachment.IndexOf("\r\n\r\n") + 4);
            // ISO-8859-1 maps each byte to one character, so the PDF content can be searched as a
            // string.
            string pdf = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(Convert.FromBase64String(attachment.Substring(0, attachment.IndexOf("--")).Replace("\r\n", "")));
            StringAssert.StartsWith(pdf, "%PDF-1.4");
            // The row appears as a PDF text operand, with the parentheses in the description
            // backslash-escaped and the amount shown with two decimals.
            StringAssert.Contains(pdf, "(" + id + " | ACT | Pago \\(enero\\) | 200.00) Tj", "the follow-up's row, parentheses escaped");
            Assert.IsTrue(File.Exists(Path.Combine(folder, "Justificante_" + id + ".pdf")));
        }
    }
}
