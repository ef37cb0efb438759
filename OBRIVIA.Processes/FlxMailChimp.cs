// OBRIVIA's MailChimp integration, over MailChimp.Net (a stand-in in stubs/MailChimp, as no registry here
// serves it). The account is the API key of sysMailChimp_Setting 'apikey'.
using System;
using System.Collections.Generic;
using MailChimp.Net;
using MailChimp.Net.Models;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;
using static OBRIVIA.Processing.ProcessManager;

namespace OBRIVIA
{
    /// <summary>
    /// Every call builds its own manager from the stored key, so the class keeps no state between
    /// calls and a changed key takes effect on the next call.
    /// </summary>
    public static class FlxMailChimp
    {
        /// <summary>
        /// Reads the sysMailChimp_Setting row whose SettingName is 'apikey' through the caller's
        /// ConfToken, then passes that row's Value, as text, to the manager; each public method
        /// calls this once.
        /// </summary>
        private static MailChimpManager Manager(ProcessHelper ret)
        {
            EntityObject setting = new EntityObject("sysMailChimp_Setting", "SettingName='apikey'", ret.ConfToken);
            return new MailChimpManager(Convert.ToString(setting["Value"]));
        }

        /// <summary>Connects the account: its lists become the rows of MailChimp_Lists. False when the service refuses the key.</summary>
        public static bool MailChimpIntegration(ProcessHelper ret)
        {
            try
            {
                // Result blocks until the lists arrive, and a failure from the service comes out
                // wrapped in an AggregateException, which the catch below unwraps.
                var lists = Manager(ret).Lists.GetAllAsync().Result;
                DataManager dm = new DataManager("ConfConnectionString");
                // The table is emptied before the inserts, so afterwards it holds only the lists
                // fetched now; if the fetch above throws, this line is not reached and the old
                // rows stay.
                bool done = dm.ExecuteSql("delete from MailChimp_Lists");
                foreach (var list in lists)
                {
                    // Once a statement reports failure, the remaining lists are skipped and that
                    // false becomes the result; with no lists at all, the result is the outcome of
                    // the delete.
                    if (!done)
                    {
                        break;
                    }
                    BaseCollection values = new BaseCollection { { "@Id", list.Id }, { "@Name", list.Name } };
                    // Id and Name go in as parameters, and done carries this insert's outcome into
                    // the next pass of the loop.
                    done = dm.ExecuteSql("insert into MailChimp_Lists (Id, Name) values (@Id, @Name)", values);
                }
                dm.Close();
                return done;
            }
            catch (AggregateException e)
            {
                // The inner exception, which is the service's own error, is kept instead of the
                // wrapper; exceptions of other types are not caught here and reach the caller.
                ret.LastException = e.InnerException;
                return false;
            }
        }

        /// <summary>Adds or updates each contact (sysMailChimp_Contact rows) as a member of the list.</summary>
        public static void UploadPotentialContacts(EntityCollection contacts, ProcessHelper ret, string listId)
        {
            // One manager serves every contact in the collection.
            MailChimpManager manager = Manager(ret);
            foreach (EntityObject contact in contacts)
            {
                Member member = new Member
                {
                    EmailAddress = Convert.ToString(contact["EmailAddress"]),
                    Status = Convert.ToString(contact["Status"])
                };
                // The merge-field keys are FNAME and LNAME, filled from the row's Fname and LName
                // columns.
                member.MergeFields.Add("FNAME", Convert.ToString(contact["Fname"]));
                member.MergeFields.Add("LNAME", Convert.ToString(contact["LName"]));
                // Wait finishes each upsert before the next one starts; a failure throws out of
                // the loop, so contacts before it are already in the list and later ones are not
                // sent.
                manager.Members.AddOrUpdateAsync(listId, member).Wait();
            }
        }

        public static void DeleteContactFromList(EntityObject contact, ProcessHelper ret, string listId)
        {
            // The member is found by the contact's EmailAddress, and Wait hands a failed delete to
            // the caller as an exception.
            Manager(ret).Members.DeleteAsync(listId, Convert.ToString(contact["EmailAddress"])).Wait();
        }

        /// <summary>Creates the campaign for the list's members that are the segment's contacts (crm_Listas_Contactos rows, through MailChimp_Contacts), and sends it.</summary>
        public static void SendCampaignWithSegment(EntityCollection segment, ProcessHelper ret, string subject, object previewText, string title, string type, object folder,
            string listId, string fromName, string replyTo, object template, object html, object plainText)
        {
            MailChimpManager manager = Manager(ret);
            DataManager dm = new DataManager("ConfConnectionString");
            List<Condition> conditions = new List<Condition>();
            // Each segment row's IdContacto is looked up in MailChimp_Contacts by ObjectId, and
            // its EmailAddress becomes one EMAIL condition, so the segment has one condition per
            // row.
            foreach (var row in segment)
            {
                BaseCollection values = new BaseCollection { { "@Id", Convert.ToString(row["IdContacto"]) } };
                string email = Convert.ToString(dm.GetValue("select EmailAddress from MailChimp_Contacts where ObjectId = @Id", values));
                conditions.Add(new Condition { Field = "EMAIL", Value = email });
            }
            // The connection is closed before any call to the service.
            dm.Close();
            // The object parameters are turned into strings with Convert.ToString, which gives an
            // empty string for a null argument.
            Campaign campaign = new Campaign
            {
                Type = type,
                Recipients = new Recipient
                {
                    ListId = listId,
                    SegmentOptions = new SegmentOptions { Conditions = conditions }
                },
                Settings = new Setting
                {
                    SubjectLine = subject,
                    PreviewText = Convert.ToString(previewText),
                    Title = title,
                    FromName = fromName,
                    ReplyTo = replyTo,
                    FolderId = Convert.ToString(folder),
                    TemplateId = Convert.ToString(template)
                }
            };
            // The Id of the created campaign, returned by AddAsync, is what the content and send
            // calls below need.
            campaign = manager.Campaigns.AddAsync(campaign).Result;
            ContentRequest content = new ContentRequest { Html = Convert.ToString(html), PlainText = Convert.ToString(plainText) };
            manager.Content.AddOrUpdateAsync(campaign.Id, content).Wait();
            // The campaign is sent right after its content is stored; each step waits for the one
            // before.
            manager.Campaigns.SendAsync(campaign.Id).Wait();
        }
    }
}
