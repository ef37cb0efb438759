/*
 * Tests Chatter posting, listing, editing and deleting messages, and the mention candidates, on
 * opportunity -21 of crm_Oportunidad in DataConnectionString. MailPickup starts once for the
 * class, and before each test an admin session is opened and the message and chatter rows of that
 * object are deleted, so every test starts with no messages. Post runs Chatter.SetMessage inside
 * MailPickup.WithAppConfig, and the tests read the mail it catches as .eml files in
 * MailPickup.Folder.
 */
using File = System.IO.File;
using System;
using System.IO;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.UI;

namespace OBRIVIA.Tests
{
    /// <summary>Chatter on opportunity -21 (db/74_documents.sql: SConfiguration_L lets users be mentioned and mailed).</summary>
    [TestClass]
    public class ChatterTests
    {
        private static readonly DataManager Data = new DataManager("DataConnectionString");

        [ClassInitialize]
        public static void StartSmtp(TestContext context) => MailPickup.Start();

        [TestInitialize]
        public void NoMessages()
        {
            Session.LogIn("admin");
            // Deleting every row with a parent message removes every reply, whatever object it
            // belongs to.
            Data.ExecuteSql("delete from TelnovikInternal_MessageData where DestinationObjectId = '-21' or DestinationParentMessage is not null");
            Data.ExecuteSql("delete from TelnovikInternal_GenericChatter where DestinationObjectName = 'crm_Oportunidad'");
        }

        private static Chatter.MessageResult Post(string content, Guid? parent = null, Chatter.Attachment[] attachments = null, string mentions = "[]")
        {
            // The content is passed twice, once as the content argument and once as a later
            // argument, while the mentions go as a JSON string.
            return MailPickup.WithAppConfig(() => Chatter.SetMessage("crm_Oportunidad", "-21", parent, content, attachments, content, mentions, "#op"));
        }

        [TestMethod]
        public void APostedMessageKeepsItsAttachmentAndNotifiesAndMailsTheMentionedUser()
        {
            // The GUID keeps the content unique, which the Single lookups by content below need,
            // since they would throw on a second match.
            var message = Post("Review the offer " + Guid.NewGuid(), attachments: new[] { new Chatter.Attachment { name = "offer.txt", base64 = "aGk=" } },
                mentions: "[{\"id\": \"2\", \"Email\": \"user@localhost\"}]");

            Assert.AreEqual("admin 1", message.author + " " + message.attachmentsCount);
            // The attachment posted as offer.txt is expected back under the name offer.
            Assert.AreEqual("offer", DocumentManager.GetDocument(message.messageId.ToString(), "TelnovikInternal_Message").Single().name);
            Assert.AreEqual("2", Data.GetValue("select n.UserTo from TelnovikInternal_GenericChatterNotification n join TelnovikInternal_GenericChatter c on c.MessageId = n.MessageId where c.Content = @c",
                new Utilities.General.BaseCollection { { "@c", message.content } }));
            // Removing "=\r\n" undoes quoted-printable soft line breaks, so content that the mail
            // wrapped over lines is found whole again.
            string mail = Directory.GetFiles(MailPickup.Folder, "*.eml").Select(f => File.ReadAllText(f).Replace("=\r\n", "")).Single(m => m.Contains(message.content));
            StringAssert.Contains(mail, "To: user@localhost");
            StringAssert.Contains(mail, "=?utf-8?Q?Message=5FFrom=5FRenovaci=C3=B3n", "the subject names the opportunity");
        }

        [TestMethod]
        public void MessagesAndTheirRepliesAreListedEditedAndDeleted()
        {
            var first = Post("First");
            Post("Reply", first.messageId);

            // A top-level message has an empty parentMessage, hence the trailing space in "First
            // ", and the ordering puts First before Reply.
            CollectionAssert.AreEqual(new[] { "First ", "Reply " + first.messageId }, Chatter.GetMessages("crm_Oportunidad", "-21").Select(m => m.content + " " + m.parentMessage).OrderBy(m => m).ToArray());

            Assert.AreEqual("First, edited", Chatter.UpdateMessage(first.messageId.ToString(), "First, edited", null, "First, edited", "[]", "crm_Oportunidad", "-21", "").content);
            Assert.AreEqual("First, edited", Chatter.GetMessages("crm_Oportunidad", "-21").Single(m => m.messageId == first.messageId).content);

            Assert.IsTrue(Chatter.DeleteMessage(first.messageId.ToString(), "crm_Oportunidad", "-21"));
            Assert.AreEqual(0, Chatter.GetMessages("crm_Oportunidad", "-21").Count, "the reply goes with its message");
        }

        [TestMethod]
        public void MentionCandidatesAreTheUsersWithTheirMail()
        {
            // Sorting on the first character orders by the id only while ids have one digit: "1
            // admin" comes before "2 user", but an id 10 would sort with 1.
            CollectionAssert.AreEqual(new[] { "1 admin admin@localhost", "2 user user@localhost", "3 empleado empleado@localhost" },
                Chatter.SetMentions("crm_Oportunidad").mentionsResult.Select(m => m.id + " " + m.name + " " + m.email).OrderBy(m => m.Substring(0, 1)).ToArray());
        }

        [TestMethod]
        public void AnObjectWithoutChatterIsRefused()
        {
            // crm_Cliente is expected to have no chatter, so even reading its messages throws a
            // LocalizedException.
            Assert.ThrowsException<LocalizedException>(() => Chatter.GetMessages("crm_Cliente", "ACT"));
        }
    }
}
