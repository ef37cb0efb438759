/*
 * Checks the module renderers Html, EasyPie, EasyLine and Funnel, and Utils.GetModuleInfo, on
 * modules from the test data, each run after logging in as admin. Each test reads one module and
 * compares the texts, rows, options or filter it gives back.
 */
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.UI;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class ModuleTests
    {
        [TestMethod]
        public void HtmlGivesTheModulesTextsWithTheDefaultsParsedIn()
        {
            Session.LogIn("admin");

            // The default Topic=Sales is parsed into the header and body, and the body also gets
            // the user name. The button text keeps {Name} because no row is given.
            var html = Html.GetHTML(null, null, "testHtml", null, new[] { new KeyValuePairs("Topic", "Sales") });

            Assert.AreEqual("<p>admin: Sales</p>", html.HtmlText);
            Assert.AreEqual("<h1>Sales</h1>", html.HtmlHeader);
            Assert.AreEqual("p {}", html.CssText);
            Assert.AreEqual("go()", html.ScriptText);
            Assert.AreEqual("Rename {Name}", html.Buttons["rename"].Text);
        }

        [TestMethod]
        public void EasyPieGivesTheRowsOfItsSentenceFilteredByItsObjectFilter()
        {
            Session.LogIn("admin");

            // The object and filter are null, so the rows come from the module's own sentence and
            // object filter.
            var pie = EasyPie.GetHTML(null, null, "testPie", null);

            CollectionAssert.AreEqual(new[] { "pie a", "pie b" }, pie.Data.Select(row => (string)row["Name"]).ToArray());
            Assert.AreEqual("{\"type\": \"pie\"}", pie.Options);
        }

        [TestMethod]
        public void EasyLineParsesItsSentenceFilterAndToolbarWithTheObjectsRow()
        {
            Session.LogIn("admin");

            // With an object and filter, the sentence, filter and toolbar are parsed with that
            // row: the button text becomes "Rename pie b". Convert.ToInt32 lets Scaled compare as
            // 30 whatever numeric type the column has.
            var line = EasyLine.GetHTML("sysTestItem", "ItemId = -3", "testLine", null);

            Assert.AreEqual(1, line.Data.Count);
            Assert.AreEqual("pie b", line.Data[0]["Name"]);
            Assert.AreEqual(30, System.Convert.ToInt32(line.Data[0]["Scaled"]));
            Assert.AreEqual("Rename pie b", line.Buttons["rename"].Text);
        }

        [TestMethod]
        public void FunnelGivesLabelsAndValuesWithinTheAdditionalFilter()
        {
            Session.LogIn("admin");

            // The extra filter "Quantity > 2" narrows the funnel to pie b and pie c. Data is cast
            // to FunnelData to read label, value and color.
            var funnel = Funnel.GetHTML(null, null, "Quantity > 2", "testFunnel", null).Data.Cast<Funnel.FunnelData>().ToArray();

            CollectionAssert.AreEqual(new[] { "pie b", "pie c" }, funnel.Select(item => item.label).ToArray());
            CollectionAssert.AreEqual(new[] { 3m, 4m }, funnel.Select(item => item.value).ToArray());
            Assert.AreEqual("red", funnel[0].backgroundColor);
        }

        [TestMethod]
        public void TheMarkersTakeTheCallersObjectAndFilterAndThePageFilterIsAdded()
        {
            Session.LogIn("admin");
            string objectName = "sysTestItem", objectWhere = "ItemId < -2";

            // Both strings go by ref and come back rewritten: objectName stays sysTestItem, but
            // objectWhere changes from "ItemId < -2" to "Quantity > 3". module.SQLSentence then
            // yields the single row pie c.
            var module = Utils.GetModuleInfo(ref objectName, ref objectWhere, "testMarkers", "testPage");

            Assert.AreEqual("sysTestItem", objectName);
            Assert.AreEqual("Quantity > 3", objectWhere);
            var rows = new DataManager("DataConnectionString").DataTable(module.SQLSentence);
            Assert.AreEqual(1, rows.Rows.Count);
            Assert.AreEqual("pie c", rows.Rows[0]["Name"]);
        }

        [TestMethod]
        public void AModuleWithoutSQLSentenceFailsWithItsMessage()
        {
            Session.LogIn("admin");

            // testHtml has no SQL sentence, so EasyPie throws, and the message is the bare key
            // MsgErrorSqlSentence.
            var error = Assert.ThrowsException<LocalizedException>(() => EasyPie.GetHTML(null, null, "testHtml", null));

            Assert.AreEqual("MsgErrorSqlSentence", error.Message);
        }
    }
}
