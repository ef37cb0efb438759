// Stand-in for the MailChimp Marketing API (3.0), which can't be reached here: an HttpListener on 127.0.0.1 that
// keeps, for each API key (the password of the request's Basic authorization), its lists, their members (by
// subscriber hash) and its campaigns, in memory. As at MailChimp, a list is made in the account from outside the
// program (POST /3.0/lists with its name; the answer holds its id) and its id given to the CRM. It serves the
// routes the MailChimp.Net stand-in calls: lists, lists/{id}/members[/{hash}], campaigns, campaigns/{id}/content
// and campaigns/{id}/actions/send, which sends to the list's subscribed members that the segment names.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.Stubs.MailChimp
{
    public class MailChimpStandIn : ListenerStandIn
    {
        private static readonly string[] Names = { "lists", "members", "campaigns", "content", "actions", "send" };
        private readonly Dictionary<string, Account> accounts = new Dictionary<string, Account>();

        /// <summary>One account's data: its lists, each list's members by subscriber hash, its campaigns.</summary>
        private class Account
        {
            public readonly Dictionary<string, JObject> Lists = new Dictionary<string, JObject>();
            public readonly Dictionary<string, Dictionary<string, JObject>> Members = new Dictionary<string, Dictionary<string, JObject>>();
            public readonly Dictionary<string, JObject> Campaigns = new Dictionary<string, JObject>();
        }

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:5096/.</summary>
        public MailChimpStandIn(string prefix)
        {
            Listen(prefix);
        }

        protected override void Answer(HttpListenerContext context)
        {
            var request = context.Request;
            string body = new StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd();
            string authorization = request.Headers["Authorization"] ?? "";
            KeyValuePair<int, JToken> answer;
            try
            {
                string key = authorization.StartsWith("Basic ") ? Encoding.UTF8.GetString(Convert.FromBase64String(authorization.Substring(6))).Split(':').Last() : "";
                if (key == "") answer = Error(401, "API Key Missing", "Your request did not include an API key.");
                else if (!request.Url.AbsolutePath.StartsWith("/3.0/")) answer = NotFound();
                else
                {
                    Account account;
                    lock (accounts)
                    {
                        // Any key not seen before gets a new, empty account here, whereas
                        // MailChimp answers a key it never issued with 401 API Key Invalid, so a
                        // wrong key shows up as an account with no lists rather than as an error.
                        if (!accounts.TryGetValue(key, out account))
                        {
                            accounts[key] = account = new Account();
                        }
                    }
                    lock (account)
                    {
                        answer = Run(account, request.HttpMethod, request.Url.AbsolutePath.Substring(5).Trim('/').Split('/').Select(Uri.UnescapeDataString).ToArray(),
                            body.Trim() == "" ? new JObject() : JObject.Parse(body));
                    }
                }
            }
            catch (Exception e)
            {
                answer = Error(400, "Bad Request", e.Message);
            }
            context.Response.StatusCode = answer.Key;
            Reply(context.Response, "application/json", answer.Value?.ToString() ?? "");
        }

        private static KeyValuePair<int, JToken> Run(Account account, string method, string[] path, JObject body)
        {
            string route = method + " " + string.Join("/", path.Select(part => Names.Contains(part) ? part : "{id}"));
            switch (route)
            {
                case "GET lists":
                    return Ok(new JObject { ["lists"] = new JArray(account.Lists.Values), ["total_items"] = account.Lists.Count });
                case "POST lists":
                    // Only name is checked here, whereas the API also requires contact,
                    // permission_reminder, campaign_defaults and email_type_option to create a
                    // list.
                    if (string.IsNullOrWhiteSpace((string)body["name"])) return Error(400, "Invalid Resource", "The resource submitted could not be validated.", "name");
                    body["id"] = Guid.NewGuid().ToString("N").Substring(0, 10);
                    account.Lists[(string)body["id"]] = body;
                    account.Members[(string)body["id"]] = new Dictionary<string, JObject>();
                    return Ok(body);
                case "GET campaigns":
                    return Ok(new JObject { ["campaigns"] = new JArray(account.Campaigns.Values), ["total_items"] = account.Campaigns.Count });
                case "POST campaigns":
                    if (!account.Lists.ContainsKey((string)body["recipients"]?["list_id"] ?? "")) return NotFound();
                    if (string.IsNullOrWhiteSpace((string)body["settings"]?["subject_line"])) return Error(400, "Invalid Resource", "The resource submitted could not be validated.", "settings.subject_line");
                    body["id"] = Guid.NewGuid().ToString("N").Substring(0, 10);
                    body["status"] = "save";
                    body["emails_sent"] = 0;
                    account.Campaigns[(string)body["id"]] = body;
                    return Ok(body);
            }
            if (path.Length > 1 && path[0] == "lists" && account.Members.TryGetValue(path[1], out var members))
            {
                JObject member = null;
                bool known = path.Length == 4 && members.TryGetValue(path[3], out member);
                switch (route)
                {
                    case "GET lists/{id}/members":
                        // Every member comes back in one answer, whereas the API pages this
                        // collection (ten by default, through count and offset).
                        return Ok(new JObject { ["members"] = new JArray(members.Values), ["total_items"] = members.Count });
                    case "GET lists/{id}/members/{id}":
                        return known ? Ok(member) : NotFound();
                    case "PUT lists/{id}/members/{id}":
                        // A new member is stored without status_if_new, which the API requires of
                        // a PUT that creates a member, and the stored status is whatever the body
                        // gave.
                        if (string.IsNullOrWhiteSpace((string)body["email_address"])) return Error(400, "Invalid Resource", "The resource submitted could not be validated.", "email_address");
                        body["id"] = path[3];
                        body["list_id"] = path[1];
                        members[path[3]] = body;
                        return Ok(body);
                    case "DELETE lists/{id}/members/{id}":
                        return members.Remove(path[3]) ? new KeyValuePair<int, JToken>(204, null) : NotFound();
                }
            }
            if (path.Length > 1 && path[0] == "campaigns" && account.Campaigns.TryGetValue(path[1], out var campaign))
            {
                switch (route)
                {
                    case "PUT campaigns/{id}/content":
                        campaign["content"] = body;
                        return Ok(body);
                    case "POST campaigns/{id}/actions/send":
                        // Only each condition's value is read, matched against the member's
                        // address; the API's field and operator are ignored, and no e-mail is
                        // sent.
                        var conditions = campaign["recipients"]["segment_opts"]?["conditions"]?.Select(c => ((string)c["value"]).ToLowerInvariant()).ToList();
                        campaign["emails_sent"] = account.Members[(string)campaign["recipients"]["list_id"]].Values.Count(m => (string)m["status"] == "subscribed"
                            && (conditions == null || conditions.Contains(((string)m["email_address"]).ToLowerInvariant())));
                        campaign["status"] = "sent";
                        return new KeyValuePair<int, JToken>(204, null);
                }
            }
            return NotFound();
        }

        private static KeyValuePair<int, JToken> Ok(JToken body) => new KeyValuePair<int, JToken>(200, body);

        private static KeyValuePair<int, JToken> NotFound() => Error(404, "Resource Not Found", "The requested resource could not be found.");

        /// <summary>The API's problem document; a field named is given as the error of a blank value.</summary>
        private static KeyValuePair<int, JToken> Error(int status, string title, string detail, string field = null)
        {
            var errors = new JArray();
            if (field != null)
            {
                errors.Add(new JObject { ["field"] = field, ["message"] = "This value should not be blank." });
            }
            return new KeyValuePair<int, JToken>(status, new JObject { ["title"] = title, ["status"] = status, ["detail"] = detail, ["errors"] = errors });
        }
    }
}
