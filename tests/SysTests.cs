/*
 * Tests the Sys administration calls directly, without processes: skin variables, global search
 * settings, object relations and views, and the API definition. ApiRequest stands in for the
 * current request at a fixed local URL and is registered before GetApiGenericDefinition runs.
 * Hidden runs a job and returns the message of whatever it throws, failing the test if the job
 * completes, so several tests can compare the messages that name hidden strings. Skin reads a
 * testSkin variable straight from the ConfConnectionString database, so it shows what has been
 * saved, not what is cached.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Filtering;
using OBRIVIA.Objects.Settings;
using OBRIVIA.UI;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    /// <summary>OBRIVIA.UI's administration API: Sys (skins, global search, objects' relations and views) and the REST API's definition (WA_ApiDefinition).</summary>
    [TestClass]
    public class SysTests
    {
        /// <summary>
        /// Fixed values for the current request; lCheckValue always throws
        /// UnauthorizedAccessException carrying the path it was given.
        /// </summary>
        private class ApiRequest : ICurrent
        {
            public string MapPath(string path) => path;
            public string BaseUrl => "http://127.0.0.1/app/";
            public string FullUrl => "http://127.0.0.1/app/api/WA_ApiDefinition/GetApiGenericDefinition";
            public string AbsoluteUri => FullUrl;
            public string UserIp => "127.0.0.1";
            public string UserBrowser => "tests";
            public bool IsMockContext => true;
            public object LGetValue(string key) => null;
            public string LGetCurrentProduct() => "CRM";
            public void lCheckValue(string path) => throw new UnauthorizedAccessException(path);
        }

        /// <summary>
        /// Returns null when testSkin has no variable of that name, which the Missing check relies
        /// on.
        /// </summary>
        private static object Skin(string variable) => new DataManager("ConfConnectionString").GetValue("select VarValue from sysSkinVariable where SkinId = 'testSkin' and VarName = '" + variable + "'");

        /// <summary>The message of the job's error: a hidden accessor's own, or the error that carries it.</summary>
        private static string Hidden(Action job)
        {
            try
            {
                job();
            }
            catch (Exception e)
            {
                return e.Message;
            }
            Assert.Fail("the job ran through");
            // Never reached, because Assert.Fail throws, but the method still needs a return on
            // every path.
            return null;
        }

        [TestMethod]
        public void TheApiDefinitionStopsAtItsHiddenLogTag()
        {
            Session.LogIn("admin");
            // Registered so the API definition sees an API request at the FullUrl above.
            ServiceProvider.Provider.AddService(typeof(ICurrent), new ApiRequest());

            Assert.AreEqual("hidden string oc.kZ is not part of the project", Hidden(() => WA_ApiDefinition.GetApiGenericDefinition()));
        }

        [TestMethod]
        public void ADesignerChangesTheSkinsVariablesAndSavesThem()
        {
            Session.LogIn("admin");

            // Missing is not one of testSkin's variables, and the call still returns true.
            Assert.IsTrue(Sys.SetSkinCacheVars(new[] { new KeyValuePairs("PrimaryColor", "#f00"), new KeyValuePairs("Missing", "x") }));
            Assert.AreEqual("#00f", Skin("PrimaryColor"), "kept in memory until saved");
            // Saving writes the in-memory values of testSkin to the database.
            Assert.IsTrue(Sys.SaveSkinCacheVars("testSkin"));

            Assert.AreEqual("#f00", Skin("PrimaryColor"));
            Assert.IsNull(Skin("Missing"), "a variable the skin lacks is not made");
        }

        [TestMethod]
        public void ResettingTheCachesReadsTheSkinsAgain()
        {
            Session.LogIn("admin");
            // Changes only the cached value; the database still holds 14px.
            GlobalVars.Skins["testSkin"].Variables["FontSize"].VarValue = "20px";

            Assert.IsTrue(Sys.ResetSkinCacheVars());

            Assert.AreEqual("14px", GlobalVars.Skins["testSkin"].Variables["FontSize"].VarValue);
        }

        [TestMethod]
        public void AUserWhoIsNoDesignerStopsAtTheHiddenTextOfTheErrorLog()
        {
            // user is not a designer, so the call stops before any skin variable changes.
            Session.LogIn("user");

            Assert.AreEqual("hidden string oc.ar is not part of the project", Hidden(() => Sys.SetSkinCacheVars(new[] { new KeyValuePairs("PrimaryColor", "#0f0") })));
        }

        [TestMethod]
        public void TheGlobalSearchCountsTheObjectsRowsThatHoldTheText()
        {
            Session.LogIn("admin");

            // Searches sysTestItem for pie without EnableCount; the results are keyed by search
            // id.
            var found = (SearchCriteria)Sys.SearchObjects("pie", false, "sysTestItem")["testFindPies"];

            Assert.AreEqual(3, found.Count);
            Assert.AreEqual(0, ((SearchCriteria)Sys.SearchObjects("pie", true, "sysTestItem")["testFindPies"]).Count, "EnableCount sets each count to 0, as the code does");
        }

        [TestMethod]
        public void AUsersSearchSettingsKeepTheirOrderAndChecks()
        {
            // empleado's search settings are saved per user, apart from the other logins.
            Session.LogIn("empleado");

            // Order values 1 and 2 put testFindUsers first, and then testFindPies is unchecked.
            Assert.IsTrue(Sys.SaveUserSearchSettingsOrder(new[] { new KeyValuePairs("testFindUsers", 1), new KeyValuePairs("testFindPies", 2) }));
            Assert.IsTrue(Sys.SaveUserSearchSettingsCheck("testFindPies", false));

            var settings = Sys.GetUserSearchSettings().Values.Cast<SearchCriteria>().ToList();
            CollectionAssert.AreEqual(new[] { "testFindUsers", "testFindPies" }, settings.Select(s => s.SearchId).ToList());
            CollectionAssert.AreEqual(new[] { true, false }, settings.Select(s => s.Checked).ToList());
        }

        [TestMethod]
        public void AnObjectsRelationsAndViewsAreReadFromItsSettings()
        {
            Session.LogIn("admin");

            Assert.IsTrue(Sys.AreParents("sysTestProject", "sysTestTask"));
            Assert.IsFalse(Sys.AreParents("sysTestTask", "sysTestProject"));
            // The relation gives the joined properties in the form parent=child.
            Assert.AreEqual("ProjectId=ProjectId", Sys.getRelatedObjetsAndProps("sysTestProject").RelatedObjects["sysTestTask"].Relation);
            Assert.AreEqual("doubled", ((ObjectDataViewSettings)Sys.GetView("sysTestItem", "doubled")).Name);
            // GetView returns false, not null, when no view matches the name.
            Assert.AreEqual(false, Sys.GetView("sysTestItem", ""), "no default view");
        }

        [TestMethod]
        public void TheDesignersOtherJobsStopAtTheirHiddenStrings()
        {
            Session.LogIn("admin");
            // Each entry pairs the expected suffix of a hidden string with the call that should
            // stop at it; ac appears twice, for two different calls.
            var stops = new List<KeyValuePair<string, Action>>
            {
                new KeyValuePair<string, Action>("ar", () => Sys.CreateObject(new[] { new KeyValuePairs("Table", "T1") })),
                new KeyValuePair<string, Action>("ac", () => Sys.GetDBSchema()),
                new KeyValuePair<string, Action>("ac", () => Sys.GetSubqueriesColumns("[{\"Name\": \"q\", \"TableAlias\": \"t\", \"Query\": \"select 1 as a\", \"Columns\": []}]", "DataConnectionString")),
                new KeyValuePair<string, Action>("Bs", () => Sys.testView("sysTestItem", "select ItemId from sysTestItem")),
                new KeyValuePair<string, Action>("be", () => Sys.getSqlFromProps("sysTestItem", new Sys.FilterSaveHelper[0])),
                new KeyValuePair<string, Action>("bM", () => Sys.GetPendingReviewChanges("1.0")),
                new KeyValuePair<string, Action>("bm", () => Sys.IsConnectionAlive()),
                new KeyValuePair<string, Action>("v", () => Sys.IsObserverModule("1", "m", "sysTestItem", "ItemId = -2"))
            };

            foreach (var stop in stops)
            {
                // Every call must throw, and its message must name that call's own suffix.
                Assert.AreEqual("hidden string oc." + stop.Key + " is not part of the project", Hidden(stop.Value));
            }
        }
    }
}
