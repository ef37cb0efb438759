/*
 * Runs sysSaveObriviaAuth as admin with webhook "wh1" and a request whose Query holds the auth
 * callback fields. One test sends a token and secret, and the other leaves them out. Each expects
 * its own exact exception message.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Newtonsoft.Json.Linq;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>SysProcess.ObriviaAuth.cs's job (db/93_sysprocess.sql): its names are hidden strings, so it stops at them.</summary>
    [TestClass]
    public class SysProcessObriviaAuthTests
    {
        private static ProcessManager.ProcessHelper Save(JObject query)
        {
            // The fields sit under Request["Query"], nested as the process reads them.
            var values = new[] { new KeyValuePairs("WebhookId", "wh1"), new KeyValuePairs("Request", new JObject { ["Query"] = query }) };
            return new ProcessManager("sysSaveObriviaAuth", Session.LogIn("admin")).run(null, ref values);
        }

        [TestMethod]
        public void SaveObriviaAuthStopsAtItsWebhookObject()
        {
            // Carries a token, a secret, a success_url of "3600" and a connection id.
            var ret = Save(new JObject { ["oauth_token"] = "t", ["oauth_token_secret"] = "s", ["success_url"] = "3600", ["connection_id"] = "c1" });

            Assert.IsFalse(ret.Success);
            Assert.AreEqual("hidden string Translations.iQ is not part of the project", ret.LastException.Message);
        }

        [TestMethod]
        public void SaveObriviaAuthWithoutATokenStopsAtItsMessage()
        {
            // Without oauth_token and its secret, the run ends with a different message.
            var ret = Save(new JObject { ["success_url"] = "3600", ["connection_id"] = "c1" });

            Assert.AreEqual("hidden string Translations.DZX is not part of the project", ret.LastException.Message);
        }
    }
}
