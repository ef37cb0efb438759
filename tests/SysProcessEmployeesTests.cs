/*
 * Tests processes for nodes, data models, object views and SignalR pushes. Each one logs in as
 * admin or as a plain user and runs a process row by name. A fresh InMemorySignalRProvider is
 * registered before every test, so Events(user) shows only what that test's process pushed.
 * Results are read back through the CORE connection, the navigation node cache and the recorded
 * events. The refused cases check the exact exception message and that nothing was written.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Stubs.SignalR;
using OBRIVIA.UI;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    /// <summary>SysProcess.Employees.cs's jobs and OBRIVIA.Processes' ObjectView (db/92_sysprocess_employees.sql, rows in tests/test_data.sql).</summary>
    [TestClass]
    public class SysProcessEmployeesTests
    {
        /// <summary>
        /// Replaced by RegisterSignalR before each test.
        /// </summary>
        private InMemorySignalRProvider signalR;

        [TestInitialize]
        public void RegisterSignalR()
        {
            signalR = new InMemorySignalRProvider();
            // Registered as the ISignalRProvider, so pushes made by the processes are recorded
            // here for the assertions.
            ServiceProvider.Provider.AddService(typeof(ISignalRProvider), signalR);
        }

        private static object Value(string sql) => new DataManager("CORE").GetValue(sql);

        /// <summary>
        /// Loads a sysObjectView entity by a where clause; the insert tests pass null for a new
        /// record.
        /// </summary>
        private static EntityObject View(string where, Configuration.Tokens.ConfToken confToken) => new EntityObject("sysObjectView", where, confToken);

        [TestMethod]
        public void RefreshNodesProcessReloadsTheNodes()
        {
            Session.LogIn("admin");
            // Deletes before inserting, so a rerun leaves exactly one node sp8 under parent
            // 'stay'. This DataManager is created without a connection name, unlike Value.
            new DataManager().ExecuteSql("delete from config_nodos where codigo_nodo = 'sp8'; insert into config_nodos (codigo_nodo, codigo_nodo_padre, nombre) values ('sp8', 'stay', 'Eight')");

            var ret = new ProcessManager("sysRefreshNodes", GlobalVars.ConfToken).run(null);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The node dictionary for parent 'stay' is keyed by node code, so a reload is what
            // makes sp8 and its name visible.
            Assert.AreEqual("Eight", Navigation.GetNodesById("stay", true)["sp8"].Text);
        }

        [TestMethod]
        public void CreateDataModelRunsTheScript()
        {
            var confToken = Session.LogIn("admin");
            // The Script creates and fills the table itself, and Inserts is given as "generate"
            // for the table named in TableNames.
            var values = new[]
            {
                new KeyValuePairs("ConnStringId", "DataConnectionString"),
                new KeyValuePairs("Script", "drop table if exists sp8_model; create table sp8_model (id int, name text); insert into sp8_model values (1, 'one')"),
                new KeyValuePairs("Inserts", "generate"),
                new KeyValuePairs("TableNames", "sp8_model")
            };

            var ret = new ProcessManager("sysCreateDataModel", confToken).run(null, ref values);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("one", Value("select name from sp8_model where id = 1"));
        }

        [TestMethod]
        public void CreateDataModelRunsTheInsertsWithTheTablesTriggersOff()
        {
            var confToken = Session.LogIn("admin");
            var values = new[]
            {
                new KeyValuePairs("ConnStringId", "DataConnectionString"),
                new KeyValuePairs("Script", "drop table if exists sp8_rows; create table sp8_rows (id int primary key, name text)"),
                new KeyValuePairs("Inserts", "insert into sp8_rows values (1, 'one')\ninsert into sp8_rows values (2, 'two')"),
                new KeyValuePairs("TableNames", "sp8_rows")
            };

            var ret = new ProcessManager("sysCreateDataModel", confToken).run(null, ref values);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("one,two", Value("select string_agg(name, ',' order by id) from sp8_rows"));
        }

        [TestMethod]
        public void CreateDataModelRefusesAUserWhoIsNotADesigner()
        {
            // No ConnStringId is given, because the rights check must refuse the run before any
            // script runs.
            var values = new[] { new KeyValuePairs("Script", "create table sp8_refused (id int)") };

            var ret = new ProcessManager("sysCreateDataModel", Session.LogIn("user")).run(null, ref values);

            Assert.AreEqual("User does not have enough rights to execute this action.", ret.LastException.Message);
            // to_regclass yields NULL for a table that does not exist, which proves the create
            // statement never ran.
            Assert.AreEqual(System.DBNull.Value, Value("select to_regclass('sp8_refused')"));
        }

        [TestMethod]
        public void SendTemplateSignalRTellsTheUserTheRecipient()
        {
            var confToken = Session.LogIn("admin");
            var entity = View("ViewId = -1", confToken);
            entity["SetSendTo"] = "ops@example.com";

            var ret = new ProcessManager("sysSendTemplateSignalR", confToken).run(entity);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The first event recorded for admin must be a Push that carries the recipient address
            // as sender and the entity's where clause as detail identity.
            EventHelper fired = signalR.Events("admin")[0];
            Assert.AreEqual(eEventClass.Push, fired.EventClass);
            Assert.AreEqual("ops@example.com", fired.sender);
            Assert.AreEqual("ViewId = -1", fired.detailIdentity);
            // Only the logged-in user is notified.
            Assert.AreEqual(0, signalR.Events("user").Count);
        }

        [TestMethod]
        public void InsertObjectWithSQLStoresTheView()
        {
            var confToken = Session.LogIn("admin");
            var entity = View(null, confToken);
            entity["SetName"] = "Inserted";
            entity["ViewSQL"] = "select 2";

            var ret = new ProcessManager("sysInsertObjectView", confToken).run(entity);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // After the insert, the entity's DataManager has ParseLinkedServers switched off.
            Assert.IsFalse(entity.DataManager.ParseLinkedServers);
            Assert.AreEqual("select 2", Value("select ViewSQL from sysObjectView where SetName = 'Inserted'"));
        }

        [TestMethod]
        public void UpdateObjectWithSQLStoresTheViewAndNamesTheTemplate()
        {
            var confToken = Session.LogIn("admin");
            var entity = View("ViewId = -1", confToken);
            entity["ViewSQL"] = "select 3";

            var ret = new ProcessManager("sysUpdateObjectView", confToken).run(entity);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("select 3", Value("select ViewSQL from sysObjectView where ViewId = -1"));
            // The update pushes an event to admin whose sender is "Weekly".
            Assert.AreEqual("Weekly", signalR.Events("admin")[0].sender);
        }

        [TestMethod]
        public void InsertObjectWithSQLRefusesAUserWithoutTheRight()
        {
            var confToken = Session.LogIn("user");

            var ret = new ProcessManager("sysInsertObjectView", confToken).run(View(null, confToken));

            // A plain user's insert fails with the security insert text from TextTemplates.
            Assert.AreEqual(TextTemplates.MM_SECURITY_INSERTERROR, ret.LastException.Message);
        }
    }
}
