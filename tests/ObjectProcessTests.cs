/*
 * Runs the sysInsertIPLockout, sysUpdateIPLockout and sysDeleteIPLockout processes through
 * ProcessManager on sysIPLockout rows, then checks the stored values with a direct query that does
 * not go through the entity. Every test logs in first and passes the same ConfToken to both the
 * EntityObject and the ProcessManager. Tests that involve the cache seed the "sysobjectview" entry
 * beforehand. Whether that entry is gone or still there afterward shows whether the process
 * reached its cache step.
 */
using System;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Caching;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>OBRIVIA.Processes' object processes on the IP lockout rows of tests/test_data.sql (db/88_objectprocesses.sql).</summary>
    [TestClass]
    public class ObjectProcessTests
    {
        private static object Column(string column, string ip)
            => new DataManager("CORE").GetValue("select " + column + " from sysIPLockout where IPAddress = @IP", new BaseCollection { { "@IP", ip } });

        /// <summary>
        /// Loads the lockout entity whose row matches the address, using a where string built
        /// around that address.
        /// </summary>
        private static EntityObject Lockout(string ip, Configuration.Tokens.ConfToken confToken)
            => new EntityObject("sysIPLockout", "IPAddress = '" + ip + "'", confToken);

        [TestMethod]
        public void InsertIPLockoutStoresTheRowAndDropsTheCachedViews()
        {
            var confToken = Session.LogIn("admin");
            // Seeded so that the last assertion can show a successful insert removed the entry.
            MyCache.AddItem("sysobjectview", "views", -1);
            var entity = Lockout("10.0.0.9", confToken);
            entity["IPAddress"] = "10.0.0.9";
            entity["FailedAttempts"] = 1;

            var ret = new ProcessManager("sysInsertIPLockout", confToken).run(entity);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The insert wrote the FailedAttempts value of 1 that was set above.
            Assert.AreEqual(1, Column("FailedAttempts", "10.0.0.9"));
            Assert.IsNull(MyCache.GetItem("sysobjectview"));
        }

        [TestMethod]
        public void UpdateIPLockoutStoresTheLockout()
        {
            var confToken = Session.LogIn("admin");
            var entity = Lockout("10.0.0.1", confToken);
            entity["FailedAttempts"] = 5;
            entity["LockedUntil"] = new DateTime(2030, 1, 1, 10, 0, 0);

            var ret = new ProcessManager("sysUpdateIPLockout", confToken).run(entity);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual(new DateTime(2030, 1, 1, 10, 0, 0), Column("LockedUntil", "10.0.0.1"));
        }

        [TestMethod]
        public void DeleteIPLockoutReleasesTheAddress()
        {
            var confToken = Session.LogIn("admin");

            var ret = new ProcessManager("sysDeleteIPLockout", confToken).run(Lockout("10.0.0.2", confToken));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // After the delete no row matches the address, and the test expects the column read to
            // give null.
            Assert.IsNull(Column("IPAddress", "10.0.0.2"));
        }

        [TestMethod]
        public void AUserWithoutRightsIsRefusedBeforeAnyWrite()
        {
            var confToken = Session.LogIn("user");
            // Each process is paired with the security message it must raise for the "user" role,
            // and all three run against the same row.
            foreach (var (process, message) in new[] { ("sysInsertIPLockout", TextTemplates.MM_SECURITY_INSERTERROR), ("sysUpdateIPLockout", TextTemplates.MM_SECURITY_UPDATEERROR), ("sysDeleteIPLockout", TextTemplates.MM_SECURITY_DELETEERROR) })
            {
                var entity = Lockout("10.0.0.3", confToken);
                entity["FailedAttempts"] = 9;

                var ret = new ProcessManager(process, confToken).run(entity);

                Assert.IsFalse(ret.Success, process);
                Assert.AreEqual(message, ret.LastException.Message);
                Assert.AreEqual(LocalizedException.SeverityTypes.Medium, ((LocalizedException)ret.LastException).Severity);
            }
            // The row still holds 2 rather than the 9 that every attempt set, so none of the
            // refused processes wrote anything.
            Assert.AreEqual(2, Column("FailedAttempts", "10.0.0.3"));
        }

        [TestMethod]
        public void AFailedWriteGivesTheDatabaseErrorAndKeepsTheCache()
        {
            var confToken = Session.LogIn("admin");
            MyCache.AddItem("sysobjectview", "views", -1);
            var entity = Lockout("10.0.0.4", confToken);
            // Setting the key to the address of another existing row makes the update collide with
            // that row, which the database reports as a duplicate key.
            entity["IPAddress"] = "10.0.0.3";

            var ret = new ProcessManager("sysUpdateIPLockout", confToken).run(entity);

            Assert.IsFalse(ret.Success);
            StringAssert.Contains(ret.LastException.Message, "duplicate key");
            // The entry seeded above survives, so a failed write leaves the cache as it was.
            Assert.AreEqual("views", MyCache.GetItem("sysobjectview"));
        }
    }
}
