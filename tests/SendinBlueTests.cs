using System.Configuration;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Newtonsoft.Json.Linq;
using OBRIVIA.Processing;
using OBRIVIA.Stubs.Routing;
using OBRIVIA.Stubs.Sendinblue;
using RestSharp;

namespace OBRIVIA.Tests
{
    /// <summary>
    /// SendinBlue's processes (db/96_outside.sql) through Process.ExecProcessChain, against the Sendinblue
    /// stand-in at the address of tests/App.config (api-key stand-in-key).
    /// </summary>
    [TestClass]
    public class SendinBlueTests
    {
        /// <summary>
        /// One instance is shared by every test in the class, from ClassInitialize until
        /// ClassCleanup.
        /// </summary>
        private static SendinblueStandIn standIn;
        /// <summary>
        /// The account is looked up on every access, and tests read and seed its Contacts, Lists,
        /// Campaigns, Templates and Mails directly.
        /// </summary>
        private static SendinblueStandIn.Account Account => standIn.Of("stand-in-key");

        [ClassInitialize]
        public static void StartStandIn(TestContext context)
        {
            StandInRoute.Register();
            standIn = new SendinblueStandIn("http://127.0.0.1:5193/");
        }

        [ClassCleanup]
        public static void StopStandIn() => standIn.Dispose();

        [TestInitialize]
        public void LogIn() => Session.LogIn("admin");

        /// <summary>
        /// The process name is the job prefixed with "SendinBlue_". The remaining arguments are
        /// alternating variable names and values, for example "listId", id.
        /// </summary>
        private static ProcessManager.ProcessHelper Run(string job, params object[] namesAndValues) => FormRecognizerTests.Run("SendinBlue_" + job, namesAndValues);

        /// <summary>
        /// The cast fails if the process stored anything other than a RestResponse under
        /// "response".
        /// </summary>
        private static RestResponse Response(ProcessManager.ProcessHelper ret) => (RestResponse)ret.Data["response"];

        private static JToken Body(ProcessManager.ProcessHelper ret) => JToken.Parse(Response(ret).Content);

        /// <summary>
        /// The new contact's id is read from the response body, and it is the key into
        /// Account.Contacts.
        /// </summary>
        private static int Contact(string email, params int[] lists) => (int)Body(Run("CreateOrUpdateContact", "nContact", new JObject { ["email"] = email, ["listIds"] = new JArray(lists) }))["id"];

        /// <summary>
        /// When no folder is given, the list is created in folder 1.
        /// </summary>
        private static int List(string name, int folder = 1) => (int)Body(Run("CreateList", "listName", name, "folderId", folder))["id"];

        /// <summary>
        /// A campaign needs at least this shape to be accepted: a name, a subject, a sender, HTML
        /// content and the recipient list ids. Without a sender it is refused, as
        /// CreateEmailCampaignRefusesOneWithoutSender shows.
        /// </summary>
        private static int Campaign(string name, params int[] lists) => (int)Body(Run("CreateEmailCampaign", "nEmailCampaign", new JObject { ["name"] = name, ["subject"] = "S",
            ["sender"] = new JObject { ["name"] = "Sales", ["email"] = "sales@obrivia.test" }, ["htmlContent"] = "<p>x</p>", ["recipients"] = new JObject { ["listIds"] = new JArray(lists) } }))["id"];

        [TestMethod]
        public void HelpDemoPutsTheCampaignsListingInTheScript()
        {
            Campaign("demo campaign");

            var ret = Run("HelpDemo");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // JSCode is itself JSON, and its "response" string holds the campaign listing.
            StringAssert.Contains((string)JObject.Parse(ret.JSCode)["response"], "demo campaign");
        }

        [TestMethod]
        public void GetContactsPagesWithTheOptions()
        {
            Contact("page1@obrivia.test");
            Contact("page2@obrivia.test");

            var body = Body(Run("GetContacts", "options", new JObject { ["limit"] = 1, ["offset"] = 1 }));

            // The count reports every contact in the account, not the page size. Contacts from
            // other tests are included, so it is compared with the live Account count.
            Assert.AreEqual(Account.Contacts.Count, (int)body["count"]);
            // With limit 1 the page holds a single contact, whatever the offset.
            Assert.AreEqual(1, body["contacts"].Count());
        }

        [TestMethod]
        public void CreateOrUpdateContactCreatesUpdatesWhenAskedAndRefusesAnEmptyEmail()
        {
            int id = Contact("upd@obrivia.test");

            // updateEnabled lets a second call for an existing email change that contact instead
            // of creating a new one.
            var update = Run("CreateOrUpdateContact", "nContact", new JObject { ["email"] = "upd@obrivia.test", ["updateEnabled"] = true, ["attributes"] = new JObject { ["NAME"] = "Ana" } });
            var empty = Run("CreateOrUpdateContact", "nContact", new JObject { ["email"] = "" });

            // The update answers 204 with no body, and the new NAME attribute can be seen on the
            // contact id that was created first.
            Assert.AreEqual("204 Ana", $"{(int)Response(update).StatusCode} {Account.Contacts[id]["attributes"]["NAME"]}");
            Assert.IsTrue(empty.Success, "any answer counts as done");
            // The error code is read from the JSON body of the refused call.
            Assert.AreEqual("400 invalid_parameter", $"{(int)Response(empty).StatusCode} {Body(empty)["code"]}");
        }

        [TestMethod]
        public void DeleteContactByEmailAndWithoutIdentifierFails()
        {
            int id = Contact("del+1@obrivia.test");

            Assert.AreEqual(204, (int)Response(Run("DeleteContact", "contactEmail", "del+1@obrivia.test")).StatusCode);
            Assert.IsFalse(Account.Contacts.ContainsKey(id));
            // Without a contact email the process itself fails, instead of returning an error
            // response.
            Assert.IsFalse(Run("DeleteContact").Success);
        }

        [TestMethod]
        public void GetTemplatesListsTheAccountsTemplates()
        {
            Account.Templates.Add(new JObject { ["id"] = 900, ["name"] = "welcome" });
            Campaign("not a template");

            // The templates list holds only the seeded one; the campaign created here is not
            // counted as a template.
            Assert.AreEqual("welcome", string.Join(",", Body(Run("GetTemplates", "options", new JObject()))["templates"].Select(t => (string)t["name"])));
        }

        [TestMethod]
        public void GetListsOfAFolderCountsTheirSubscribers()
        {
            int list = List("folder list", 7);
            List("other folder", 8);
            Contact("sub@obrivia.test", list);

            // folderId 7 restricts the result to that folder, so the list in folder 8 is left out.
            var lists = Body(Run("GetLists", "options", new JObject { ["limit"] = 10 }, "folderId", 7))["lists"];

            // uniqueSubscribers is 1 because exactly one contact was created with this list.
            Assert.AreEqual("folder list 1", string.Join(",", lists.Select(l => $"{l["name"]} {l["uniqueSubscribers"]}")));
        }

        [TestMethod]
        public void CreateListKeepsItInTheFolder()
        {
            int id = List("new list", 3);

            Assert.AreEqual("new list 3", $"{Account.Lists[id]["name"]} {Account.Lists[id]["folderId"]}");
        }

        [TestMethod]
        public void UpdateListRenamesAndMovesIt()
        {
            int id = List("old name");

            Run("UpdateList", "listId", id, "newListName", "new name", "newFolderId", 4);

            Assert.AreEqual("new name 4", $"{Account.Lists[id]["name"]} {Account.Lists[id]["folderId"]}");
        }

        [TestMethod]
        public void DeleteListTakesItOffItsContacts()
        {
            int id = List("gone list");
            int contact = Contact("member@obrivia.test", id);

            Assert.AreEqual(204, (int)Response(Run("DeleteList", "listId", id)).StatusCode);
            // Deleting the list also strips its id from the member contact, leaving an empty
            // listIds array.
            Assert.AreEqual(0, Account.Contacts[contact]["listIds"].Count());
        }

        [TestMethod]
        public void AddContactsToListAddsTheKnownAndReportsTheUnknown()
        {
            int id = List("add list");
            int contact = Contact("add@obrivia.test");

            var body = Body(Run("AddContactsToList", "listId", id, "emailsContacts", new JObject { ["emails"] = new JArray("add@obrivia.test", "nobody@obrivia.test") }));

            // Known emails are reported under "success" and unknown ones under "failure"; the call
            // does not fail as a whole.
            Assert.AreEqual("add@obrivia.test|nobody@obrivia.test", $"{body["contacts"]["success"][0]}|{body["contacts"]["failure"][0]}");
            // The existing contact now carries the list id as its first entry.
            Assert.AreEqual(id, (int)Account.Contacts[contact]["listIds"][0]);
        }

        [TestMethod]
        public void DeleteContactsFromListRemovesThemAllOrFailsWithoutIdentifiers()
        {
            int id = List("remove list");
            Contact("rem1@obrivia.test", id);
            Contact("rem2@obrivia.test", id);

            var all = Run("DeleteContactsFromList", "listId", id, "deleteAll", true);

            // deleteAll removes both members at once.
            Assert.AreEqual(2, Body(all)["contacts"]["success"].Count());
            // Without deleteAll or any emails there is nothing to identify, and the process fails.
            Assert.IsFalse(Run("DeleteContactsFromList", "listId", id).Success);
        }

        [TestMethod]
        public void CreateContactAttributeAddsItOnceAndGetContactAttributesListsIt()
        {
            var created = Run("CreateContactAttribute", "attributeCategory", "normal", "attributeName", "city", "attributeOptions", new JObject { ["type"] = "text" });
            var again = Run("CreateContactAttribute", "attributeCategory", "normal", "attributeName", "city", "attributeOptions", new JObject { ["type"] = "text" });

            // The first creation answers 201, and repeating the same name answers 400.
            Assert.AreEqual("201 400", $"{(int)Response(created).StatusCode} {(int)Response(again).StatusCode}");
            // The attribute is listed under its upper-cased name "CITY".
            Assert.IsTrue(Body(Run("GetContactAttributes"))["attributes"].Any(a => (string)a["name"] == "CITY" && (string)a["category"] == "normal"));
        }

        [TestMethod]
        public void SendTransactionalEmailKeepsTheMailRefusesAnEmptyRecipientAndGetSendersListsItsSender()
        {
            var mail = new JObject { ["sender"] = new JObject { ["name"] = "Shop", ["email"] = "shop@obrivia.test" }, ["to"] = new JArray(new JObject { ["email"] = "client@obrivia.test" }),
                ["subject"] = "Your order", ["htmlContent"] = "<p>Thanks</p>" };

            var sent = Run("SendTransactionalEmail", "nTransactionalEmail", mail);
            // The same JObject is changed in place after the first send, so the second run differs
            // only in its empty recipient.
            mail["to"][0]["email"] = "";
            var empty = Run("SendTransactionalEmail", "nTransactionalEmail", mail);

            // Last is used because mails accumulate across tests, and the newest mail with this
            // subject is the one just sent.
            Assert.AreEqual((string)Body(sent)["messageId"], (string)Account.Mails.Last(m => (string)m["subject"] == "Your order")["messageId"]);
            Assert.AreEqual(400, (int)Response(empty).StatusCode);
            // Sending with a sender is enough for that address to appear in the senders list.
            Assert.IsTrue(Body(Run("GetSenders"))["senders"].Any(s => (string)s["email"] == "shop@obrivia.test"));
        }

        [TestMethod]
        public void GetEmailCampaignsFiltersByStatus()
        {
            int id = Campaign("sent one");
            Run("EmailCampaignSendNow", "emailCampaignId", id);

            var campaigns = Body(Run("GetEmailCampaigns", "options", new JObject { ["status"] = "sent" }))["campaigns"];

            // Every returned campaign must carry the requested status, and the campaign sent here
            // must be among them.
            Assert.IsTrue(campaigns.All(c => (string)c["status"] == "sent") && campaigns.Any(c => (int)c["id"] == id));
        }

        [TestMethod]
        public void GetEmailCampaignsReportReadsTheCampaign()
        {
            int id = Campaign("report campaign");

            // Reading the report leaves the campaign's status as "draft".
            Assert.AreEqual("report campaign draft", $"{Body(Run("GetEmailCampaignsReport", "campaignId", id))["name"]} {Account.Campaigns[id]["status"]}");
        }

        [TestMethod]
        public void CreateEmailCampaignRefusesOneWithoutSender()
        {
            var ret = Run("CreateEmailCampaign", "nEmailCampaign", new JObject { ["name"] = "no sender" });

            Assert.AreEqual(400, (int)Response(ret).StatusCode);
            Assert.IsFalse(Account.Campaigns.Values.Any(c => (string)c["name"] == "no sender"));
        }

        [TestMethod]
        public void UpdateEmailCampaignChangesItsFields()
        {
            int id = Campaign("to update");

            Run("UpdateEmailCampaign", "emailCampaignId", id, "nEmailCampaign", new JObject { ["name"] = "updated", ["sender"] = new JObject { ["name"] = "Sales", ["email"] = "sales@obrivia.test" } });

            Assert.AreEqual("updated", (string)Account.Campaigns[id]["name"]);
        }

        [TestMethod]
        public void UpdateEmailCampaignStatusSetsIt()
        {
            int id = Campaign("to suspend");

            Run("UpdateEmailCampaignStatus", "emailCampaignId", id, "status", "suspended");

            Assert.AreEqual("suspended", (string)Account.Campaigns[id]["status"]);
        }

        [TestMethod]
        public void EmailCampaignSendNowCountsTheListsSubscribersOnce()
        {
            int list = List("send list");
            Contact("r1@obrivia.test", list);
            Contact("r2@obrivia.test", list);
            int id = Campaign("send now", list);

            Run("EmailCampaignSendNow", "emailCampaignId", id);
            var again = Run("EmailCampaignSendNow", "emailCampaignId", id);

            // The first send marks the campaign sent and counts the list's two subscribers once.
            Assert.AreEqual("sent 2", $"{Account.Campaigns[id]["status"]} {Account.Campaigns[id]["recipientsCount"]}");
            // Sending an already-sent campaign again answers 400.
            Assert.AreEqual(400, (int)Response(again).StatusCode);
        }

        [TestMethod]
        public void DeleteEmailCampaignRemovesIt()
        {
            int id = Campaign("to delete");

            Run("DeleteEmailCampaign", "emailCampaignId", id);

            Assert.IsFalse(Account.Campaigns.ContainsKey(id));
            // Once deleted, the campaign's report answers 404.
            Assert.AreEqual(404, (int)Response(Run("GetEmailCampaignsReport", "campaignId", id)).StatusCode);
        }

        [TestMethod]
        public void SendEmailCampaignReportSendsTheTestToTheRecipients()
        {
            int id = Campaign("tested");

            Run("SendEmailCampaignReport", "campaignId", id, "emails", new JObject { ["language"] = "es", ["email"] = new JObject { ["to"] = new JArray("qa@obrivia.test"), ["body"] = "b" } });

            // testSentTo holds one recipient array per test send, so [0][0] is the first address
            // of the first send.
            Assert.AreEqual("qa@obrivia.test", (string)Account.Campaigns[id]["testSentTo"][0][0]);
        }

        [TestMethod]
        public void CheckApiKeyRefusesWhenTheIntegrationIsOff()
        {
            // The flag is switched off only for this test; finally switches it back on, so later
            // tests still run with the integration enabled.
            Config.AppSettings["SendinBlue:Enabled"] = new KeyValueConfigurationElement("SendinBlue:Enabled", "False");
            try
            {
                var ret = Run("CheckApiKey", "sbApiKey", "", "errorMsg", "");

                Assert.IsFalse(ret.Success);
                // The process fails and reports the reason in its errorMsg variable.
                Assert.AreEqual("Sendinblue:Not_Enabled", ret.Data["errorMsg"]);
                // Other processes are refused too while the integration is off.
                Assert.IsFalse(Run("GetSenders").Success);
            }
            finally
            {
                Config.AppSettings["SendinBlue:Enabled"] = new KeyValueConfigurationElement("SendinBlue:Enabled", "True");
            }
        }
    }
}
