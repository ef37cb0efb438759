/*
 * Tests the Rss and SQLFeed UI modules by logging in as admin and reading the feeds set up under
 * the module names testRss, testSqlFeed and testRssDown. The RSS tests open an RssStandIn listener
 * on a local port, fill it with items or per-product versions, and dispose it when the using block
 * ends. The SQL feed test writes its XSL file before calling GetHTML. The last test reads a feed
 * that cannot be reached and expects a LocalizedException whose message mentions the refusal.
 */
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Exceptions;
using OBRIVIA.Stubs.Rss;
using OBRIVIA.UI;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class FeedTests
    {
        [TestMethod]
        public void RssGivesTheFeedAtTheModulesPath()
        {
            Session.LogIn("admin");
            // Both RSS tests listen on the same address, so each listener is disposed by its using
            // block before the next test opens one.
            using (new RssStandIn("http://127.0.0.1:18093/", "First news", "Second news"))
            {
                var rss = Rss.GetHTML(null, null, "testRss", null);

                // The items are expected back to back with no whitespace between them, in the
                // order given to RssStandIn.
                StringAssert.Contains(rss.Html, "<item><title>First news</title></item><item><title>Second news</title></item>");
            }
        }

        [TestMethod]
        public void VersionInfoListsTheProductsNewestVersionsFromTheModulesPath()
        {
            Session.LogIn("admin");
            using (var feed = new RssStandIn("http://127.0.0.1:18093/"))
            {
                // The versions are added out of order, and 1.10.0 must rank above 1.9.1, so the
                // comparison is numeric and not textual.
                feed.AddVersions("CRM", "1.2.0", "1.10.0", "1.9.1");

                var info = Rss.GetVersionInfo(null, null, "testRss", null);

                Assert.AreEqual("obrivia.ms-pro,CRM", string.Join(",", info.Products.Select(p => p.Id)));
                Assert.IsNull(info.Products[0].Versions, "a product without versions.json has none");
                // Versions holds a JSON string that is parsed here; each entry carries its text in
                // StringValue, and the entries are listed newest first.
                Assert.AreEqual("1.10.0,1.9.1,1.2.0", string.Join(",", JArray.Parse((string)info.Products[1].Versions).Select(v => (string)v["StringValue"])));
            }
        }

        [TestMethod]
        public void SQLFeedTransformsTheFilteredRowsWithItsParams()
        {
            Session.LogIn("admin");
            // The stylesheet prints the Label parameter and a colon, then the first child of each
            // row, each preceded by a space. The expected "Rows: pie c pie b" means Label is
            // "Rows" and the filtered rows arrive in that order.
            System.IO.File.WriteAllText(GlobalVars.ConfToken.MapPath("~/testFeed.xsl"), "<xsl:stylesheet version=\"1.0\" xmlns:xsl=\"http://www.w3.org/1999/XSL/Transform\"><xsl:output method=\"text\"/><xsl:param name=\"Label\"/>"
                + "<xsl:template match=\"/\"><xsl:value-of select=\"$Label\"/>:<xsl:for-each select=\"/*/*\"><xsl:text> </xsl:text><xsl:value-of select=\"*[1]\"/></xsl:for-each></xsl:template></xsl:stylesheet>");

            var feed = SQLFeed.GetHTML(null, null, "testSqlFeed", null);

            Assert.AreEqual("Rows: pie c pie b", feed.Html);
        }

        [TestMethod]
        public void AnUnreachableFeedFailsWithItsMessage()
        {
            Session.LogIn("admin");

            var error = Assert.ThrowsException<LocalizedException>(() => Rss.GetHTML(null, null, "testRssDown", null));

            StringAssert.Contains(error.Message, "refused");
        }
    }
}
