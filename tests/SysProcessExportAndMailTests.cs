/*
 * Tests the table-change, mail and key-unlock jobs. It starts a mail pickup once for the whole
 * class and runs the mail process inside MailPickup.WithAppConfig, so messages land as .eml files
 * in MailPickup.Folder. Run uses the current global token, or logs admin in when there is none.
 * UnlockKeyFieldsLoadProcess is called directly with a FormSender instead of through a process
 * row.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>SysProcess.ExportAndMail.cs's jobs (db/93_sysprocess.sql, tables in tests/test_data.sql).</summary>
    [TestClass]
    public class SysProcessExportAndMailTests
    {
        /// <summary>
        /// ClassInitialize runs once, before any test in this class.
        /// </summary>
        [ClassInitialize]
        public static void StartSmtp(TestContext context) => MailPickup.Start();

        /// <summary>
        /// The ?? logs admin in only when no token is set yet, but each test logs in first anyway.
        /// </summary>
        private static ProcessManager.ProcessHelper Run(string processName, IEntity entity, params KeyValuePairs[] values)
            => new ProcessManager(processName, Web.GlobalVars.ConfToken ?? Session.LogIn("admin")).run(entity, ref values);

        [TestMethod]
        public void GetTableChangesListsEachTablesRowsChangedSinceTheDate()
        {
            Session.LogIn("admin");

            // Tables are pipe-separated with a trailing pipe. Exactly two results are expected,
            // one per named table.
            var ret = Run("sysGetTableChanges", null, new KeyValuePairs("date", "2030-01-01"), new KeyValuePairs("tables_string", "sp5Prices|sp5Stock|"));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // Each entry is that table's changed rows as text, in the order the tables were named.
            var changes = (List<string>)ret.Data["Value"];
            Assert.AreEqual(2, changes.Count);
            StringAssert.Contains(changes[0], "\"item\":\"bolt\"");
            // "},{" shows that at least two bolt-side rows were joined into one JSON list, while
            // gear is left out.
            StringAssert.Contains(changes[0], "},{");
            Assert.IsFalse(changes[0].Contains("gear"));
            Assert.AreEqual("", changes[1], "no stock changed since");
        }

        [TestMethod]
        public void SendMailSendsTheEntitysTextsToEachAddress()
        {
            var confToken = Session.LogIn("admin");
            var entity = new EntityObject("sysTestProject", "ProjectId = -1", confToken);

            // The subject and body placeholders are filled from the entity's Name and the user's
            // name, giving "Project Alpha" and "Hello admin".
            var ret = MailPickup.WithAppConfig(() => Run("sysSendMail", entity, new KeyValuePairs("EMail", "ann@example.com; bob@example.com"),
                new KeyValuePairs("subject", "Project {Name}"), new KeyValuePairs("Body", "Hello {UserName}")));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("Email sent", ret.SuccessMessage);
            // The folder can hold mails from earlier runs, so the newest one with this subject is
            // the one checked.
            string mail = Directory.GetFiles(MailPickup.Folder, "*.eml").Select(File.ReadAllText).Last(m => m.Contains("Project Alpha"));
            StringAssert.Contains(mail, "bob@example.com");
            StringAssert.Contains(mail, "Hello admin");
        }

        [TestMethod]
        public void SendMailWithABadAddressFails()
        {
            Session.LogIn("admin");

            var ret = MailPickup.WithAppConfig(() => Run("sysSendMail", null, new KeyValuePairs("EMail", "not an address"), new KeyValuePairs("subject", "s"), new KeyValuePairs("Body", "b")));

            Assert.IsFalse(ret.Success);
            // An unparsable address surfaces as a FormatException instead of a false result with
            // no exception.
            Assert.IsInstanceOfType(ret.LastException, typeof(System.FormatException));
        }

        [TestMethod]
        public void UnlockKeyFieldsLoadProcessEnablesTheBlankKeysOfANewRecord()
        {
            var confToken = Session.LogIn("admin");
            // A null ProjectId in the form values marks a new record whose key is still blank.
            var sender = new ProcessManager.FormSender { Entity = new EntityObject("sysTestProject", confToken), FormValues = new BaseCollection { { "ProjectId", null } } };
            var ret = new ProcessManager.ProcessHelper();

            var actions = SysProcess.UnlockKeyFieldsLoadProcess(sender, ref ret);

            Assert.IsTrue(ret.Success);
            Assert.AreEqual("ProjectId", actions.Single().PropertyName);
            // The single action both changes the field's enabled state and turns it on.
            Assert.IsTrue(actions[0].changeEnabled && actions[0].newEnabled);
            sender.Entity = new EntityObject("sysTestProject", "ProjectId = -1", confToken);
            // Reuses the same ret; a loaded record (ProjectId -1) yields no actions.
            Assert.AreEqual(0, SysProcess.UnlockKeyFieldsLoadProcess(sender, ref ret).Count, "a stored record keeps its keys locked");
        }
    }
}
