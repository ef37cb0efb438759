/*
 * Runs the maintenance-mode and screen-refresh jobs through ProcessManager and checks what they
 * broadcast. Before each test, a new InMemorySignalRProvider is registered as the ISignalRProvider
 * service, so events from one test never reach the next; tests read the events sent to a given
 * user name from it. MaintenanceDate reads the stored date back through the settings entity,
 * object name, filter and field that ProcessTexts supplies.
 */
using System;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Stubs.SignalR;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>SysProcess's jobs (db/60_sys.sql), with the SignalR stand-in registered as Application_Start does.</summary>
    [TestClass]
    public class SysProcessTests
    {
        /// <summary>
        /// Replaced in every TestInitialize, so it only ever holds the current test's events.
        /// </summary>
        private InMemorySignalRProvider signalR;

        [TestInitialize]
        public void RegisterSignalR()
        {
            signalR = new InMemorySignalRProvider();
            // Registered before each run, so the process resolves this instance when it
            // broadcasts.
            ServiceProvider.Provider.AddService(typeof(ISignalRProvider), signalR);
        }

        private static object MaintenanceDate(Configuration.Tokens.ConfToken confToken)
            => new EntityObject(ProcessTexts.SettingsObjectName(), ProcessTexts.SettingsFilter(), confToken)[ProcessTexts.MaintenanceDateField()];

        [TestMethod]
        public void ToggleMaintenanceModeStoresTheShiftedDateTellsEveryoneAndClears()
        {
            var confToken = Session.LogIn("admin");
            // currentClientTime is built from UtcNow so the offset between client and UTC is
            // known; the maintenance date is given in client time.
            var values = new[] { new KeyValuePairs("MaintenanceDate", new DateTime(2030, 1, 1, 18, 0, 0)), new KeyValuePairs("currentClientTime", DateTime.UtcNow.AddHours(2.5)) };

            var ret = new ProcessManager("sysToggleMaintenanceMode", confToken).run(null, ref values);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("2030-01-01T16:00:00", MaintenanceDate(confToken), "client 2.5 h ahead of UTC: shifted by 2 whole hours toward UTC");
            Assert.AreEqual("obrivia.maintenance.setDate('2030-01-01T16:00:00');", ret.JSCode);
            // Events are listed per user name: masterIdentity names the event and detailIdentity
            // carries the stored date.
            EventHelper fired = signalR.Events("user")[0];
            Assert.AreEqual("MaintenanceMode", fired.masterIdentity);
            Assert.AreEqual("2030-01-01T16:00:00", fired.detailIdentity);

            // A second run without values clears the date, so the job toggles between setting and
            // clearing.
            ret = new ProcessManager("sysToggleMaintenanceMode", confToken).run(null);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual(DBNull.Value, MaintenanceDate(confToken));
            Assert.AreEqual("obrivia.maintenance.setDate(null);", ret.JSCode);
            // admin's second event is the clear, whose date is null.
            Assert.IsNull(signalR.Events("admin")[1].detailIdentity);
        }

        [TestMethod]
        public void RefreshScreenToOneUserReachesOnlyThatUser()
        {
            // UserName limits the refresh to that one user.
            var values = new[] { new KeyValuePairs("UserName", "user") };

            var ret = new ProcessManager("sysRefreshScreen", Session.LogIn("admin")).run(null, ref values);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("RefreshScreen", signalR.Events("user")[0].masterIdentity);
            Assert.AreEqual(0, signalR.Events("admin").Count);
        }

        [TestMethod]
        public void AMaintenanceDateWithoutTheClientTimeFails()
        {
            // The client time is left out here, so the job fails and nothing is broadcast.
            var values = new[] { new KeyValuePairs("MaintenanceDate", new DateTime(2030, 1, 1)) };

            var ret = new ProcessManager("sysToggleMaintenanceMode", Session.LogIn("admin")).run(null, ref values);

            Assert.IsFalse(ret.Success);
            Assert.AreEqual(0, signalR.Events("admin").Count, "no one is told");
        }
    }
}
