// Stand-in for Microsoft Graph and its login (Microsoft identity platform), which can't be reached here:
// an HttpListener on 127.0.0.1 that issues tokens (POST {tenant}/oauth2/v2.0/token), keeps contacts and
// events in memory for the holders of those tokens (v1.0/me/contacts, with @odata.count for $count=true,
// v1.0/me/events) and answers v1.0/$batch by running each sub-request (POST, PATCH, DELETE by id). Its sign-in
// page ({tenant}/oauth2/v2.0/authorize) names the application and the permissions asked; signing in sends the
// browser back to the redirect URI with a code that the token endpoint exchanges once (grant authorization_code).
// v1.0/applications/{id} reads and updates (PATCH) an application's registration, its web redirect URIs kept in memory.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.Stubs.Graph
{
    public class GraphStandIn : ListenerStandIn
    {
        private readonly HashSet<string> tokens = new HashSet<string>();
        private readonly HashSet<string> codes = new HashSet<string>();
        private readonly Dictionary<string, JObject> applications = new Dictionary<string, JObject>();
        private readonly Dictionary<string, Dictionary<string, JObject>> items = new Dictionary<string, Dictionary<string, JObject>>
        {
            { "contacts", new Dictionary<string, JObject>() }, { "events", new Dictionary<string, JObject>() }
        };

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:5081/.</summary>
        public GraphStandIn(string prefix)
        {
            Listen(prefix);
        }

        /// <summary>The stored contact or event of that id, or null.</summary>
        public JObject Item(string resource, string id)
        {
            lock (items) { return items[resource].TryGetValue(id, out var item) ? item : null; }
        }

        protected override void Answer(HttpListenerContext context)
        {
            var request = context.Request;
            string body = new StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd();
            string path = request.Url.AbsolutePath;
            if (path.EndsWith("/oauth2/v2.0/authorize") && request.HttpMethod == "POST")
            {
                SignedIn(context.Response, Form(body));
                return;
            }
            if (path.EndsWith("/oauth2/v2.0/authorize"))
            {
                SignIn(context);
                return;
            }
            KeyValuePair<int, JToken> answer;
            lock (items)
            {
                if (path.EndsWith("/oauth2/v2.0/token")) answer = Token(Form(body));
                else if (!path.StartsWith("/v1.0/")) answer = Error(404, "Not found");
                else if (!tokens.Contains((request.Headers["Authorization"] ?? "").Replace("Bearer ", ""))) answer = Error(401, "Access token is missing or invalid");
                else if (path == "/v1.0/$batch" && request.HttpMethod == "POST") answer = Batch(JObject.Parse(body));
                else if (path.StartsWith("/v1.0/applications/")) answer = Application(request.HttpMethod, path.Substring(19), body);
                else answer = Run(request.HttpMethod, path.Substring(5), null, request.QueryString);
            }
            context.Response.StatusCode = answer.Key;
            Reply(context.Response, "application/json", answer.Value?.ToString() ?? "");
        }

        private KeyValuePair<int, JToken> Token(Dictionary<string, string> form)
        {
            form.TryGetValue("grant_type", out var grant);
            form.TryGetValue("refresh_token", out var refresh);
            form.TryGetValue("scope", out var scope);
            form.TryGetValue("code", out var code);
            if (grant != "client_credentials" && !(grant == "refresh_token" && !string.IsNullOrEmpty(refresh)) && !(grant == "authorization_code" && code != null && codes.Remove(code)))
            {
                return new KeyValuePair<int, JToken>(400, new JObject { ["error"] = "invalid_grant", ["error_description"] = "Unknown grant, code or refresh token" });
            }
            string token = Guid.NewGuid().ToString("N");
            tokens.Add(token);
            return new KeyValuePair<int, JToken>(200, new JObject
            {
                ["token_type"] = "Bearer", ["scope"] = scope, ["expires_in"] = 3600,
                ["access_token"] = token, ["refresh_token"] = Guid.NewGuid().ToString("N")
            });
        }

        /// <summary>The sign-in page: the application and the permissions it asks for, and a form that signs in with its redirect URI and state.</summary>
        private static void SignIn(HttpListenerContext context)
        {
            var query = context.Request.QueryString;
            Reply(context.Response, "text/html", "<html><body><h1>Sign in</h1><p>" + WebUtility.HtmlEncode(query["client_id"]) + " asks for: " + WebUtility.HtmlEncode(query["scope"])
                + "</p><form method=\"post\"><input name=\"login_hint\"><input type=\"hidden\" name=\"redirect_uri\" value=\"" + WebUtility.HtmlEncode(query["redirect_uri"])
                + "\"><input type=\"hidden\" name=\"state\" value=\"" + WebUtility.HtmlEncode(query["state"]) + "\"><button>Sign in</button></form></body></html>");
        }

        /// <summary>Signed in: back to the redirect URI with a new code and the state it was given, in the query (response_mode query).</summary>
        private void SignedIn(HttpListenerResponse response, Dictionary<string, string> form)
        {
            string code = Guid.NewGuid().ToString("N");
            lock (items)
            {
                codes.Add(code);
            }
            form.TryGetValue("state", out var state);
            response.Redirect(form["redirect_uri"] + "?code=" + code + "&state=" + WebUtility.UrlEncode(state));
            response.Close();
        }

        /// <summary>The fields of a form's body (application/x-www-form-urlencoded).</summary>
        private static Dictionary<string, string> Form(string body)
        {
            return body.Split('&').Select(p => p.Split('=')).ToDictionary(p => WebUtility.UrlDecode(p[0]), p => p.Length > 1 ? WebUtility.UrlDecode(p[1]) : "");
        }

        /// <summary>An application's registration, with no redirect URIs until a PATCH gives its web part.</summary>
        private KeyValuePair<int, JToken> Application(string method, string id, string body)
        {
            if (!applications.TryGetValue(id, out var application))
            {
                application = applications[id] = new JObject { ["id"] = id, ["web"] = new JObject { ["redirectUris"] = new JArray() } };
            }
            if (method == "GET") return new KeyValuePair<int, JToken>(200, application);
            if (method != "PATCH") return Error(405, "Method not allowed");
            application.Merge(JObject.Parse(body), new JsonMergeSettings { MergeArrayHandling = MergeArrayHandling.Replace });
            return new KeyValuePair<int, JToken>(204, null);
        }

        private KeyValuePair<int, JToken> Batch(JObject batch)
        {
            var responses = new JArray();
            foreach (JObject sub in batch["requests"])
            {
                var answer = Run((string)sub["method"], (string)sub["url"], sub["body"] as JObject, new NameValueCollection());
                responses.Add(new JObject { ["id"] = sub["id"], ["status"] = answer.Key, ["body"] = answer.Value });
            }
            return new KeyValuePair<int, JToken>(200, new JObject { ["responses"] = responses });
        }

        /// <summary>One call on /me/{contacts|events}[/{id}]; path starts after /v1.0. A list with $count=true holds @odata.count.</summary>
        private KeyValuePair<int, JToken> Run(string method, string path, JObject body, NameValueCollection query)
        {
            var parts = path.Trim('/').Split('/');
            if (parts.Length < 2 || parts[0] != "me" || !items.TryGetValue(parts[1], out var store)) return Error(404, "Resource not found");
            string id = parts.Length > 2 ? parts[2] : null;
            if (method == "GET" && id == null)
            {
                int skip = int.TryParse(query["$skip"], out var s) ? s : 0, top = int.TryParse(query["$top"], out var t) ? t : 10;
                var list = new JObject { ["value"] = new JArray(store.Values.Skip(skip).Take(top)) };
                if (query["$count"] == "true") list["@odata.count"] = store.Count;
                return new KeyValuePair<int, JToken>(200, list);
            }
            if (method == "POST" && id == null)
            {
                body = (JObject)body.DeepClone();
                body["id"] = Guid.NewGuid().ToString("N");
                store[(string)body["id"]] = body;
                return new KeyValuePair<int, JToken>(201, body);
            }
            if (id == null || !store.TryGetValue(id, out var item)) return Error(404, "The specified object was not found in the store.");
            if (method == "GET") return new KeyValuePair<int, JToken>(200, item);
            if (method == "DELETE")
            {
                store.Remove(id);
                return new KeyValuePair<int, JToken>(204, null);
            }
            if (method != "PATCH") return Error(405, "Method not allowed");
            body.Remove("id");
            item.Merge(body);
            return new KeyValuePair<int, JToken>(200, item);
        }

        private static KeyValuePair<int, JToken> Error(int status, string message)
        {
            return new KeyValuePair<int, JToken>(status, new JObject { ["error"] = new JObject { ["code"] = status.ToString(), ["message"] = message } });
        }
    }
}
