/*
 * Drives the scheduled cron jobs end to end. Each job test seeds rows with negative ids and fires
 * the job through the Quartz scheduler. It then polls the database with WaitFor, because the job
 * runs on a scheduler thread after TriggerJob returns. Finally it checks the stored outcome, the
 * mails in the pickup folder or the messages the SMS gateway received. The other tests log in as
 * admin and call CronProcesses.InsertNotices and InsertNoticeUsers directly, run the
 * sysCheckCronExpression process, and write sysCronTrigger rows through UI.Entity.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Stubs.Sms;
using OBRIVIA.Utilities.General;
using Quartz;
using Quartz.Impl;

namespace OBRIVIA.Tests
{
    /// <summary>CronProcesses (db/95_services.sql): the cron processes run from their Quartz job rows (group cron), triggered as QUARTZ_SCHEDULER__TriggerJob does.</summary>
    [TestClass]
    public class CronProcessesTests
    {
        /// <summary>
        /// A new DataManager on every access, so a failure recorded by one call stays on that
        /// instance and does not affect the next query.
        /// </summary>
        private static DataManager Db => new DataManager("ConfConnectionString");

        /// <summary>Fires the job of that job row now (JobScheduler.TriggerJob reads the config file, which System.Web holds once a test has made an HTTP context).</summary>
        private static void TriggerJob(string jobName)
        {
            // Lookup and TriggerJob both return tasks. Result and Wait block only until the
            // trigger is handed to the scheduler, not until the job finishes, which is why callers
            // follow this with WaitFor. If no scheduler named ProcessScheduler is registered,
            // Result is null and the call throws.
            SchedulerRepository.Instance.Lookup("ProcessScheduler").Result.TriggerJob(new JobKey(jobName, "cron")).Wait();
        }

        /// <summary>Waits up to 20 s for the query to count at least the expected rows (a scheduled run may come too).</summary>
        private static void WaitFor(string countSql, long expected)
        {
            var watch = Stopwatch.StartNew();
            // Polls every 200 ms until the count reaches the expected value or 20 seconds pass.
            // For example, with expected 3 and the count stuck at 2, the loop exits at 20 s and
            // the assert below fails with the query as its message.
            while (Convert.ToInt64(Db.GetValue(countSql)) < expected && watch.Elapsed.TotalSeconds < 20)
            {
                Thread.Sleep(200);
            }
            Assert.IsTrue(Convert.ToInt64(Db.GetValue(countSql)) >= expected, countSql);
        }

        [TestMethod]
        public void SendMailsSendsThePendingMailsWithTheirAttachmentsAndRecordsAMissingFile()
        {
            MailPickup.Start();
            // Set one second back so mail files written in the same second as the start still pass
            // the write-time filter below.
            DateTime started = DateTime.Now.AddSeconds(-1);
            string file = Path.Combine(Path.GetTempPath(), "cron-factura.txt");
            File.WriteAllText(file, "factura 7");
            // The job's SmtpClient reads the App.config's SMTP settings: the mails are queued and sent under that config system.
            MailPickup.WithAppConfig(() =>
            {
                // Rows -11 to -13 are ready with bProcesado 1, while -14 has 0 and must stay
                // unsent. Only -11 carries a signature, which the invoice assertion expects right
                // after the body.
                Db.ExecuteSql("insert into flxEmail (id, omEmailDest, omContent, omBody, rCAM_ID, signature, omOrigen, sofLanguage, omSubject, bProcesado) values " +
                    "(-11, 'ana@example.com', 'Factura cron', '<p>Adjunta</p>', 'c1', '<p>-- Obrivia</p>', '', 'es', 'Factura', 1), " +
                    "(-12, 'luis@example.com', 'Aviso cron', '<p>Hola</p>', 'c1', '', '', 'es', 'Aviso', 1), " +
                    "(-13, 'eva@example.com', 'Perdido cron', '<p>Sin fichero</p>', 'c1', '', '', 'es', 'Perdido', 1), " +
                    "(-14, 'no@example.com', 'Borrador cron', '<p>No</p>', 'c1', '', '', 'es', 'Borrador', 0)");
                // -11 gets the real temp file as its attachment and -13 a path that does not
                // exist, so -13 must end with an error instead of a sent date.
                Db.ExecuteSql("insert into sIINotificationsAttachments (infoid, path, object) values (-11, @Path, 'factura.txt'), (-13, '/tmp/no-such-file.pdf', 'x.pdf')",
                    new BaseCollection { { "@Path", file } });
                TriggerJob("SendMails");
                WaitFor("select count(*) from flxEmail where id in (-11, -12, -13) and (dSent is not null or sError is not null)", 3);
                return true;
            });

            // Descending id order puts -11 first. The expected string shows -13 unsent with the
            // file-not-found text in sError, and -14 untouched with neither a sent date nor an
            // error.
            DataTable mails = Db.DataTable("select id, dSent is not null as sent, sError from flxEmail where id < -10 order by id desc");
            Assert.AreEqual("-11 True |-12 True |-13 False Could not find file \"/tmp/no-such-file.pdf\"|-14 False ",
                string.Join("|", mails.Rows.Cast<DataRow>().Select(r => $"{r["id"]} {r["sent"]} {r["sError"]}")));
            // Keeps the files written since the start whose text contains " cron", which every
            // subject seeded here has. Exactly two are expected, because -13 failed and -14 was
            // skipped.
            string[] sent = Directory.GetFiles(MailPickup.Folder).Where(f => File.GetLastWriteTime(f) >= started).Select(File.ReadAllText).Where(m => m.Contains(" cron")).ToArray();
            Assert.AreEqual(2, sent.Length);
            string invoice = sent.Single(m => m.Contains("Subject: Factura cron"));
            StringAssert.Contains(invoice, "ana@example.com");
            StringAssert.Contains(invoice, "factura.txt");
            StringAssert.Contains(invoice, "<p>Adjunta</p><p>-- Obrivia</p>");
            StringAssert.Contains(invoice, Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("factura 7")));
        }

        [TestMethod]
        public void SendSmsSendsThePendingSmsToTheGatewayAndRecordsTheRefusedOne()
        {
            // The gateway object lives only inside this block, so its recorded messages are
            // checked before disposal and the database rows afterwards.
            using (var gateway = new SmsStandIn("http://127.0.0.1:18097/"))
            {
                // -23 has no telephone and -24 has bProcesado 0, so neither may reach the gateway.
                Db.ExecuteSql("insert into flxSMS (id, nTelephone, nMessage, bProcesado) values (-21, '600111222', 'Cita a las 10', 1), (-22, '600333444', 'Cita a las 12', 1), (-23, '', 'Sin número', 1), (-24, '600555666', 'Borrador', 0)");

                TriggerJob("SendSms");
                WaitFor("select count(*) from flxSMS where id in (-21, -22, -23) and (dSent is not null or sError is not null)", 3);

                // The expected order puts -22 before -21, so this assertion also pins the order in
                // which the job sends them.
                Assert.AreEqual("600333444 Cita a las 12|600111222 Cita a las 10", string.Join("|", gateway.Messages.Select(m => $"{m["to"]} {m["text"]}")));
            }
            Assert.AreEqual("The SMS has no telephone", Db.GetValue("select sError from flxSMS where id = -23"));
            Assert.AreEqual(0, Convert.ToInt64(Db.GetValue("select count(*) from flxSMS where id = -24 and dSent is not null")));
        }

        [TestMethod]
        public void BuildMailAndNoticesQueuesEachSourcesRowsAndReportsTheSourceWithoutConnection()
        {
            // DOC1 is tied to order detail -1 and DOC2 to no detail. Both stored paths use a
            // backslash.
            Db.ExecuteSql("insert into flxOrderDetail values (-1, 'contrato.pdf'); insert into flxITfD_Document values ('DOC1', 'altas\\contrato.pdf', -1), ('DOC2', 'altas\\normas.pdf', null)");
            // testQueue reads its mails, notices and SMS from ConfConnectionString. Its two Ok
            // statements blank the mail and notice selects, so a later run queues nothing more
            // from them. Only admin's row lists attachments, and NONE matches no document row, so
            // admin should get exactly DOC1 and DOC2. testBroken has an empty connection.
            Db.ExecuteSql("insert into sMAILNotices (token, sofConnection, sFuncSelect, sFuncSelectOk, sFuncSelectNotice, sFuncSelectNoticeOk, sFuncSelectSms) values " +
                "('testQueue', 'ConfConnectionString', " +
                "'select ''b1'' as rCAM_ID, UserName || ''@example.com'' as omEmailDest, ''Bienvenida'' as omContent, ''<p>Hola</p>'' as omBody, ''Alta'' as omSubject, " +
                "case when UserName = ''admin'' then ''DOC1|DOC2|NONE'' else '''' end as attach from sysUser where UserName in (''admin'', ''user'')', " +
                "'update sMAILNotices set sFuncSelect = '''' where token = ''testQueue''', " +
                "'select ''Tienes 2 altas'' as nInfos, ''alta'' as rNCT_ID, localtimestamp as dDate, localtimestamp as dShow, 0 as bIsMail, 0 as bProcessed, ''Altas'' as sTitle, ''admin;user'' as sofUser', " +
                "'update sMAILNotices set sFuncSelectNotice = '''' where token = ''testQueue''', " +
                "'select ''600777888'' as nTelephone, ''Alta hecha'' as nMessage'), " +
                "('testBroken', '', 'select 1', '', '', '', '')");

            TriggerJob("BuildMailAndNotices");
            // Waits for the run's finished log row that names testBroken. The assertions below
            // then show that testQueue was still fully processed in the same run.
            WaitFor("select count(*) from LOG_JOBEXCECUTION where JobName = 'BuildMailAndNotices' and JobEnd is not null and Message like '%testBroken%'", 1);

            CollectionAssert.AreEqual(new[] { "admin@example.com Bienvenida 1", "user@example.com Bienvenida 1" },
                Db.DataTable("select omEmailDest, omContent, bProcesado from flxEmail where rCAM_ID = 'b1' order by omEmailDest").Rows.Cast<DataRow>()
                    .Select(r => $"{r[0]} {r[1]} {r[2]}").ToArray());
            // The semicolon-separated sofUser list yields one notice-user row per name, each
            // resolved to its session user id.
            CollectionAssert.AreEqual(new[] { "Altas admin SES-ADMIN", "Altas user SES-USER" },
                Db.DataTable("select n.sTitle, u.sofUser, u.rSES_USERID from sIINotifications n join sIINotificationsUsers u on u.sIINoticesID = n.sIINoticesID where n.rNCT_ID = 'alta' order by u.sofUser").Rows.Cast<DataRow>()
                    .Select(r => $"{r[0]} {r[1]} {r[2]}").ToArray());
            // The stored path is absolute. Stripping the application base directory and the
            // leading slash leaves Documents/ followed by the document path, with its backslash
            // shown as a forward slash.
            CollectionAssert.AreEqual(new[] { "admin@example.com contrato.pdf Documents/altas/contrato.pdf", "admin@example.com normas.pdf Documents/altas/normas.pdf" },
                Db.DataTable("select m.omEmailDest, a.object, a.path from sIINotificationsAttachments a join flxEmail m on m.id = a.infoid where m.rCAM_ID = 'b1' order by a.object").Rows.Cast<DataRow>()
                    .Select(r => $"{r[0]} {r[1]} {r[2].ToString().Replace(AppDomain.CurrentDomain.BaseDirectory, "").TrimStart('/')}").ToArray());
            Assert.AreEqual(1, Convert.ToInt64(Db.GetValue("select count(*) from flxSMS where nTelephone = '600777888' and bProcesado = 1")));
            // Concatenating both selects gives an empty string only if both Ok statements ran and
            // blanked them.
            Assert.AreEqual("", Db.GetValue("select sFuncSelect || sFuncSelectNotice from sMAILNotices where token = 'testQueue'"));
        }

        [TestMethod]
        public void InsertNoticesTakesTheUsersFromTheUsersTableAndRefusesARowWithoutTitle()
        {
            var confToken = Session.LogIn("admin");
            var notices = Db.DataTable("select 'Revisar cobros' as nInfos, 'cobro' as rNCT_ID, localtimestamp as dDate, localtimestamp as dShow, 0 as bIsMail, 0 as bProcessed, 'Cobros' as sTitle");
            var users = Db.DataTable("select rSES_USERID from (values ('SES-A'), ('SES-B')) u (rSES_USERID)");

            Assert.IsTrue(CronProcesses.InsertNotices(notices, users, null, confToken));
            // Removing sTitle from the same table makes the second call fail. The validation
            // message arrives as the inner exception of an InvalidOperationException.
            notices.Columns.Remove("sTitle");
            var error = Assert.ThrowsException<InvalidOperationException>(() => CronProcesses.InsertNotices(notices, users, null, confToken));

            Assert.AreEqual("El registro debe contener un campo sTitle", error.InnerException.Message);
            // Exactly the two users from the first call are expected, so the refused call added
            // none.
            CollectionAssert.AreEqual(new[] { "SES-A", "SES-B" }, Db.DataTable("select u.rSES_USERID from sIINotifications n join sIINotificationsUsers u on u.sIINoticesID = n.sIINoticesID where n.rNCT_ID = 'cobro' order by 1")
                .Rows.Cast<DataRow>().Select(r => r[0]).ToArray());
        }

        [TestMethod]
        public void InsertNoticeUsersResolvesEachSofUserAndFailsOnAnUnknownOne()
        {
            var confToken = Session.LogIn("admin");
            var notices = Db.DataTable("select 'Reunión' as nInfos, 'reunion' as rNCT_ID, localtimestamp as dDate, localtimestamp as dShow, 0 as bIsMail, 1 as bProcessed, 'Reunión' as sTitle");
            // No users are passed here. They are attached below with InsertNoticeUsers, against
            // the newest notice of this type taken by its max id.
            CronProcesses.InsertNotices(notices, null, null, confToken);
            string noticeId = Db.GetValue("select max(sIINoticesID) from sIINotifications where rNCT_ID = 'reunion'").ToString();

            Assert.IsTrue(CronProcesses.InsertNoticeUsers(Db.DataTable("select 'user' as sofUser"), noticeId, null, confToken));
            // An unknown user name throws, and the aggregate below shows it left no row besides
            // SES-USER.
            Assert.ThrowsException<InvalidOperationException>(() => CronProcesses.InsertNoticeUsers(Db.DataTable("select 'nobody' as sofUser"), noticeId, null, confToken));

            Assert.AreEqual("SES-USER", Db.GetValue("select string_agg(rSES_USERID, ',') from sIINotificationsUsers where sIINoticesID = " + noticeId));
        }

        [TestMethod]
        public void CheckCronExpressionTellsAValidExpressionFromAnInvalidOne()
        {
            var confToken = Session.LogIn("admin");
            var valid = new[] { new KeyValuePairs("cronExpression", "0 0/5 * * * ?") };
            // Minute 61 is outside the 0 to 59 range of a Quartz cron expression, so the error
            // message is expected to mention Minute.
            var invalid = new[] { new KeyValuePairs("cronExpression", "0 61 * * * ?") };

            var ok = new ProcessManager("sysCheckCronExpression", confToken).run(null, ref valid);
            var bad = new ProcessManager("sysCheckCronExpression", confToken).run(null, ref invalid);

            Assert.AreEqual(true, ok.Data["Valid"]);
            Assert.AreEqual(false, bad.Data["Valid"]);
            StringAssert.Contains(bad.Data["ErrorMessage"].ToString(), "Minute");
        }

        [TestMethod]
        public void ACronTriggersFormStoresOnlyAValidExpression()
        {
            Session.LogIn("admin");

            // The form validates oCronExpression on both insert and update: free text is refused
            // on insert, and hour 25 is refused on update.
            UI.Entity.InsertEntity("sysCronTrigger", new[] { new KeyValuePairs("TriggerName", "testNightly"), new KeyValuePairs("oCronExpression", "0 0 2 * * ?") });
            Assert.ThrowsException<Exceptions.LocalizedException>(() => UI.Entity.InsertEntity("sysCronTrigger", new[] { new KeyValuePairs("TriggerName", "testWrong"), new KeyValuePairs("oCronExpression", "every night") }));
            UI.Entity.UpdateEntity("sysCronTrigger", "TriggerName = 'testNightly'", new[] { new KeyValuePairs("oCronExpression", "0 30 3 * * ?") });
            var refused = Assert.ThrowsException<Exceptions.LocalizedException>(() => UI.Entity.UpdateEntity("sysCronTrigger", "TriggerName = 'testNightly'", new[] { new KeyValuePairs("oCronExpression", "0 30 25 * * ?") }));

            StringAssert.Contains(refused.Message, "Hour");
            // The aggregate over all test triggers must be just the updated expression, since
            // testWrong was never stored and the refused update kept 3:30.
            Assert.AreEqual("0 30 3 * * ?", Db.GetValue("select string_agg(oCronExpression, ',') from sysCronTrigger where TriggerName like 'test%'"));
        }
    }
}
