/*
 * Runs the Offline_ processes through UI.Process.ExecProcessChain with arguments given as
 * name/value pairs. It checks what they return in Data, what they write to the app database and
 * what the PushStandIn listener received. One PushStandIn serves the whole class, and the IPush
 * registered in ServiceProvider is built from the PushServiceUrl setting, so pushes reach the
 * listener only if that setting points at its address. Tests that change the AppIdHash setting or
 * add a sysUser row undo the change in a finally block, so a failing assertion does not leave it
 * behind for later tests.
 */
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Newtonsoft.Json.Linq;
using OBRIVIA.Data;
using OBRIVIA.Interfaces.Push;
using OBRIVIA.Processing;
using OBRIVIA.PushService;
using OBRIVIA.Stubs.Push;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>
    /// Offline's processes (db/96_offline.sql) through Process.ExecProcessChain on the demo app of tests/test_data.sql,
    /// with the push service's stand-in at PushServiceUrl and the IPush the web start registers.
    /// </summary>
    [TestClass]
    public class OfflineTests
    {
        /// <summary>
        /// Shared by every test; its Pushes list records each push the service received.
        /// </summary>
        private static PushStandIn push;

        [ClassInitialize]
        public static void StartPushService(TestContext context)
        {
            push = new PushStandIn("http://127.0.0.1:5194/");
            // The IPush reads its URL from the PushServiceUrl setting, not from the listener
            // created above, so the two must agree.
            ServiceProvider.Provider.AddService(typeof(IPush), new AhoraPush(Config.AppSettings["PushServiceUrl"].Value));
        }

        [ClassCleanup]
        public static void StopPushService() => push.Dispose();

        /// <summary>
        /// Runs before each test, so a test that logs in as another user does not carry that login
        /// into the next one.
        /// </summary>
        [TestInitialize]
        public void LogIn()
        {
            Session.LogIn("admin");
            ServiceProvider.Provider.AddService(typeof(ICurrent), new AddonMarketTests.CrmCurrent());
        }

        private static ProcessManager.ProcessHelper Run(string job, string objectName, string where, params object[] namesAndValues)
        {
            // Even positions are names and odd positions are their values, so ("AppName",
            // "demo.app", "SyncType", null) gives the pairs AppName=demo.app and SyncType=null.
            // The count is Length / 2 in integer division, so a trailing name without a value is
            // dropped; for example, 5 elements give 2 pairs.
            var values = Enumerable.Range(0, namesAndValues.Length / 2).Select(i => new KeyValuePairs((string)namesAndValues[2 * i], namesAndValues[2 * i + 1])).ToArray();
            // The process name is the job with "Offline_" in front of it.
            return UI.Process.ExecProcessChain("Offline_" + job, objectName, where, values);
        }

        /// <summary>
        /// Queries the "DataConnectionString" database, where the assertions read the offline
        /// tables.
        /// </summary>
        private static DataTable Rows(string sql) => new DataManager("DataConnectionString").DataTable(sql);

        [TestMethod]
        public void GetAppConfigGivesTheAppsResourcesAndRefusesAnInactiveApp()
        {
            // SyncType is passed with a null value rather than left out.
            var ret = Run("GetAppConfig", null, null, "AppName", "demo.app", "SyncType", null);
            // "off.app" is the inactive app, so the same process must fail for it.
            var off = Run("GetAppConfig", null, null, "AppName", "off.app");

            Assert.IsTrue(ret.Success, ret.LastException?.ToString());
            Assert.AreEqual("Visits,Orders", string.Join(",", ((List<BaseCollection>)ret.Data["Variables"]).Select(v => v["Value"])));
            // The first initialization file comes back inline, as a base64 data URI.
            StringAssert.StartsWith((string)((List<BaseCollection>)ret.Data["Initializations"])[0]["FileName"], "data:application/octet-stream;base64,");
            // Joining the two default values with "|" lets one assertion check both JsScripts and
            // JsScriptsBase.
            Assert.AreEqual("user=admin|base", ((List<BaseCollection>)ret.Data["JsScripts"])[0]["DefaultValue"] + "|" + ((List<BaseCollection>)ret.Data["JsScriptsBase"])[0]["DefaultValue"]);
            Assert.AreEqual("Demo", ((DataTable)ret.Data["Application"]).Rows[0]["Description"]);
            Assert.IsFalse(off.Success);
        }

        [TestMethod]
        public void SendTableKeepsThePageOfTheSyncAndRefusesRowsThatAreNotAnArray()
        {
            // Sends one row with a DocGuid as page 1 of sync "ofltest-send" from "device-a".
            var ret = Run("sysOfflineSendTable", null, null, "AppName", "demo.app", "JsonValue", "[{\"DocGuid\":\"g\"}]", "SyncId", "ofltest-send", "TableName", "oflDocuments",
                "UserName", "admin", "PageNumber", 1, "DeviceToken", "device-a");
            // JsonValue is an object rather than an array, so the process must refuse it.
            var wrong = Run("sysOfflineSendTable", null, null, "AppName", "demo.app", "JsonValue", "{}", "SyncId", "ofltest-send", "TableName", "visits", "UserName", "admin", "PageNumber", 1);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The join shows both that the packet was stored as type "Doc" and that the sync row
            // kept the device token.
            Assert.AreEqual("Doc device-a", Rows("select d.PacketType || ' ' || s.DeviceToken from ofapp_oflAppData d join ofapp_oflSync s on s.SyncId = d.SyncId where d.SyncId = 'ofltest-send'").Rows[0][0]);
            Assert.IsFalse(wrong.Success);
        }

        [TestMethod]
        public void SyncDataHandsTheSyncsPacketsToTheAppsProcessAndMarksItProcessed()
        {
            // File.Delete throws when the folder is missing but not when the file is, so the
            // folder is created first. Removing the file makes the later read see only this run's
            // write.
            Directory.CreateDirectory("/tmp/obrivia-offline");
            // Where "/" is the only path separator, the backslash is part of the file name, so
            // this is a single file inside /tmp/obrivia-offline.
            File.Delete("/tmp/obrivia-offline/visits\\ofltest-doc");
            var ret = Run("SyncData", "oflSync", "SyncId = 'ofltest-1'");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The sync's three packets for "visits" reached the app's process; they are listed
            // ordered by their client value.
            Assert.AreEqual("A,B,C", string.Join(",", Rows("select Row->>'client' from ofltestReceived where TableName = 'visits' order by 1").Rows.Cast<DataRow>().Select(r => r[0])));
            Assert.AreEqual(true, Rows("select ProcessedDate from ofapp_oflSync where SyncId = 'ofltest-1'").Rows[0][0]);
            Assert.AreEqual("hola", File.ReadAllText("/tmp/obrivia-offline/visits\\ofltest-doc"), "written by a path of Windows' separator");
            // No document rows are left behind after the sync.
            Assert.AreEqual(0, Rows("select * from ofapp_oflDocuments").Rows.Count);
            Assert.IsNull(ret.WarningMessage);
        }

        [TestMethod]
        public void SyncDataCollectionProcessesEachSync()
        {
            // OnlyDocs is false, so the sync's data packets are handled along with its documents.
            var ret = Run("SyncDataCollection", "oflSyncs", "SyncId = 'ofltest-2'", "OnlyDocs", false);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("7", Rows("select Row->>'order' from ofltestReceived where TableName = 'orders'").Rows[0][0]);
        }

        [TestMethod]
        public void GetAPPDataSchemaDescribesTheAppsObjectsTablesAndViews()
        {
            var ret = Run("GetAPPDataSchema", "oflSync", "SyncId = 'ofltest-1'");

            Assert.IsTrue(ret.Success, ret.LastException?.ToString());
            // Single fails unless exactly one object schema comes back.
            var schema = ((List<Offline.MobileObjectSchema>)ret.Data["MobileEntitySchema"]).Single();
            // Name is the only primary property. The table lists FileName before Name, while the
            // view in the next check lists them the other way round.
            Assert.AreEqual("oflAppConfiguration oflAppConfiguration FileName:False,Name:True", $"{schema.ObjectName} {schema.Table.TableName} " + string.Join(",", schema.Table.Properties.Select(p => p.PropertyName + ":" + p.IsPrimary)));
            var view = schema.Views.Single();
            Assert.AreEqual("ofltestActiveApps Name:True,FileName:False", view.TableName + " " + string.Join(",", view.Properties.Select(p => p.PropertyName + ":" + p.IsPrimary)));
        }

        [TestMethod]
        public void SendAllPushMessagesSendsEachQueuedCopyAndKeepsTheServicesAnswerOrError()
        {
            var ret = Run("SendAllPushMessages", null, null);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // Only pushes titled "Visit" are compared. The third argument is shown only on failure
            // and lists each message's fcmId, with "-" for null.
            CollectionAssert.AreEqual(new[] { "device-a openVisit(1) obrivia-app", "device-b openVisit(1) obrivia-app" },
                push.Pushes.Where(p => p.Title == "Visit").Select(p => $"{p.Token} {p.JavaFunction} {p.PushToken}").ToArray(), string.Join("|", Rows("select coalesce(fcmId,'-') from oflPushMessage").Rows.Cast<DataRow>().Select(r => r[0])));
            // Ordered by messageId and then copyNumber, the first two copies hold numeric ids from
            // the service, and the third holds the error text for its empty device token.
            var sent = Rows("select fcmId from oflPushMessage order by messageId, copyNumber").Rows.Cast<DataRow>().Select(r => (string)r[0]).ToList();
            Assert.IsTrue(int.TryParse(sent[0], out _) && int.TryParse(sent[1], out _));
            Assert.AreEqual("An empty device token was not sent to.", sent[2]);
        }

        [TestMethod]
        public void SendPushMessageSendsItAndFailsWithoutTheApplicationsPushToken()
        {
            // The first send runs with the setting as configured, before AppIdHash is blanked.
            var ret = Run("SendPushMessage", null, null, "token", "device-z", "platform", "ios", "id", "9", "title", "Now", "text", "Hello", "jscode", "refresh()", "causesSync", false);
            var saved = Config.AppSettings["AppIdHash"];
            // AppIdHash is emptied only for the second send, and restored in finally even if the
            // assertion throws.
            Config.AppSettings["AppIdHash"] = new System.Configuration.KeyValueConfigurationElement("AppIdHash", "");
            try
            {
                Assert.IsFalse(Run("SendPushMessage", null, null, "token", "device-y", "platform", "ios", "id", "10", "title", "Now", "text", "Hello", "jscode", "refresh()").Success);
            }
            finally
            {
                Config.AppSettings["AppIdHash"] = saved;
            }

            Assert.IsTrue(ret.Success, ret.LastException?.ToString());
            Assert.AreEqual("Hello", push.Pushes.Single(p => p.Token == "device-z").Message);
            // The refused send pushed nothing for "device-y".
            Assert.IsFalse(push.Pushes.Any(p => p.Token == "device-y"));
        }

        [TestMethod]
        public void GetAPPFileResourceGivesTheFileAsBase64AndRefusesAPathOutOfTheFolder()
        {
            var confToken = Web.GlobalVars.ConfToken;
            // The file is written under the download folder that the token maps, where the process
            // finds demo.app's resource.
            Directory.CreateDirectory(confToken.MapPath("download"));
            File.WriteAllText(confToken.MapPath("download/contactos.csv"), "Nombre;Email");

            var ret = Run("GetAPPFileResource", "oflAppConfiguration", "Name = 'demo.app'");
            // Pointing off.app's FileName at "../" aims it outside the download folder, which the
            // next call must refuse.
            new DataManager("DataConnectionString").ExecuteSql("update oflAppConfiguration set FileName = '../secret.txt' where Name = 'off.app'");
            var outside = Run("GetAPPFileResource", "oflAppConfiguration", "Name = 'off.app'");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("application/octet-stream Nombre;Email", ret.Data["content"] + " " + System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String((string)ret.Data["base64"])));
            Assert.AreEqual("Invalid file name: ../secret.txt", outside.LastException.Message);
        }

        [TestMethod]
        public void SetRecognitionImageKeepsTheUsersImage()
        {
            // The name contains a space, and ImageClassId is empty.
            var ret = Run("SetRecognitionImage", null, null, "ObjectName", "DSYS_USERS", "ObjectId", "1", "Name", "admin face.png",
                "Base64", "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg==", "ImageClassId", "");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // StartsWith is used because a number may be appended, and the space of the given name
            // becomes "_".
            StringAssert.StartsWith((string)Rows("select IMG_Name from DSYS_IMAGES where DSYS_OBJECTS = 'DSYS_USERS' and ID_OBJECT = '1'").Rows[0][0], "admin_face", "a name already taken on disk gets a number");
        }

        [TestMethod]
        public void SendLocationDataKeepsTheApplicationUsersLocationsOnly()
        {
            string locations = "[{\"longitude\":-3.7,\"latitude\":40.4,\"speed\":1,\"accuracy\":5,\"altitude\":650,\"Date\":\"2026-12-15T10:00:00Z\",\"activityType\":\"walking\",\"battery\":0.8},"
                + "{\"longitude\":-3.71,\"latitude\":40.41,\"speed\":0,\"accuracy\":8,\"altitude\":651,\"Date\":\"2026-12-15T10:05:00Z\",\"activityType\":\"still\",\"battery\":0.79}]";

            // Run while logged in as admin, this call is refused with
            // "UserNotAllowedOperation_Err".
            var refused = Run("SendLocationData", null, null, "Locations", locations, "UserId", "1");
            var users = new DataManager("ConfConnectionString");
            // Adds a temporary "application" user, which is removed in finally whatever the
            // outcome.
            users.ExecuteSql("insert into sysUser (UserName, Email, RoleId, RoleName) values ('application', 'app@localhost', 2, 'Users')");
            ProcessManager.ProcessHelper ret;
            try
            {
                // The login stays "application" until the next test's initialization logs in as
                // admin again.
                Session.LogIn("application");
                ret = Run("SendLocationData", null, null, "Locations", locations, "UserId", "1");
            }
            finally
            {
                users.ExecuteSql("delete from sysUser where UserName = 'application'");
            }

            Assert.AreEqual("UserNotAllowedOperation_Err", refused.LastException.Message);
            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // 40.4 is the smaller latitude and "walking" sorts after "still", so both values come
            // from the first point.
            Assert.AreEqual("40.4 walking", Rows("select min(Latitude)::text || ' ' || max(ActivityType) from oflLocation").Rows[0][0]);
        }

        [TestMethod]
        public void SendErrorDataStoresThePingAndLocationOnTheSync()
        {
            var ret = Run("SendErrorData", "oflSync", "SyncId = 'ofltest-2'", "Ping", "12 MB/s", "Location", "40.4,-3.7");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("12 MB/s 40.4,-3.7", Rows("select Ping || ' ' || Location from ofapp_oflSync where SyncId = 'ofltest-2'").Rows[0][0]);
        }

        [TestMethod]
        public void SetDefaultJSFunctionWritesTheAppUsersMessagesScriptOrDisablesItWithoutUser()
        {
            // Each sender carries the form values the process reads; only UserName differs between
            // the two.
            var sender = new ProcessManager.FormSender { FormValues = new BaseCollection { { "AppName", "demo.app" }, { "UserName", "ana" }, { "JSDefaultScript", "" } } };
            var noUser = new ProcessManager.FormSender { FormValues = new BaseCollection { { "AppName", "demo.app" }, { "UserName", "" }, { "JSDefaultScript", "" } } };

            var action = ((List<ProcessManager.FormAction>)Run("SetDefaultJSFunction", null, null, "aSender", sender).Data["Result"])[0];
            var disabled = ((List<ProcessManager.FormAction>)Run("SetDefaultJSFunction", null, null, "aSender", noUser).Data["Result"])[0];

            // The script built for user "ana" of "demo.app" uses the app prefix "demo" and the
            // user as "demo.ana".
            StringAssert.Contains((string)action.newValue, "demo.getMessages('demo', 'demo.ana','demo.ana');");
            Assert.IsTrue(action.newEnabled);
            // With an empty UserName, the action neither enables the field nor changes its value.
            Assert.IsFalse(disabled.newEnabled || disabled.changeValue);
        }

        [TestMethod]
        public void GetChatGPTSettingAppliesTheDefaultsAndRequestChatGPTKeepsTheConversation()
        {
            var setting = Run("sysOfflineGetChatGPTSetting", null, null, "SettingId", "sales", "Defaults", "{\"Model\": \"gpt-test\", \"Temperature\": 0.2}");
            // The serialized Config of the setting is what the request process then takes as Chat.
            string chat = Newtonsoft.Json.JsonConvert.SerializeObject(setting.Data["Config"]);

            var first = (JObject)Run("sysOfflineRequestChatGPT", null, null, "Chat", chat, "Messages", "Hola", "ConversationId", "c1", "ConversationType", "app").Data["Response"];
            // Both requests share ConversationId "c1", so the second continues the first. The test
            // expects 4 messages and a reply that ends with the last message sent.
            var second = (JObject)Run("sysOfflineRequestChatGPT", null, null, "Chat", chat, "Messages", "Adiós", "ConversationId", "c1", "ConversationType", "app").Data["Response"];

            Assert.AreEqual("gpt-test", (string)first["Model"]);
            StringAssert.EndsWith((string)second["Reply"], "Adiós");
            Assert.AreEqual(4, second["Messages"].Count());
            // An empty SettingId makes the setting process fail.
            Assert.IsFalse(Run("sysOfflineGetChatGPTSetting", null, null, "SettingId", "").Success);
        }
    }
}
