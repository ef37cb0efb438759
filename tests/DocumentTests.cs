/*
 * Covers DocumentManager on two opportunity records: uploads, chunked appends, linking, updates,
 * category listing, zip download, mailing and extension checks. Every test starts with no
 * opportunity document rows and no Oportunidades folder. The helpers wrap SetDocument and
 * GetDocument so each test compares short sorted strings of name, extension and category.
 */
using File = System.IO.File;
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.UI;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    /// <summary>DocumentManager in its own storage (db/74_documents.sql) on opportunities -21 and -22: files under ~/Documents/Oportunidades/.</summary>
    [TestClass]
    public class DocumentTests
    {
        /// <summary>
        /// MailPickup is started once for the whole class.
        /// </summary>
        [ClassInitialize]
        public static void StartSmtp(TestContext context) => MailPickup.Start();

        [TestInitialize]
        public void NoDocuments()
        {
            Session.LogIn("admin");
            new DataManager("DataConnectionString").ExecuteSql("delete from sysDocument where Origin = 'crm_Oportunidad'");
            string folder = GlobalVars.ConfToken.MapDocumentPath("Oportunidades");
            if (Directory.Exists(folder))
            {
                Directory.Delete(folder, true);
            }
        }

        private static DocumentManager.DocumentResult Upload(string objectId, string name, string text, bool partial = false, string categoryId = "")
        {
            // Sends the text as base64 of its UTF-8 bytes. partial marks an upload that later
            // chunks extend, and an empty categoryId leaves the category to the object's default.
            return DocumentManager.SetDocument("crm_Oportunidad", objectId, name, "I", Convert.ToBase64String(Encoding.UTF8.GetBytes(text)), null, null, null, "True", partial,
                false, GlobalVars.ConfToken, categoryId);
        }

        private static string[] List(string objectId, string categoryId = "")
        {
            // Sorted so the comparisons do not depend on the order in which GetDocument returns
            // documents.
            return DocumentManager.GetDocument(objectId, "crm_Oportunidad", null, null, categoryId).Select(d => d.name + d.extension + " " + d.category).OrderBy(d => d).ToArray();
        }

        private static string FileOf(DocumentManager.DocumentResult document) => GlobalVars.ConfToken.MapPath(document.path);

        [TestMethod]
        public void UploadedDocumentsAreListedWithTheirCategoryAndFilteredByIt()
        {
            Upload("-21", "oferta.txt", "offer", categoryId: "2");
            // Same name on the same record, so the second upload is stored as oferta_1.txt in the
            // default category General, with its own file content.
            var second = Upload("-21", "oferta.txt", "offer 2");
            Upload("-22", "otra.pdf", "other");

            CollectionAssert.AreEqual(new[] { "oferta.txt Contratos", "oferta_1.txt General" }, List("-21"));
            CollectionAssert.AreEqual(new[] { "oferta.txt Contratos" }, List("-21", "2"));
            Assert.AreEqual("offer 2", File.ReadAllText(FileOf(second)));
        }

        [TestMethod]
        public void AChunkedUploadIsInProgressUntilItsLastChunk()
        {
            var first = Upload("-21", "plano.pdf", "part1,", partial: true);
            // A partial upload stays in progress. An append with false keeps it so, and the append
            // with true completes it, leaving the chunks in order in the file.
            Assert.IsTrue(DocumentManager.GetDocument("-21", "crm_Oportunidad", first.docGuid).Single().inProgress);

            Assert.IsTrue(DocumentManager.AppendToDocument("crm_Oportunidad", "-21", first.docGuid, Convert.ToBase64String(Encoding.UTF8.GetBytes("part2")), false).inProgress);
            var done = DocumentManager.AppendToDocument("crm_Oportunidad", "-21", first.docGuid, Convert.ToBase64String(Encoding.UTF8.GetBytes(",part3")), true);

            Assert.IsFalse(done.inProgress);
            Assert.AreEqual("part1,part2,part3", File.ReadAllText(FileOf(done)));
        }

        [TestMethod]
        public void ALinkedDocumentLosesItsFileOnlyWithItsLastRecord()
        {
            var document = Upload("-21", "acta.txt", "minutes");
            // After linking, one file backs two records. Removing it from -21 keeps the file, and
            // removing it from -22, the last record, deletes it.
            DocumentManager.LinkDocument(document.docGuid, "crm_Oportunidad", "-22");
            CollectionAssert.AreEqual(new[] { "acta.txt General" }, List("-22"));

            DocumentManager.RemoveDocument(document.docGuid, "crm_Oportunidad", "-21");
            Assert.AreEqual(0, List("-21").Length);
            Assert.IsTrue(File.Exists(FileOf(document)));

            DocumentManager.RemoveDocument(document.docGuid, "crm_Oportunidad", "-22");
            Assert.AreEqual(0, List("-22").Length);
            Assert.IsFalse(File.Exists(FileOf(document)));
        }

        [TestMethod]
        public void UpdateChangesNameDescriptionAndCategory()
        {
            var document = Upload("-21", "acta.txt", "minutes");

            // Category 3 reads back as Facturas, matching the categories listed in the config
            // test.
            Assert.IsFalse(DocumentManager.UpdateDocument(document.docGuid, "crm_Oportunidad", "-21", "Acta firmada", "Signed", "3").documentError);

            var updated = DocumentManager.GetDocument("-21", "crm_Oportunidad", document.docGuid).Single();
            Assert.AreEqual("Acta firmada Signed Facturas", updated.name + " " + updated.description + " " + updated.category);
        }

        [TestMethod]
        public void ConfigAndCategoriesComeFromTheObjectsDocumentSettings()
        {
            var config = DocumentManager.GetConfig("crm_Oportunidad");
            Assert.AreEqual("1 office .pdf|.txt|.doc|.docx|.xls|.xlsx|.png|.jpg|.zip", config.DefaultCategoryId + " " + config.ExtensionId + " " + config.Extensions);

            CollectionAssert.AreEqual(new[] { "1 General", "2 Contratos", "3 Facturas" },
                DocumentManager.GetCategories("obrivia", "crm_Oportunidad").Select(c => c.categoryId + " " + c.category).ToArray());
        }

        [TestMethod]
        public void DownloadAllZipsTheRecordsDocuments()
        {
            Upload("-21", "a.txt", "one");
            Upload("-21", "b.txt", "two");

            string script = DocumentManager.DownloadAllDocuments("crm_Oportunidad", "-21").javacode;

            // Takes the text between the first two single quotes of the returned script as the
            // zip's path; for a script such as open('x/y.zip') that gives x/y.zip.
            string link = script.Substring(script.IndexOf("'") + 1, script.IndexOf("'", script.IndexOf("'") + 1) - script.IndexOf("'") - 1);
            using (var zip = ZipFile.OpenRead(GlobalVars.ConfToken.MapPath(link)))
            {
                CollectionAssert.AreEquivalent(new[] { "a.txt", "b.txt" }, zip.Entries.Select(e => e.Name).ToArray());
            }
        }

        [TestMethod]
        public void SelectedDocumentsAreMailedAsAttachments()
        {
            var a = Upload("-21", "a.txt", "one");
            var b = Upload("-21", "b.txt", "two");

            // The two documents are chosen by their comma-joined guids, and the last argument's
            // address is expected in the mail.
            var result = MailPickup.WithAppConfig(() => DocumentManager.sendSelectedDocuments("crm_Oportunidad", "-21", a.docGuid + "," + b.docGuid, "docs@example.com", "Docs -21", "See attached", "boss@example.com"));

            Assert.IsFalse(result.documentError);
            // Takes the last matching mail, since the pickup folder can hold earlier mails with
            // the same subject.
            string mail = Directory.GetFiles(MailPickup.Folder, "*.eml").Select(File.ReadAllText).Last(m => m.Contains("Docs -21"));
            StringAssert.Contains(mail, "boss@example.com");
            StringAssert.Contains(mail, "name=a.txt");
            StringAssert.Contains(mail, "name=b.txt");
        }

        [TestMethod]
        public void AnExtensionOutsideTheObjectsListIsRefused()
        {
            // The .exe extension is not in the object's list shown in the config test, so the
            // upload is refused and nothing is stored.
            var error = Assert.ThrowsException<LocalizedException>(() => Upload("-21", "tool.exe", "MZ"));

            StringAssert.Contains(error.Message, "The document's extension is not allowed");
            Assert.AreEqual(0, List("-21").Length);
        }
    }
}
