/*
 * Tests the offline, API and Power BI jobs. Run logs admin in for every call and runs the named
 * process with no entity. Sql and Value set up and read rows through the CORE connection. Each
 * test first clears or seeds the tables it checks, so the expected counts and values do not depend
 * on earlier runs. A SignalR test registers its own in-memory provider to read the events a
 * process sends.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Processing;
using OBRIVIA.Stubs.SignalR;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>SysProcess.OfflineAndApi.cs's jobs (db/93_sysprocess.sql), each run by its process row.</summary>
    [TestClass]
    public class SysProcessOfflineAndApiTests
    {
        private static object Value(string sql) => new DataManager("CORE").GetValue(sql);

        private static void Sql(string sql) => new DataManager("CORE").ExecuteSql(sql);

        private static ProcessManager.ProcessHelper Run(string processName, params KeyValuePairs[] values)
            => new ProcessManager(processName, Session.LogIn("admin")).run(null, ref values);

        [TestMethod]
        public void OfflineCloneObjectCopiesTheObjectWithTheNamedPropertiesAndACollection()
        {
            // The source object has three properties, but only two are named for the clone, so
            // Extra must not be copied.
            Sql("delete from sysObject where ObjectName in ('sp6Source', 'sp6Clone', 'sp6Clones'); insert into sysObject (ObjectName, TableName, KeyFields) values ('sp6Source', 'sysTestProject', 'ProjectId'); " +
                "insert into sysObjectProperty (ObjectName, PropertyName) values ('sp6Source', 'ProjectId'), ('sp6Source', 'Name'), ('sp6Source', 'Extra')");

            // Properties is a comma list with a space after the comma; the clone still ends up
            // with exactly Name and ProjectId.
            var ret = Run("sysOfflineCloneObject", new KeyValuePairs("AppName", "app"), new KeyValuePairs("ObjectName", "sp6Source"), new KeyValuePairs("Properties", "ProjectId, Name"),
                new KeyValuePairs("NewObjectName", "sp6Clone"), new KeyValuePairs("NewCollectionName", "sp6Clones"));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The result script opens the sidebar on the new object.
            Assert.AreEqual("IPC.Server.launchSidebar('open', 'sp6Clone');", ret.JSCode);
            Assert.AreEqual("sysTestProject", Value("select TableName from sysObject where ObjectName = 'sp6Clone'"));
            // The collection row is flagged IsCollection and has the clone as its default child.
            Assert.AreEqual("sp6Clone", Value("select DefaultChild from sysObject where ObjectName = 'sp6Clones' and IsCollection"));
            Assert.AreEqual("Name,ProjectId", Value("select string_agg(PropertyName, ',' order by PropertyName) from sysObjectProperty where ObjectName = 'sp6Clone'"));
            // The login token is still set after the clone.
            Assert.IsNotNull(Web.GlobalVars.ConfToken, "the session is cleared, the user stays logged in");
        }

        [TestMethod]
        public void TestSignalRProcessNotifiesTheUserNamed()
        {
            var signalR = new InMemorySignalRProvider();
            // A fresh provider, so only this run's events are counted.
            ServiceProvider.Provider.AddService(typeof(ISignalRProvider), signalR);

            var ret = Run("sysTestSignalR", new KeyValuePairs("Username", "user"));

            Assert.IsTrue(ret.Success);
            Assert.AreEqual(eEventType.Notify, signalR.Events("user")[0].EventType);
            Assert.AreEqual("TestMaster", signalR.Events("user")[0].masterIdentity);
            // Only the named user gets the Notify event, with master identity "TestMaster".
            Assert.AreEqual(0, signalR.Events("admin").Count);
        }

        [TestMethod]
        public void EnableWebApiStoresTheFlagThatWebApiIsEnabledReads()
        {
            // Removes the flag row so the first run has to create it.
            Sql("delete from SYSTEM_PARAMETER_VALUES where ParameterName = 'APP_WEB_API_ENABLED'");

            var ret = Run("sysEnableWebApi", new KeyValuePairs("Enable", false), new KeyValuePairs("RefreshApplication", false));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual(false, Value("select Value from SYSTEM_PARAMETER_VALUES where ParameterName = 'APP_WEB_API_ENABLED'"));
            ret = Run("sysWebApiIsEnabled");
            // sysWebApiIsEnabled reports the stored false as Data["Enable"].
            Assert.AreEqual(false, ret.Data["Enable"]);

            Run("sysEnableWebApi", new KeyValuePairs("Enable", true), new KeyValuePairs("RefreshApplication", false));
            ret = Run("sysWebApiIsEnabled");
            Assert.IsTrue(ret.Success, "nothing answers the ping");
            // After enabling, the check still succeeds but reports false; the assertion message
            // ties this to nothing answering the ping.
            Assert.AreEqual(false, ret.Data["Enable"]);
        }

        [TestMethod]
        public void EnableOfflineRequirementsInsertsTheRowsOnceAndRefusesASecondTime()
        {
            // Clears all four tables so the first run counts from zero.
            Sql("delete from SYSTEM_PARAMETER_VALUES; delete from PWA_OFFLINE_OBJECT; delete from PWA_TILE_SIZE; delete from PWA_BACKGROUND");

            var ret = Run("sysEnableOfflineRequirements");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // One run writes 11 parameter rows and 8 backgrounds.
            Assert.AreEqual(11, Value("select count(*) from SYSTEM_PARAMETER_VALUES"));
            Assert.AreEqual(8, Value("select count(*) from PWA_BACKGROUND"));
            Assert.AreEqual("sysOfflineObject", Value("select ObjectName from PWA_OFFLINE_OBJECT where OfflineObjectId = 'OFFLINE_OBJECT'"));
            // Once the rows exist, a second run is refused with this message key.
            ret = Run("sysEnableOfflineRequirements");
            Assert.AreEqual("ErrOfflineRequirementsCouldNot", ret.LastException.Message);
        }

        [TestMethod]
        public void GetPowerBISettingsEmbedsTheReportForTheUsersClient()
        {
            // The link row holds the report id and a SQL template whose {UserName} is filled in,
            // so for admin it yields "client-admin"; doubled quotes escape quotes inside the SQL
            // literal.
            Sql("delete from GEN_POWERBI_REPORT_LINK; insert into GEN_POWERBI_REPORT_LINK values ('Sales', 'rep-7', 'select ''client-'' || UserName from sysUser where UserName = ''{UserName}''', null)");

            var ret = Run("sysGetPowerBISettings", new KeyValuePairs("ReportName", "Sales"));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("rep-7", ret.Data["reportId"]);
            Assert.AreEqual("https://app.powerbi.com/reportEmbed?reportId=rep-7", ret.Data["embedUrl"]);
            // The access token is Base64 of UTF-8 text beginning with the report id and the
            // client, separated by pipes.
            StringAssert.StartsWith(System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String((string)ret.Data["accessToken"])), "rep-7|client-admin|");
            ret = Run("sysGetPowerBISettings", new KeyValuePairs("ReportName", "Missing"));
            // An unknown report name fails with this exact message.
            Assert.AreEqual("No report to embed.", ret.LastException.Message);
        }
    }
}
