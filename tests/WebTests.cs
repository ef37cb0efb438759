/*
 * Runs the application's web host as a separate mono process on a free loopback port and drives it
 * over HTTP with one shared HttpClient that keeps cookies. The host starts once for the class, and
 * its output is read until it reports the address it listens on. The client then logs in as admin,
 * so every test posts JSON to api/ routes with that session's cookie. ClassCleanup kills the host
 * when the class is done.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class WebTests
    {
        static Process host;
        static HttpClient client;

        [ClassInitialize]
        public static void StartHost(TestContext context)
        {
            // The repository root lies two folders above the test output folder, and both the host
            // executable and the Web folder are found under it.
            var root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../.."));
            // Binding to port 0 makes the system pick a free port, whose number is read before the
            // listener is stopped and the port passed to the host.
            var free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            var port = ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            host = Process.Start(new ProcessStartInfo("mono", $"\"{root}/bin/WebHost/OBRIVIA.WebHost.exe\" \"{root}/Web\" {port}") { UseShellExecute = false, RedirectStandardOutput = true });
            string line;
            // Output lines are skipped until one starts with "Listening on". If the host exits
            // first, ReadLine returns null and the assertion below fails.
            while ((line = host.StandardOutput.ReadLine()) != null && !line.StartsWith("Listening on")) { }
            Assert.IsNotNull(line, "the host did not start");

            // The rest of that line is used as the base address. The cookie container keeps the
            // login session for all later calls through this client.
            client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = new Uri(line.Substring("Listening on ".Length)) };
            Post("api/login", "{\"UserName\": \"admin\"}");
        }

        [ClassCleanup]
        public static void StopHost()
        {
            // The null-conditional call keeps cleanup from throwing when the host never started.
            host?.Kill();
        }

        static string Post(string path, string json)
        {
            // Post blocks on the async calls with .Result. Any non-success status fails the test,
            // with the path and response body as the message.
            var response = client.PostAsync(path, new StringContent(json, Encoding.UTF8, "application/json")).Result;
            var body = response.Content.ReadAsStringAsync().Result;
            Assert.IsTrue(response.IsSuccessStatusCode, path + ": " + body);
            return body;
        }

        [TestMethod]
        public void TheHostLogsInAndCallsTheUI()
        {
            var value = Guid.NewGuid().ToString("N");
            // A new value on each run shows that Load returns what this Save wrote and not an
            // older row.
            Post("api/Storage/Save", "{\"Properties\": [{\"Key\": \"web\", \"Value\": \"" + value + "\"}]}");
            var stored = JArray.Parse(Post("api/Storage/Load", "{}"));
            Assert.AreEqual(value, (string)stored.Single(row => (string)row["Key"] == "web")["Value"]);
        }

        [TestMethod]
        public void AFormRunsItsLoadProcessFromTheApplicationsBin()
        {
            var form = JObject.Parse(Post("api/Edit/GetEditTemplate", "{\"ObjectName\": \"sysTestProjectForm\", \"ObjectWhere\": null, \"ModuleName\": null, \"Defaults\": null, \"TemplateId\": null, \"Clone\": false}"));

            Assert.IsFalse((bool)form["Properties"]["ProjectId"]["Locked"], "the form's load process, from bin/ of Web/, unlocks a new record's key");
        }

        [TestMethod]
        public void AnAddonsUpgradeRecyclesTheApplication()
        {
            var web = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../Web"));
            // Install writes a package for the given version into App_Data/Addons and logs in
            // afresh. It then runs sysInstallAddon on that path and returns the process result as
            // JSON.
            JObject Install(string version)
            {
                string package = "App_Data/Addons/webUp." + version + ".nupkg";
                Directory.CreateDirectory(Path.Combine(web, "App_Data/Addons"));
                // The package bytes come from AddonsTests.Package, given the addon name, the
                // version and a script body.
                File.WriteAllBytes(Path.Combine(web, package), AddonsTests.Package("webUp", version, "up();"));
                Post("api/login", "{\"UserName\": \"admin\"}");
                return JObject.Parse(Post("api/Process/ExecProcessChain", "{\"processName\": \"sysInstallAddon\", \"objectName\": null, \"objectWhere\": null, \"processParams\": [{\"Key\": \"nuget\", \"Value\": \"" + package + "\"}]}"));
            }

            Assert.IsTrue((bool)Install("1.0.0")["Success"]);
            var upgrade = Install("1.1.0");

            Assert.IsTrue((bool)upgrade["Success"], upgrade.ToString());
            Assert.AreEqual(JTokenType.Null, upgrade["WarningMessage"].Type, "web.config moved away and back: the application recycled");
            Assert.IsTrue(File.Exists(Path.Combine(web, "web.config")));
            // The test logs in again so that the tests that follow keep a session after the
            // application recycles.
            Post("api/login", "{\"UserName\": \"admin\"}");
        }

        [TestMethod]
        public void AnImageSavedOutsideTheApplicationIsServedByItsLink()
        {
            // A fresh ItemId keeps each run's file apart. The text served back by the link must
            // equal the decoded Base64 content that was saved.
            var image = JObject.Parse(Post("api/Image/SaveFile", "{\"Mode\": \"eo\", \"ObjectName\": \"sysTestPictures\", \"PropertyName\": \"Picture\", \"FileName\": \"front.png\", \"Base64\": \"aG9sYQ==\", "
                + "\"CurrentValue\": null, \"FormValues\": [{\"Key\": \"ItemId\", \"Value\": \"" + Guid.NewGuid().ToString("N") + "\"}], \"Name\": \"front.png\"}"));

            // Text holds an application-relative link, and trimming "~" and "/" makes it relative
            // to the client's base address.
            Assert.AreEqual("hola", client.GetStringAsync(((string)image["Text"]).TrimStart('~', '/')).Result);
        }

        /// <summary>
        /// Office's consent sends the user to the Graph stand-in's sign-in page; signing in comes back to the return page with
        /// a code, which it exchanges once for the user's tokens (sysOffice_CountContacts then runs on them); a code used
        /// again or none at all saves nothing.
        /// </summary>
        [TestMethod]
        public void OfficesSignInComesBackWithTheUsersTokens()
        {
            // The ConfConnectionString connection checks, and afterwards deletes, the token rows
            // of user Id '1'.
            var data = new Data.DataManager("ConfConnectionString");
            using (new Stubs.Graph.GraphStandIn("http://127.0.0.1:5081/"))
            {
                try
                {
                    // The consent process returns JavaScript, and the first single-quoted part of
                    // it is the sign-in URL.
                    string consent = (string)JObject.Parse(Post("api/Process/ExecProcessChain", "{\"processName\": \"sysOffice_GetConsent\", \"objectName\": null, \"objectWhere\": null, \"processParams\": [{\"Key\": \"Service\", \"Value\": \"contacts\"}]}"))["JSCode"];
                    var signIn = new Uri(consent.Split('\'')[1]);
                    var query = System.Web.HttpUtility.ParseQueryString(signIn.Query);
                    var form = new FormUrlEncodedContent(new[] { new System.Collections.Generic.KeyValuePair<string, string>("redirect_uri", query["redirect_uri"]), new System.Collections.Generic.KeyValuePair<string, string>("state", query["state"]) });
                    // Signing in posts back the redirect_uri and state from that URL's query.
                    // Redirects are not followed, so the Location header, the return page carrying
                    // a code, can be read.
                    var back = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }).PostAsync(signIn.GetLeftPart(UriPartial.Path), form).Result.Headers.Location;
                    StringAssert.StartsWith(back.ToString(), new Uri(client.BaseAddress, "OfficeReturn.aspx?code=").ToString());

                    // Following that link exchanges the code and redirects to the application's
                    // base address, leaving one unexpired office-contacts token for user 1.
                    Assert.AreEqual(client.BaseAddress, client.GetAsync(back).Result.RequestMessage.RequestUri, "back to the application");
                    Assert.AreEqual(1, data.GetValue("select count(*) from AspNetUsers_Tokens where Id = '1' and TokenType = 'office-contacts' and ExpiryDate > now()"));
                    Assert.IsTrue((bool)JObject.Parse(Post("api/Process/ExecProcessChain", "{\"processName\": \"sysOffice_CountContacts\", \"objectName\": null, \"objectWhere\": null, \"processParams\": []}"))["Success"]);

                    data.ExecuteSql("delete from AspNetUsers_Tokens where Id = '1'");
                    // With the tokens deleted, the same code is refused with 400 and nothing is
                    // saved again. A return with a state but no code is refused the same way.
                    Assert.AreEqual(HttpStatusCode.BadRequest, client.GetAsync(back).Result.StatusCode, "a code is exchanged once");
                    Assert.AreEqual(HttpStatusCode.BadRequest, client.GetAsync("OfficeReturn.aspx?state=contacts").Result.StatusCode);
                    Assert.AreEqual(0, data.GetValue("select count(*) from AspNetUsers_Tokens where Id = '1'"));
                }
                finally
                {
                    // The user's tokens and the OfficeRedirectionURI setting are cleared whatever
                    // the outcome, and the connection is closed.
                    data.ExecuteSql("delete from AspNetUsers_Tokens where Id = '1'; delete from Settings where SettingName = 'OfficeRedirectionURI'");
                    data.Close();
                }
            }
        }

        [TestMethod]
        public void AnExportedWorkbookIsRemovedOnceDownloaded()
        {
            var excel = JObject.Parse(Post("api/Report/GetExcelExport", "{\"ObjectName\": \"sysTestReportItems\", \"ObjectWhere\": \"ItemId < -1\", \"ModuleName\": \"testItemsXls\", \"AdditionalWhere\": null, "
                + "\"InactiveFields\": null, \"OrderInfo\": null, \"ViewId\": \"\"}"));
            // Link holds a quoted path; the part between its first pair of single quotes is the
            // download path.
            string link = ((string)excel["Link"]).Split('\'')[1].TrimStart('/');

            // An xlsx workbook is a zip archive, so its first two bytes are "PK". The second
            // request for the same link must get 404, because the file is removed after the first
            // download.
            Assert.AreEqual("PK", Encoding.ASCII.GetString(client.GetByteArrayAsync(link).Result, 0, 2));
            Assert.AreEqual(HttpStatusCode.NotFound, client.GetAsync(link).Result.StatusCode);
        }
    }
}
