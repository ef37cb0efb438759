/*
 * Exercises the org chart, object-relations and security UI modules against the test database,
 * asserting on the templates, HTML and rows they return. Each test first logs in through
 * Session.LogIn as "admin" or "user", because the modules act for the session's user and the
 * security calls refuse a non-administrator. The expected strings pin the exact output of each
 * module. A change to a module's template or to the rows in the database therefore shows up here
 * as a mismatch.
 */
using System;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.UI;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class UIModuleTests
    {
        [TestMethod]
        public void OrgChartGivesItsTemplateWithTheRowsWithinTheAdditionalFilter()
        {
            Session.LogIn("admin");

            // The extra filter "Quantity > 2" narrows the module's rows, and only "pie b" and "pie
            // c" pass it. The Topic pair's value "Staff" is expected inside the template body.
            var chart = OrgChart.GetNodes(null, null, "testOrgChart", null, new[] { new KeyValuePairs("Topic", "Staff") }, "Quantity > 2");

            Assert.AreEqual("ORGCHART", chart.Template.TemplateType);
            Assert.AreEqual("<b>Staff</b>", chart.Template.Body);
            Assert.AreEqual("none", chart.Template.Empty);
            CollectionAssert.AreEqual(new[] { "pie b", "pie c" }, chart.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            // Buttons are keyed by their name, so "rename" must be one of the module's buttons.
            Assert.AreEqual("rename", chart.Buttons["rename"].ButtonName);
        }

        [TestMethod]
        public void ObjectsRelationsSentListsTheRowsRelatedObjects()
        {
            Session.LogIn("admin");

            // The "sent" direction renders one line for each object related to the row with ItemId
            // = -2. In that line, the @OBJPRCNAME@ and @REPORTNAME@ markers stay as literal text.
            var html = ObjectsRelations.GetHTML("sysTestItem", "ItemId = -2", "testRelations", null, "sent");

            string nl = System.Environment.NewLine;
            // The HTML joins its lines with Environment.NewLine, so the expectation is built with
            // the platform's newline and not a fixed "\n".
            Assert.AreEqual("<ul title=\"pie a\">" + nl + "Twins twins @OBJPRCNAME@ @REPORTNAME@  Name = 'pie a' _PARENT_OB_ID_ {\"Name\":\"pie a\"};" + nl + "</ul>", html.HtmlText);
        }

        [TestMethod]
        public void ObjectsRelationsReceivedAndEmittedListTheObjectsProcessesAndReports()
        {
            Session.LogIn("admin");

            // "received" lists the processes and "emitted" the reports tied to sysTestItem.
            // Contains is used because each check looks for one line within longer HTML.
            var processes = ObjectsRelations.GetHTML("sysTestItem", "ItemId = -2", "testRelations", null, "received");
            var reports = ObjectsRelations.GetHTML("sysTestItem", "ItemId = -2", "testRelations", null, "emitted");

            StringAssert.Contains(processes.HtmlText, "Rename sysTestItem sysTestRename @REPORTNAME@ fa-pen ItemId = -2 main {\"Name\": \"x\"};");
            StringAssert.Contains(reports.HtmlText, "Sheet sysTestItem @OBJPRCNAME@ itemSheet fa-file ItemId = -2 side _A_DATA_DEFAULTS_;");
        }

        [TestMethod]
        public void SetSecurityStoresTheItemsValueForTheRowAndId()
        {
            Session.LogIn("admin");

            // The same item is set twice, first "false" and then "true". The second call must
            // overwrite the stored value and not add a row, which the single-row count below
            // checks.
            Assert.IsTrue(UI.Security.SetSecurity("sysTestItem", "-2", null, "CanUpdate", "false", "7", null));
            Assert.IsTrue(UI.Security.SetSecurity("sysTestItem", "-2", null, "CanUpdate", "true", "7", null));

            var rows = new DataManager().DataTable("select SecurityItemValue from sysSecurity where SecurityType = 'sysTestItem' and SecurityKey = '-2' and SecurityId = '7'");
            Assert.AreEqual(1, rows.Rows.Count);
            Assert.AreEqual("true", rows.Rows[0][0]);
        }

        [TestMethod]
        public void SetSecurityIsRefusedToANonAdministrator()
        {
            Session.LogIn("user");

            // The refusal arrives as a LocalizedException wrapping an UnauthorizedAccessException,
            // and no row may be written for key -3.
            var error = Assert.ThrowsException<LocalizedException>(() => UI.Security.SetSecurity("sysTestItem", "-3", null, "CanUpdate", "true", "7", null));

            Assert.IsInstanceOfType(error.InnerException, typeof(UnauthorizedAccessException));
            Assert.AreEqual(0, new DataManager().GetValue("select count(*) from sysSecurity where SecurityKey = '-3'"));
        }

        [TestMethod]
        public void GetObjectKeyFiltersOnEachKeyOfTheObject()
        {
            Session.LogIn("admin");

            // GetObjectKey builds a WHERE fragment with one value per key column: sysTestItem has
            // one key, sysTestPair two and sysTestTriple three. Values are inserted as given, so a
            // string key must arrive already quoted, as "'a'". Each expected string, trailing
            // spaces included, is compared exactly.
            Assert.AreEqual(" ItemId = 5", UI.Security.GetObjectKey("sysTestItem", "5", null, null));
            Assert.AreEqual(" ItemId = 5 AND Name = 'a' ", UI.Security.GetObjectKey("sysTestPair", "5", "'a'", null));
            Assert.AreEqual(" ItemId = 5 AND Name = 'a' AND Quantity = 2", UI.Security.GetObjectKey("sysTestTriple", "5", "'a'", "2"));
        }

        [TestMethod]
        public void GetObjectKeyRefusesAnUnknownSecurityType()
        {
            Session.LogIn("admin");

            // An object with no security definition throws, and its message key
            // "InvaidSecurityType" is compared as it stands.
            var error = Assert.ThrowsException<LocalizedException>(() => UI.Security.GetObjectKey("noSuchObject", "5", null, null));

            Assert.AreEqual("InvaidSecurityType", error.Message);
        }
    }
}
