// Stand-in for the Sendinblue API (v3), which can't be reached here: an HttpListener on 127.0.0.1 that keeps,
// for each api-key, its contacts, lists, contact attributes, e-mail campaigns and the transactional mails it
// was sent, and the templates made in the account (POST smtp/templates, as a user does), in memory. It serves
// the routes OBRIVIA.Processes' SendinBlue calls: contacts, contacts/{id or email},
// contacts/lists[/{id}[/contacts/add|remove]], contacts/folders/{id}/lists, contacts/attributes[/{category}/{name}],
// senders (those that sent a mail or campaign), smtp/email, smtp/templates, emailCampaigns[/{id}[/status|sendNow|sendTest]].
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.Stubs.Sendinblue
{
    public class SendinblueStandIn : ListenerStandIn
    {
        private readonly Dictionary<string, Account> accounts = new Dictionary<string, Account>();

        /// <summary>One account's data.</summary>
        public class Account
        {
            public readonly Dictionary<int, JObject> Contacts = new Dictionary<int, JObject>();
            public readonly Dictionary<int, JObject> Lists = new Dictionary<int, JObject>();
            public readonly Dictionary<int, JObject> Campaigns = new Dictionary<int, JObject>();
            public readonly List<JObject> Attributes = new List<JObject>();
            public readonly List<JObject> Mails = new List<JObject>();
            public readonly List<JObject> Templates = new List<JObject>();
            public readonly Dictionary<string, JObject> Senders = new Dictionary<string, JObject>(StringComparer.OrdinalIgnoreCase);
            public int LastId;
        }

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:5093/.</summary>
        public SendinblueStandIn(string prefix)
        {
            Listen(prefix);
        }

        /// <summary>The data kept for that api-key.</summary>
        public Account Of(string apiKey)
        {
            lock (accounts)
            {
                // Any api-key that has not been seen before gets a new, empty account here, so a
                // request is only refused for having no key at all. The real Sendinblue API
                // refuses an unknown or invalid api-key with 401 unauthorized.
                if (!accounts.TryGetValue(apiKey, out var account))
                {
                    accounts[apiKey] = account = new Account();
                }
                return account;
            }
        }

        protected override void Answer(HttpListenerContext context)
        {
            var request = context.Request;
            string body = new StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd();
            string key = request.Headers["api-key"];
            KeyValuePair<int, JToken> answer;
            try
            {
                if (string.IsNullOrEmpty(key)) answer = Error(401, "unauthorized", "Key not found");
                else if (!request.Url.AbsolutePath.StartsWith("/v3/")) answer = Error(404, "not_found", "Invalid route");
                else
                {
                    Account account = Of(key);
                    lock (account)
                    {
                        answer = Run(account, request.HttpMethod, request.Url.AbsolutePath.Substring(4).Trim('/').Split('/').Select(Uri.UnescapeDataString).ToArray(),
                            body.Trim() == "" ? new JObject() : JObject.Parse(body), request.QueryString);
                    }
                }
            }
            catch (Exception e)
            {
                answer = Error(400, "bad_request", e.Message);
            }
            context.Response.StatusCode = answer.Key;
            Reply(context.Response, "application/json", answer.Value?.ToString() ?? "");
        }

        private KeyValuePair<int, JToken> Run(Account account, string method, string[] path, JObject body, NameValueCollection query)
        {
            string route = method + " " + string.Join("/", path.Select((part, i) => i == 0 ? part : path[1] == "attributes" && i > 1 ? "{name}" : int.TryParse(part, out _) || part.Contains("@") ? "{id}" : part));
            int id = path.Select(p => int.TryParse(p, out var n) ? n : 0).FirstOrDefault(n => n > 0);
            switch (route)
            {
                case "GET contacts":
                    return Page(account.Contacts.Values, "contacts", query);
                case "POST contacts":
                    return SaveContact(account, body);
                case "DELETE contacts/{id}":
                    var contact = FindContact(account, path[1]);
                    if (contact == null) return Error(404, "document_not_found", "Contact does not exist");
                    account.Contacts.Remove((int)contact["id"]);
                    return Done(204);
                case "GET contacts/lists":
                    return Page(account.Lists.Values.Select(List(account)), "lists", query);
                case "GET contacts/folders/{id}/lists":
                    return Page(account.Lists.Values.Where(l => (int)l["folderId"] == id).Select(List(account)), "lists", query);
                case "POST contacts/lists":
                    if (string.IsNullOrEmpty((string)body["name"])) return Error(400, "missing_parameter", "name is missing");
                    int listId = ++account.LastId;
                    account.Lists[listId] = new JObject { ["id"] = listId, ["name"] = body["name"], ["folderId"] = body["folderId"] ?? 0 };
                    return new KeyValuePair<int, JToken>(201, new JObject { ["id"] = listId });
                case "PUT contacts/lists/{id}":
                    if (!account.Lists.TryGetValue(id, out var list)) return Error(404, "document_not_found", "List ID does not exist");
                    list.Merge(new JObject { ["name"] = body["name"] ?? list["name"], ["folderId"] = body["folderId"] ?? list["folderId"] });
                    return Done(204);
                case "DELETE contacts/lists/{id}":
                    if (!account.Lists.Remove(id)) return Error(404, "document_not_found", "List ID does not exist");
                    foreach (var member in account.Contacts.Values) ((JArray)member["listIds"]).Where(l => (int)l == id).ToList().ForEach(l => l.Remove());
                    return Done(204);
                case "POST contacts/lists/{id}/contacts/add":
                case "POST contacts/lists/{id}/contacts/remove":
                    if (!account.Lists.ContainsKey(id)) return Error(404, "document_not_found", "List ID does not exist");
                    return Members(account, id, body, path[4] == "add");
                case "GET contacts/attributes":
                    return new KeyValuePair<int, JToken>(200, new JObject { ["attributes"] = new JArray(account.Attributes) });
                case "POST contacts/attributes/{name}/{name}":
                    if (account.Attributes.Any(a => (string)a["name"] == path[3].ToUpperInvariant())) return Error(400, "invalid_parameter", "Attribute name must be new and given with its category");
                    account.Attributes.Add(new JObject { ["name"] = path[3].ToUpperInvariant(), ["category"] = path[2], ["type"] = body["type"] ?? "text", ["enumeration"] = body["enumeration"], ["calculatedValue"] = body["value"] });
                    return Done(201);
                case "GET senders":
                    return new KeyValuePair<int, JToken>(200, new JObject { ["senders"] = new JArray(account.Senders.Values) });
                case "POST smtp/email":
                    return SendMail(account, body);
                case "GET smtp/templates":
                    return Page(account.Templates, "templates", query);
                case "POST smtp/templates":
                    if (string.IsNullOrEmpty((string)body["templateName"]) || string.IsNullOrEmpty((string)body["subject"])) return Error(400, "missing_parameter", "templateName and subject are required");
                    int templateId = ++account.LastId;
                    account.Templates.Add(new JObject { ["id"] = templateId, ["name"] = body["templateName"], ["subject"] = body["subject"], ["isActive"] = body["isActive"] ?? false,
                        ["sender"] = body["sender"], ["htmlContent"] = body["htmlContent"] });
                    return new KeyValuePair<int, JToken>(201, new JObject { ["id"] = templateId });
                case "GET emailCampaigns":
                    return Page(account.Campaigns.Values.Where(c => query["status"] == null || (string)c["status"] == query["status"]), "campaigns", query);
                case "POST emailCampaigns":
                    if (string.IsNullOrEmpty((string)body["name"]) || string.IsNullOrEmpty((string)body["sender"]?["email"])) return Error(400, "missing_parameter", "name and sender are required");
                    int campaignId = ++account.LastId;
                    body["id"] = campaignId;
                    body["status"] = "draft";
                    account.Campaigns[campaignId] = body;
                    AddSender(account, body["sender"]);
                    return new KeyValuePair<int, JToken>(201, new JObject { ["id"] = campaignId });
            }
            if (path[0] != "emailCampaigns" || !account.Campaigns.TryGetValue(id, out var campaign)) return Error(404, "document_not_found", "Campaign ID does not exist");
            switch (route)
            {
                case "GET emailCampaigns/{id}":
                    return new KeyValuePair<int, JToken>(200, campaign);
                case "POST emailCampaigns/{id}":
                    body.Remove("id");
                    campaign.Merge(body);
                    AddSender(account, campaign["sender"]);
                    return Done(204);
                case "PUT emailCampaigns/{id}/status":
                    campaign["status"] = body["status"];
                    return Done(204);
                // Sending here only marks the campaign as sent, stamps the date and counts the
                // contacts it would reach: those on one of its lists, not email-blacklisted and on
                // none of its exclusion lists. No mail goes out, whereas the real API sends the
                // campaign to those contacts.
                case "POST emailCampaigns/{id}/sendNow":
                    if ((string)campaign["status"] == "sent") return Error(400, "not_allowed", "Campaign already sent");
                    var lists = (campaign["recipients"]?["listIds"] ?? new JArray()).Select(l => (int)l).ToList();
                    var excluded = (campaign["recipients"]?["exclusionListIds"] ?? new JArray()).Select(l => (int)l).ToList();
                    campaign["status"] = "sent";
                    campaign["sentDate"] = DateTime.UtcNow.ToString("o");
                    campaign["recipientsCount"] = account.Contacts.Values.Count(c => !(bool)c["emailBlacklisted"] && c["listIds"].Any(l => lists.Contains((int)l)) && !c["listIds"].Any(l => excluded.Contains((int)l)));
                    return Done(204);
                // A test send here only appends the given recipients to the campaign's testSentTo
                // array, and nothing is mailed. The real API sends the test e-mail to those
                // addresses.
                case "POST emailCampaigns/{id}/sendTest":
                    var to = body["email"]?["to"] as JArray;
                    if (to == null || to.Count == 0 || to.Any(t => string.IsNullOrEmpty((string)t))) return Error(400, "invalid_parameter", "test recipients are missing");
                    ((JArray)(campaign["testSentTo"] ?? (campaign["testSentTo"] = new JArray()))).Add(to);
                    return Done(204);
                case "DELETE emailCampaigns/{id}":
                    account.Campaigns.Remove(id);
                    return Done(204);
            }
            return Error(404, "not_found", "Invalid route");
        }

        private static KeyValuePair<int, JToken> SaveContact(Account account, JObject body)
        {
            string email = (string)body["email"];
            if (string.IsNullOrWhiteSpace(email) || !email.Contains("@")) return Error(400, "invalid_parameter", "Invalid email address");
            var contact = FindContact(account, email);
            int status = 204;
            if (contact != null && (bool?)body["updateEnabled"] != true) return Error(400, "duplicate_parameter", "Contact already exist");
            if (contact == null)
            {
                int id = ++account.LastId;
                account.Contacts[id] = contact = new JObject { ["id"] = id, ["email"] = email, ["attributes"] = new JObject(), ["listIds"] = new JArray(),
                    ["emailBlacklisted"] = false, ["smsBlacklisted"] = false, ["createdAt"] = DateTime.UtcNow.ToString("o") };
                status = 201;
            }
            ((JObject)contact["attributes"]).Merge(body["attributes"] ?? new JObject());
            contact["emailBlacklisted"] = body["emailBlacklisted"] ?? contact["emailBlacklisted"];
            contact["smsBlacklisted"] = body["smsBlacklisted"] ?? contact["smsBlacklisted"];
            var lists = contact["listIds"].Select(l => (int)l).Union((body["listIds"] ?? new JArray()).Select(l => (int)l).Where(account.Lists.ContainsKey))
                .Except((body["unlinkListIds"] ?? new JArray()).Select(l => (int)l));
            contact["listIds"] = new JArray(lists);
            contact["modifiedAt"] = DateTime.UtcNow.ToString("o");
            return status == 201 ? new KeyValuePair<int, JToken>(201, new JObject { ["id"] = contact["id"] }) : Done(204);
        }

        private static KeyValuePair<int, JToken> Members(Account account, int listId, JObject body, bool add)
        {
            var wanted = (body["emails"] ?? new JArray()).Select(e => (string)e).Concat((body["ids"] ?? new JArray()).Select(i => i.ToString()));
            if (!add && (bool?)body["all"] == true) wanted = account.Contacts.Values.Where(c => c["listIds"].Any(l => (int)l == listId)).Select(c => (string)c["email"]);
            var success = new JArray();
            var failure = new JArray();
            foreach (string who in wanted.ToList())
            {
                var contact = FindContact(account, who);
                var lists = (JArray)contact?["listIds"];
                if (contact == null || add == lists.Any(l => (int)l == listId))
                {
                    failure.Add(who);
                    continue;
                }
                if (add) lists.Add(listId);
                else lists.Where(l => (int)l == listId).ToList().ForEach(l => l.Remove());
                success.Add(who);
            }
            if (success.Count == 0 && failure.Count == 0) return Error(400, "invalid_parameter", "No contacts given");
            return new KeyValuePair<int, JToken>(201, new JObject { ["contacts"] = new JObject { ["success"] = success, ["failure"] = failure } });
        }

        /// <summary>
        /// A transactional mail is only checked, given a made-up messageId and kept in the
        /// account's Mails. Nothing is delivered, whereas the real smtp/email route sends the
        /// message to its recipients.
        /// </summary>
        private static KeyValuePair<int, JToken> SendMail(Account account, JObject body)
        {
            var to = body["to"] as JArray;
            if (string.IsNullOrEmpty((string)body["sender"]?["email"])) return Error(400, "missing_parameter", "sender is missing");
            if (to == null || to.Count == 0 || to.Any(t => string.IsNullOrWhiteSpace((string)t["email"]) || !((string)t["email"]).Contains("@"))) return Error(400, "invalid_parameter", "email is not valid in to");
            if (body["templateId"] == null && (string.IsNullOrEmpty((string)body["subject"]) || body["htmlContent"] == null && body["textContent"] == null)) return Error(400, "missing_parameter", "subject and content, or templateId, are required");
            body["messageId"] = "<" + Guid.NewGuid().ToString("N") + "@smtp-relay.stand-in>";
            account.Mails.Add(body);
            AddSender(account, body["sender"]);
            return new KeyValuePair<int, JToken>(201, new JObject { ["messageId"] = body["messageId"] });
        }

        private static void AddSender(Account account, JToken sender)
        {
            string email = (string)sender?["email"];
            if (!string.IsNullOrEmpty(email) && !account.Senders.ContainsKey(email))
            {
                account.Senders[email] = new JObject { ["id"] = account.Senders.Count + 1, ["name"] = sender["name"], ["email"] = email, ["active"] = true };
            }
        }

        private static JObject FindContact(Account account, string idOrEmail)
        {
            return int.TryParse(idOrEmail, out var id) ? (account.Contacts.TryGetValue(id, out var contact) ? contact : null)
                : account.Contacts.Values.FirstOrDefault(c => string.Equals((string)c["email"], idOrEmail, StringComparison.OrdinalIgnoreCase));
        }

        private static Func<JObject, JObject> List(Account account) => list =>
        {
            var shown = (JObject)list.DeepClone();
            shown["uniqueSubscribers"] = account.Contacts.Values.Count(c => c["listIds"].Any(l => (int)l == (int)list["id"]));
            return shown;
        };

        private static KeyValuePair<int, JToken> Page(IEnumerable<JObject> items, string name, NameValueCollection query)
        {
            var all = items.ToList();
            int limit = int.TryParse(query["limit"], out var l) ? l : 50, offset = int.TryParse(query["offset"], out var o) ? o : 0;
            return new KeyValuePair<int, JToken>(200, new JObject { [name] = new JArray(all.Skip(offset).Take(limit)), ["count"] = all.Count });
        }

        private static KeyValuePair<int, JToken> Done(int status) => new KeyValuePair<int, JToken>(status, null);

        private static KeyValuePair<int, JToken> Error(int status, string code, string message)
        {
            return new KeyValuePair<int, JToken>(status, new JObject { ["code"] = code, ["message"] = message });
        }
    }
}
