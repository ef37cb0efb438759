/*
 * Runs the add-on install and uninstall processes, sysInstallAddon and sysUninstallAddon, on zip
 * packages built in memory by Package. LocalPackage writes a package under App_Data/Addons and
 * returns its relative path, which Install hands to sysInstallAddon as the nuget value under an
 * admin session. The tests then check the deployed script under App/Agents/<id>, the rows in
 * Modules, sysTestAddonSetup and Addon_Log of the obrivia connection, and tables on connCustom.
 * These tests share the app folder and databases, and each uses its own add-on id so their files
 * and rows stay apart.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Stubs.Market;
using OBRIVIA.UI;
using File = System.IO.File;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>Addons (db/95_services.sql): packages made here, from the add-on market stand-in (module testMarket) or a local file.</summary>
    [TestClass]
    public class AddonsTests
    {
        [TestInitialize]
        public void RegisterCurrent() => ServiceProvider.Provider.AddService(typeof(ICurrent), new AddonMarketTests.CrmCurrent());

        /// <summary>
        /// Files are resolved against the base directory of the test domain, which is where the
        /// installs are expected to deploy them.
        /// </summary>
        private static string AppPath(string path) => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path);

        /// <summary>An add-on package: its nuspec, Config/Addon.json (a script resource, a post-process) and the script under Data/;
        /// with a post-deployment script, also a .dacpac that carries it, of scope application on the tenant connCustom.</summary>
        internal static byte[] Package(string id, string version, string script, string versionMins = "\"ObriviaVersionMin\": \"1.0\", \"ProductVersionMin\": \"1.0\"", string postDeploy = null)
        {
            // This JSON fragment starts with a comma so it joins the Resources array after the
            // script resource, and it is empty without a postDeploy script.
            string dacpac = postDeploy == null ? "" : ", {\"Path\": \"Data/db.dacpac\", \"Scope\": \"application\", \"TargetConnectionString\": \"connCustom\", \"UninstallPrefix\": \"" + id + "_\"}";
            var stream = new MemoryStream();
            // leaveOpen is true so the MemoryStream survives disposal of the archive; the central
            // directory is only written on Dispose, which is why ToArray comes after the using
            // block.
            using (var zip = new ZipArchive(stream, ZipArchiveMode.Create, true))
            {
                // StreamWriter with Encoding.UTF8 writes a byte order mark at the start of each
                // entry; File.ReadAllText drops it again when the tests read a deployed script.
                void Add(string name, string text)
                {
                    using (var writer = new StreamWriter(zip.CreateEntry(name).Open(), Encoding.UTF8))
                    {
                        writer.Write(text);
                    }
                }
                Add(id + ".nuspec", $"<?xml version=\"1.0\"?><package><metadata><id>{id}</id><version>{version}</version><authors>tests</authors><description>{id}</description></metadata></package>");
                // versionMins is spliced in as raw JSON members, so a test can replace both
                // minimums with one bound, such as "ProductVersionMax": "0.9"; the post-process
                // greeting is id and version, for example testAddon 1.0.0, which the first test
                // reads back.
                Add("Config/Addon.json", "{\"Name\": \"" + id + "\", \"Type\": \"agent\", " + versionMins + ", " +
                    "\"Resources\": [{\"Path\": \"Data/scripts/hello.js\", \"Scope\": \"code\"}" + dacpac + "], " +
                    "\"PostProcess\": [{\"Order\": 1, \"ProcessName\": \"testAddonSetup\", \"Params\": {\"Greeting\": \"" + id + " " + version + "\"}}]}");
                Add("Data/scripts/hello.js", script);
                if (postDeploy != null)
                {
                    // The .dacpac is itself a zip nested as an entry, holding postdeploy.sql; the
                    // inner archive is disposed before the outer one so its data is complete in
                    // the entry.
                    using (var db = new ZipArchive(zip.CreateEntry("Data/db.dacpac").Open(), ZipArchiveMode.Create))
                    using (var writer = new StreamWriter(db.CreateEntry("postdeploy.sql").Open(), Encoding.UTF8))
                    {
                        writer.Write(postDeploy);
                    }
                }
            }
            return stream.ToArray();
        }

        /// <summary>
        /// run takes no entity and gets the values by ref; the ProcessHelper it returns exposes
        /// Success and LastException, which the tests read.
        /// </summary>
        private static ProcessManager.ProcessHelper Install(string nuget)
        {
            var values = new[] { new KeyValuePairs("nuget", nuget) };
            return new ProcessManager("sysInstallAddon", Session.LogIn("admin")).run(null, ref values);
        }

        private static string LocalPackage(string id, string version, string script, string versionMins = "\"ObriviaVersionMin\": \"1.0\", \"ProductVersionMin\": \"1.0\"", string postDeploy = null)
        {
            // Local packages are named id.version.nupkg, unlike the id-version.zip of a market
            // download.
            string path = "App_Data/Addons/" + id + "." + version + ".nupkg";
            Directory.CreateDirectory(Path.GetDirectoryName(AppPath(path)));
            File.WriteAllBytes(AppPath(path), Package(id, version, script, versionMins, postDeploy));
            return path;
        }

        [TestMethod]
        public void InstallAddonDeploysAMarketPackageRunsItsPostProcessAndRefusesTheSameVersionAgain()
        {
            Session.LogIn("admin");
            using (var market = new MarketStandIn("http://127.0.0.1:18095/"))
            {
                market.AddModule("testAddon", "Test addon", "1.0.0", new[] { "crm" }, Package("testAddon", "1.0.0", "hello('1.0');"));
                Assert.IsTrue(AddonMarket.DownloadAddon("testMarket", "testAddon", "1.0.0"));
            }

            var ret = Install("App_Data/Addons/testAddon-1.0.0.zip");
            // The same version from a local file with a different script must be refused and leave
            // the deployed script as the market package made it.
            var again = Install(LocalPackage("testAddon", "1.0.0", "hello('again');"));

            Assert.IsTrue(ret.Success, ret.LastException?.ToString());
            Assert.AreEqual("hello('1.0');", File.ReadAllText(AppPath("App/Agents/testAddon/scripts/hello.js")));
            Assert.IsFalse(File.Exists(AppPath("App_Data/Addons/testAddon-1.0.0.zip")), "the package is removed once installed");
            var db = new DataManager("obrivia");
            // string_agg over the greetings expects a single row, so the refused second install
            // must not have run the post-process.
            Assert.AreEqual("testAddon 1.0.0", db.GetValue("select string_agg(Greeting, ',') from sysTestAddonSetup where Greeting like 'testAddon %'"));
            Assert.AreEqual("1.0.0", db.GetValue("select Version from Modules where ModuleName = 'testAddon'"));
            Assert.IsFalse(again.Success);
            StringAssert.Contains(again.LastException.Message, "Current version of addon testAddon is installed already");
            Assert.AreEqual("hello('1.0');", File.ReadAllText(AppPath("App/Agents/testAddon/scripts/hello.js")));
            // Ordered by id, the log holds 1 for the first install and 0 for the refused one.
            Assert.AreEqual("1 0", string.Join(" ", db.DataTable("select success from Addon_Log where name = 'testAddon' order by id").Rows.Cast<System.Data.DataRow>().Select(r => r[0])));
        }

        [TestMethod]
        public void InstallAddonOutsideAVersionRangeIsRefusedNamingTheCurrentVersion()
        {
            var obrivia = Install(LocalPackage("testOld", "1.0.0", "old();", "\"ObriviaVersionMin\": \"99.0\""));
            var product = Install(LocalPackage("testOld", "1.0.0", "old();", "\"ProductVersionMax\": \"0.9\""));

            // The messages are matched verbatim, spacing included; CRM is the product that
            // CrmCurrent reports.
            StringAssert.Contains(obrivia.LastException.Message, "The current version of Obrivia (1.0.0.0) falls outside the supported range.Required Obrivia Version Range: 1.0.0.0.x to Min.99.0.");
            StringAssert.Contains(product.LastException.Message, "The current version of CRM (1.0) falls outside the supported range.Required Product Version Range: 1.0.x to Max.0.9.");
        }

        [TestMethod]
        public void UpdateThenUninstallAddonReplacesAndRemovesItsFilesAndItsRecord()
        {
            Assert.IsTrue(Install(LocalPackage("testGone", "1.0.0", "gone('1.0');")).Success);
            var update = Install(LocalPackage("testGone", "1.2.0", "gone('1.2');"));
            Assert.IsTrue(update.Success, update.LastException?.ToString());
            Assert.AreEqual("gone('1.2');", File.ReadAllText(AppPath("App/Agents/testGone/scripts/hello.js")));
            // After the update, the version already installed is 1.2.0, so installing 1.2.0 once
            // more is expected to fail.
            Assert.IsFalse(Install(LocalPackage("testGone", "1.2.0", "gone('again');")).Success, "the installed version, 1.2.0, is the one compared");

            var confToken = Session.LogIn("admin");
            // The uninstall runs on the Addons record picked by its name.
            var ret = new ProcessManager("sysUninstallAddon", confToken).run(new EntityObject("Addons", "Name = 'testGone'", confToken));

            Assert.IsTrue(ret.Success, ret.LastException?.ToString());
            Assert.IsFalse(Directory.Exists(AppPath("App/Agents/testGone")));
            Assert.AreEqual(0L, Convert.ToInt64(new DataManager("obrivia").GetValue("select count(*) from Modules where ModuleName = 'testGone'")));
            Assert.IsTrue(Install(LocalPackage("testGone", "1.2.0", "gone('1.2');")).Success, "an add-on uninstalled installs again");
        }

        [TestMethod]
        public void InstallAddonRunsItsDacpacScriptsOnTheTenantAndUninstallsIt()
        {
            // The post-deployment script holds three batches split by GO lines; the third guards
            // its insert with IF NOT EXISTS, and the assertion below expects only the note from
            // the second batch.
            var ret = Install(LocalPackage("testDac", "1.0.0", "dac();", postDeploy: "CREATE TABLE testDac_Note (Id int PRIMARY KEY, Note varchar(50))\r\nGO\r\nINSERT INTO testDac_Note (Id, Note) VALUES (1, 'deployed')\r\nGO\r\nIF NOT EXISTS (SELECT 1 FROM testDac_Note WHERE Id = 2) INSERT INTO testDac_Note (Id, Note) VALUES (2, 'skipped')"));

            Assert.IsTrue(ret.Success, ret.LastException?.ToString());
            Assert.AreEqual("deployed", new DataManager("connCustom").GetValue("select string_agg(Note, ',') from testDac_Note"), "a batch with IF NOT EXISTS is skipped");
            var confToken = Session.LogIn("admin");
            var gone = new ProcessManager("sysUninstallAddon", confToken).run(new EntityObject("Addons", "Name = 'testDac'", confToken));
            Assert.IsTrue(gone.Success, gone.LastException?.ToString());
        }
    }
}
