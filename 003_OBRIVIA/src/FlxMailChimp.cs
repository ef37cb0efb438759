// OBRIVIA's MailChimp integration, over MailChimp.Net (a stand-in in stubs/MailChimp, as no registry here
// serves it). The account is the API key of sysMailChimp_Setting 'apikey'.
using System;
using System.Linq;
using MailChimp.Net;
using MailChimp.Net.Models;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;
using static OBRIVIA.Processing.ProcessManager;

namespace OBRIVIA
{
    public static class FlxMailChimp
    {
        static MailChimpManager Manager(ProcessHelper ret) =>
            new MailChimpManager(Convert.ToString(new EntityObject("sysMailChimp_Setting", "SettingName='apikey'", ret.ConfToken)["Value"]));

        /// <summary>Connects the account: its lists become the rows of MailChimp_Lists. False when the service refuses the key.</summary>
        public static bool MailChimpIntegration(ProcessHelper ret)
        {
            try
            {
                var lists = Manager(ret).Lists.GetAllAsync().Result;
                var dm = new DataManager("ConfConnectionString");
                bool done = dm.ExecuteSql("delete from MailChimp_Lists")
                    && lists.All(l => dm.ExecuteSql("insert into MailChimp_Lists (Id, Name) values (@Id, @Name)", new BaseCollection { { "@Id", l.Id }, { "@Name", l.Name } }));
                dm.Close();
                return done;
            }
            catch (AggregateException e)
            {
                ret.LastException = e.InnerException;
                return false;
            }
        }

        /// <summary>Adds or updates each contact (sysMailChimp_Contact rows) as a member of the list.</summary>
        public static void UploadPotentialContacts(EntityCollection contacts, ProcessHelper ret, string listId)
        {
            var manager = Manager(ret);
            foreach (EntityObject contact in contacts)
            {
                manager.Members.AddOrUpdateAsync(listId, new Member
                {
                    EmailAddress = Convert.ToString(contact["EmailAddress"]),
                    Status = Convert.ToString(contact["Status"]),
                    MergeFields = { { "FNAME", Convert.ToString(contact["Fname"]) }, { "LNAME", Convert.ToString(contact["LName"]) } }
                }).Wait();
            }
        }

        public static void DeleteContactFromList(EntityObject contact, ProcessHelper ret, string listId) =>
            Manager(ret).Members.DeleteAsync(listId, Convert.ToString(contact["EmailAddress"])).Wait();

        /// <summary>Creates the campaign for the list's members that are the segment's contacts (crm_Listas_Contactos rows, through MailChimp_Contacts), and sends it.</summary>
        public static void SendCampaignWithSegment(EntityCollection segment, ProcessHelper ret, string subject, object previewText, string title, string type, object folder,
            string listId, string fromName, string replyTo, object template, object html, object plainText)
        {
            var manager = Manager(ret);
            var dm = new DataManager("ConfConnectionString");
            var conditions = segment.Select(row => new Condition { Field = "EMAIL",
                Value = Convert.ToString(dm.GetValue("select EmailAddress from MailChimp_Contacts where ObjectId = @Id", new BaseCollection { { "@Id", Convert.ToString(row["IdContacto"]) } })) }).ToList();
            dm.Close();
            Campaign campaign = manager.Campaigns.AddAsync(new Campaign
            {
                Type = type,
                Recipients = new Recipient { ListId = listId, SegmentOptions = new SegmentOptions { Conditions = conditions } },
                Settings = new Setting { SubjectLine = subject, PreviewText = Convert.ToString(previewText), Title = title, FromName = fromName, ReplyTo = replyTo,
                    FolderId = Convert.ToString(folder), TemplateId = Convert.ToString(template) }
            }).Result;
            manager.Content.AddOrUpdateAsync(campaign.Id, new ContentRequest { Html = Convert.ToString(html), PlainText = Convert.ToString(plainText) }).Wait();
            manager.Campaigns.SendAsync(campaign.Id).Wait();
        }
    }
}
