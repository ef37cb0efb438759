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
        [TestMethod]
        public void TheHostLogsInAndCallsTheUI()
        {
            var root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../.."));
            var free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            var port = ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            var host = Process.Start(new ProcessStartInfo("mono", $"\"{root}/bin/WebHost/OBRIVIA.WebHost.exe\" \"{root}/Web\" {port}") { UseShellExecute = false, RedirectStandardOutput = true });
            try
            {
                string line;
                while ((line = host.StandardOutput.ReadLine()) != null && !line.StartsWith("Listening on")) { }
                Assert.IsNotNull(line, "the host did not start");

                var client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = new Uri(line.Substring("Listening on ".Length)) };
                string Post(string path, string json)
                {
                    var response = client.PostAsync(path, new StringContent(json, Encoding.UTF8, "application/json")).Result;
                    var body = response.Content.ReadAsStringAsync().Result;
                    Assert.IsTrue(response.IsSuccessStatusCode, path + ": " + body);
                    return body;
                }

                Post("api/login", "{\"UserName\": \"admin\"}");
                var value = Guid.NewGuid().ToString("N");
                Post("api/Storage/Save", "{\"Properties\": [{\"Key\": \"web\", \"Value\": \"" + value + "\"}]}");
                var stored = JArray.Parse(Post("api/Storage/Load", "{}"));
                Assert.AreEqual(value, (string)stored.Single(row => (string)row["Key"] == "web")["Value"]);
                var form = JObject.Parse(Post("api/Edit/GetEditTemplate", "{\"ObjectName\": \"sysTestProjectForm\", \"ObjectWhere\": null, \"ModuleName\": null, \"Defaults\": null, \"TemplateId\": null, \"Clone\": false}"));
                Assert.IsFalse((bool)form["Properties"]["ProjectId"]["Locked"], "the form's load process, from bin/ of Web/, unlocks a new record's key");
            }
            finally
            {
                host.Kill();
            }
        }
    }
}
