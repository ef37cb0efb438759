// Stand-in for the MailChimp.Net package, which no registry here serves: MailChimpManager keeps each
// account's lists, members and campaigns in this process's memory, by API key. A key without its
// data-centre part ("key-us1") is refused, as the service refuses it. Only the members the callers use.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using MailChimp.Net.Core;
using MailChimp.Net.Models;

namespace MailChimp.Net
{
    public class MailChimpManager
    {
        internal class Account
        {
            public readonly Dictionary<string, (List List, Dictionary<string, Member> Members)> Lists = new Dictionary<string, (List, Dictionary<string, Member>)>();
            public readonly List<Campaign> Campaigns = new List<Campaign>();
        }

        static readonly Dictionary<string, Account> accounts = new Dictionary<string, Account>();
        readonly string apiKey;

        public ListLogic Lists => new ListLogic(this);
        public MemberLogic Members => new MemberLogic(this);
        public CampaignLogic Campaigns => new CampaignLogic(this);
        public ContentLogic Content => new ContentLogic(this);

        public MailChimpManager(string apiKey) => this.apiKey = apiKey;

        // Runs the request on the key's account, in the background as the package's calls are.
        internal Task<T> Run<T>(Func<Account, T> request) => Task.Run(() =>
        {
            if (apiKey == null || !System.Text.RegularExpressions.Regex.IsMatch(apiKey, @"^\w+-\w+$"))
                throw new MailChimpException("API Key Invalid", new List<MailChimpError>());
            lock (accounts)
            {
                if (!accounts.TryGetValue(apiKey, out Account account)) accounts[apiKey] = account = new Account();
                return request(account);
            }
        });

        internal static Dictionary<string, Member> ListMembers(Account account, string listId) => account.Lists.TryGetValue(listId ?? "", out var list)
            ? list.Members : throw new MailChimpException("The requested resource could not be found.", new List<MailChimpError> { new MailChimpError { Field = "list_id", Message = "No list " + listId } });
    }

    public class ListLogic
    {
        readonly MailChimpManager manager;
        internal ListLogic(MailChimpManager manager) => this.manager = manager;

        public Task<IEnumerable<List>> GetAllAsync() => manager.Run(a => a.Lists.Values.Select(l => l.List).ToList().AsEnumerable());

        public Task<List> AddOrUpdateAsync(List list) => manager.Run(a =>
        {
            list.Id = list.Id ?? Guid.NewGuid().ToString("N").Substring(0, 10);
            a.Lists[list.Id] = (list, a.Lists.TryGetValue(list.Id, out var old) ? old.Members : new Dictionary<string, Member>(StringComparer.OrdinalIgnoreCase));
            return list;
        });
    }

    public class MemberLogic
    {
        readonly MailChimpManager manager;
        internal MemberLogic(MailChimpManager manager) => this.manager = manager;

        public Task<bool> ExistsAsync(string listId, string emailAddress) => manager.Run(a => MailChimpManager.ListMembers(a, listId).ContainsKey(emailAddress));

        public Task<Member> AddOrUpdateAsync(string listId, Member member) => manager.Run(a => MailChimpManager.ListMembers(a, listId)[member.EmailAddress] = member);

        public Task DeleteAsync(string listId, string emailAddress) => manager.Run(a => MailChimpManager.ListMembers(a, listId).Remove(emailAddress));
    }

    public class CampaignLogic
    {
        readonly MailChimpManager manager;
        internal CampaignLogic(MailChimpManager manager) => this.manager = manager;

        public Task<IEnumerable<Campaign>> GetAllAsync() => manager.Run(a => a.Campaigns.ToList().AsEnumerable());

        public Task<Campaign> AddAsync(Campaign campaign) => manager.Run(a =>
        {
            MailChimpManager.ListMembers(a, campaign.Recipients?.ListId);
            if (string.IsNullOrWhiteSpace(campaign.Settings?.SubjectLine))
                throw new MailChimpException("Invalid Resource", new List<MailChimpError> { new MailChimpError { Field = "settings.subject_line", Message = "This value should not be blank." } });
            campaign.Id = Guid.NewGuid().ToString("N").Substring(0, 10);
            campaign.Status = "save";
            a.Campaigns.Add(campaign);
            return campaign;
        });

        // Sends to the list's subscribed members whose address is one of the segment's.
        public Task SendAsync(string campaignId) => manager.Run(a =>
        {
            Campaign campaign = a.Campaigns.Single(c => c.Id == campaignId);
            var segment = campaign.Recipients.SegmentOptions;
            campaign.EmailsSent = MailChimpManager.ListMembers(a, campaign.Recipients.ListId).Values.Count(m => m.Status == "subscribed"
                && (segment == null || segment.Conditions.Any(c => string.Equals(c.Value, m.EmailAddress, StringComparison.OrdinalIgnoreCase))));
            campaign.Status = "sent";
            return campaign;
        });
    }

    public class ContentLogic
    {
        readonly MailChimpManager manager;
        internal ContentLogic(MailChimpManager manager) => this.manager = manager;

        public Task<ContentRequest> AddOrUpdateAsync(string campaignId, ContentRequest content) => manager.Run(a => a.Campaigns.Single(c => c.Id == campaignId).Content = content);
    }
}

namespace MailChimp.Net.Core
{
    public class MailChimpException : Exception
    {
        public string Detail { get; }
        public List<MailChimpError> Errors { get; }

        public MailChimpException(string detail, List<MailChimpError> errors) : base(detail)
        {
            Detail = detail;
            Errors = errors;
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
