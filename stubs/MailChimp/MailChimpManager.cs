// Stand-in for the MailChimp.Net package, which no registry here serves: as the package does, MailChimpManager
// sends each call to the MailChimp API (3.0) of the key's data centre (https://{dc}.api.mailchimp.com for a key
// "key-{dc}"), with the key as Basic authorization, in the background; an answer that is not a success becomes a
// MailChimpException with the API's detail and errors. A key without its data centre is refused, as the service
// refuses it. A run routes the address to the MailChimp stand-in (stubs/Routing, MailChimpStandIn). Only the
// members the callers use.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using MailChimp.Net.Core;
using MailChimp.Net.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;

namespace MailChimp.Net
{
    /// <summary>
    /// Every call on Lists, Members, Campaigns or Content goes through a new logic object that
    /// holds this manager, and then through Call inside Task.Run, so a refused key, an API error or
    /// a failed request shows up only when the task is awaited. Request bodies are written with
    /// snake_case names and without null values, and answers are read back with the same settings.
    /// Members are addressed by the hash of their address, so mixed-case forms of one address reach
    /// the same member.
    /// </summary>
    public class MailChimpManager
    {
        internal static readonly JsonSerializer Json = JsonSerializer.Create(new JsonSerializerSettings
        {
            ContractResolver = new DefaultContractResolver { NamingStrategy = new SnakeCaseNamingStrategy() },
            NullValueHandling = NullValueHandling.Ignore
        });
        readonly string apiKey;

        public ListLogic Lists => new ListLogic(this);
        public MemberLogic Members => new MemberLogic(this);
        public CampaignLogic Campaigns => new CampaignLogic(this);
        public ContentLogic Content => new ContentLogic(this);

        public MailChimpManager(string apiKey) => this.apiKey = apiKey;

        // Runs the request in the background, as the package's calls are.
        internal Task<T> Run<T>(Func<T> request) => Task.Run(request);

        // Sends one request to the API and answers its JSON (null when empty).
        internal JToken Call(string method, string path, object body = null)
        {
            if (apiKey == null || !System.Text.RegularExpressions.Regex.IsMatch(apiKey, @"^\w+-\w+$"))
                throw new MailChimpException("API Key Invalid", new List<MailChimpError>(), 401);
            using (var client = new WebClient { Encoding = Encoding.UTF8 })
            {
                client.Headers[HttpRequestHeader.Authorization] = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes("anystring:" + apiKey));
                client.Headers[HttpRequestHeader.ContentType] = "application/json";
                string address = "https://" + apiKey.Split('-')[1] + ".api.mailchimp.com/3.0/" + path;
                try
                {
                    string answer = method == "GET" ? client.DownloadString(address) : client.UploadString(address, method, body == null ? "" : JObject.FromObject(body, Json).ToString());
                    return answer == "" ? null : JToken.Parse(answer);
                }
                catch (WebException e) when (e.Response != null)
                {
                    JObject problem = JObject.Parse(new StreamReader(e.Response.GetResponseStream()).ReadToEnd());
                    throw new MailChimpException((string)problem["detail"], problem["errors"].ToObject<List<MailChimpError>>(Json), (int)problem["status"]);
                }
            }
        }

        // A member's id at the API: the MD5 of the lower-case address.
        internal static string Hash(string emailAddress)
        {
            using (var md5 = MD5.Create())
            {
                return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(emailAddress.ToLowerInvariant())).Select(b => b.ToString("x2")));
            }
        }
    }

    public class ListLogic
    {
        readonly MailChimpManager manager;
        internal ListLogic(MailChimpManager manager) => this.manager = manager;

        public Task<IEnumerable<List>> GetAllAsync() => manager.Run(() => manager.Call("GET", "lists")["lists"].ToObject<IEnumerable<List>>(MailChimpManager.Json));

        public Task<List> AddOrUpdateAsync(List list) => manager.Run(() => manager.Call("POST", "lists", list).ToObject<List>(MailChimpManager.Json));
    }

    public class MemberLogic
    {
        readonly MailChimpManager manager;
        internal MemberLogic(MailChimpManager manager) => this.manager = manager;

        public Task<bool> ExistsAsync(string listId, string emailAddress) => manager.Run(() =>
        {
            try
            {
                return manager.Call("GET", "lists/" + listId + "/members/" + MailChimpManager.Hash(emailAddress)) != null;
            }
            catch (MailChimpException e) when (e.Status == 404)
            {
                return false;
            }
        });

        public Task<Member> AddOrUpdateAsync(string listId, Member member) => manager.Run(() =>
            manager.Call("PUT", "lists/" + listId + "/members/" + MailChimpManager.Hash(member.EmailAddress), member).ToObject<Member>(MailChimpManager.Json));

        public Task DeleteAsync(string listId, string emailAddress) => manager.Run(() => manager.Call("DELETE", "lists/" + listId + "/members/" + MailChimpManager.Hash(emailAddress)));
    }

    public class CampaignLogic
    {
        readonly MailChimpManager manager;
        internal CampaignLogic(MailChimpManager manager) => this.manager = manager;

        public Task<IEnumerable<Campaign>> GetAllAsync() => manager.Run(() => manager.Call("GET", "campaigns")["campaigns"].ToObject<IEnumerable<Campaign>>(MailChimpManager.Json));

        public Task<Campaign> AddAsync(Campaign campaign) => manager.Run(() => manager.Call("POST", "campaigns", campaign).ToObject<Campaign>(MailChimpManager.Json));

        public Task SendAsync(string campaignId) => manager.Run(() => manager.Call("POST", "campaigns/" + campaignId + "/actions/send"));
    }

    public class ContentLogic
    {
        readonly MailChimpManager manager;
        internal ContentLogic(MailChimpManager manager) => this.manager = manager;

        public Task<ContentRequest> AddOrUpdateAsync(string campaignId, ContentRequest content) => manager.Run(() =>
            manager.Call("PUT", "campaigns/" + campaignId + "/content", content).ToObject<ContentRequest>(MailChimpManager.Json));
    }
}

namespace MailChimp.Net.Core
{
    public class MailChimpException : Exception
    {
        public string Detail { get; }
        public List<MailChimpError> Errors { get; }
        public int Status { get; }

        public MailChimpException(string detail, List<MailChimpError> errors, int status) : base(detail)
        {
            Detail = detail;
            Errors = errors;
            Status = status;
        }
    }
}

namespace MailChimp.Net.Models
{
    public class MailChimpError
    {
        public string Field { get; set; }
        public string Message { get; set; }
    }

    public class List
    {
        public string Id { get; set; }
        public string Name { get; set; }
    }

    public class Member
    {
        public string EmailAddress { get; set; }
        public string Status { get; set; }
        public Dictionary<string, object> MergeFields { get; set; } = new Dictionary<string, object>();
    }

    public class Campaign
    {
        public string Id { get; set; }
        public string Type { get; set; }
        public string Status { get; set; }
        public int EmailsSent { get; set; }
        public Recipient Recipients { get; set; }
        public Setting Settings { get; set; }
        public ContentRequest Content { get; set; }
    }

    public class Recipient
    {
        public string ListId { get; set; }
        [Newtonsoft.Json.JsonProperty("segment_opts")]
        public SegmentOptions SegmentOptions { get; set; }
    }

    public class SegmentOptions
    {
        public List<Condition> Conditions { get; set; } = new List<Condition>();
    }

    public class Condition
    {
        public string Field { get; set; }
        public string Value { get; set; }
    }

    public class Setting
    {
        public string SubjectLine { get; set; }
        public string PreviewText { get; set; }
        public string Title { get; set; }
        public string FromName { get; set; }
        public string ReplyTo { get; set; }
        public string FolderId { get; set; }
        public string TemplateId { get; set; }
    }

    public class ContentRequest
    {
        public string Html { get; set; }
        public string PlainText { get; set; }
    }
}
