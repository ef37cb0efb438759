/*
 * Each test logs in as admin and calls one Report method. It then checks the result in one of
 * three ways: a config value, the text drawn in a generated PDF, or the rows of an exported
 * workbook. The PDF is decoded from base64 into a string, so the text-drawing operators in its
 * content can be searched with plain string asserts. Each workbook link is turned back into a file
 * path, and the first sheet is flattened into one pipe-joined string per row, so a whole sheet can
 * be compared with a single CollectionAssert.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects.Settings;
using OBRIVIA.UI;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    /// <summary>OBRIVIA.UI's reports (db/76_reports.sql) on the items -2 to -4 of tests/test_data.sql, through the reporting stand-ins.</summary>
    [TestClass]
    public class ReportTests
    {
        /// <summary>
        /// ISO-8859-1 maps every byte to exactly one character, so any PDF bytes, binary streams
        /// included, decode without error and keep their positions. Operators such as "(pie b | 3)
        /// Tj T*" then appear in the string exactly as written.
        /// </summary>
        private static string PdfText(string base64) => Encoding.GetEncoding("ISO-8859-1").GetString(Convert.FromBase64String(base64));

        /// <summary>The cells of the first sheet of an exported workbook, row by row.</summary>
        private static List<string> Sheet(string link)
        {
            // The link is markup holding a relative path that starts at "Maintenance/" and ends
            // just before "'>". For example, "...'Maintenance/a.xlsx'>" gives
            // "Maintenance/a.xlsx", which is mapped as "~/Maintenance/a.xlsx". If either marker is
            // absent, IndexOf returns -1 and Substring throws.
            string path = GlobalVars.ConfToken.MapPath("~/" + link.Substring(link.IndexOf("Maintenance/"), link.IndexOf("'>") - link.IndexOf("Maintenance/")));
            // The workbook is opened read-only, and the using block closes it once the rows have
            // been read.
            using (SpreadsheetDocument book = SpreadsheetDocument.Open(path, false))
            {
                // Only the first worksheet part is read. An inline string is preferred over
                // CellValue, so both kinds of cell are read. A cell with neither value becomes
                // null, which string.Join writes as an empty field.
                return book.WorkbookPart.WorksheetParts.First().Worksheet.Descendants<Row>()
                    .Select(r => string.Join("|", r.Elements<Cell>().Select(c => c.InlineString?.InnerText ?? c.CellValue?.Text))).ToList();
            }
        }

        [TestMethod]
        public void AReportsConfigParsesItsDescriptionAndCountsACollectionsRows()
        {
            Session.LogIn("admin");

            Assert.AreEqual("Card of pie a", Report.GetReportConfig("itemCard", "sysTestItem", "ItemId = -2")["Description"]);
            // The filter "ItemId < -1" selects the three rows -2, -3 and -4, so TotalItems is 3.
            Assert.AreEqual(3, Report.GetReportConfig("itemSheet", "sysTestReportItems", "ItemId < -1")["TotalItems"]);
            Assert.ThrowsException<ArgumentException>(() => Report.GetReportConfig("itemBroken", "sysTestItem", "ItemId = -2"), "the object does not offer the report");
        }

        [TestMethod]
        public void ADevExpressReportListsTheRowsItsFilterSelectsWithTheParametersGiven()
        {
            Session.LogIn("admin");

            // The object filter selects rows -2 to -4, and the report filter "Quantity > 2" leaves
            // only the rows with quantities 3 and 4. The key/value JSON array supplies the Owner
            // parameter that is printed in the heading.
            string pdf = PdfText(Report.GetReportPDFBase64("sysTestReportItems", "ItemId < -1", "itemSheet", "Quantity > 2", "1", "[{\"Key\": \"Owner\", \"Value\": \"ann\"}]", null, null));

            StringAssert.StartsWith(pdf, "%PDF-1.4");
            // The lines must follow one another exactly: title, parameter, header, then one line
            // per row, ending at the ET operator.
            StringAssert.Contains(pdf, "(Items) Tj T*\n(Owner: ann) Tj T*\n(Item | Qty) Tj T*\n(pie b | 3) Tj T*\n(pie c | 4) Tj T*\nET");
        }

        [TestMethod]
        public void AReportAskedForItsParametersTakesTheirDefaultsParsedWithTheRow()
        {
            Session.LogIn("admin");

            // No parameter JSON is given, but the last argument is "1". Owner is therefore filled
            // from its default, evaluated against row -3, which prints that row's name.
            string pdf = PdfText(Report.GetReportPDFBase64("sysTestItem", "ItemId = -3", "itemSheet", "", "1", null, null, "1"));

            StringAssert.Contains(pdf, "(Owner: pie b) Tj T*\n(Item | Qty) Tj T*\n(pie b | 3) Tj T*\nET");
        }

        [TestMethod]
        public void ACrystalReportListsTheRowWithItsParametersDefaults()
        {
            Session.LogIn("admin");

            // With no parameter JSON and a null last argument, the Owner parameter is printed
            // empty.
            string pdf = PdfText(Report.GetReportPDFBase64("sysTestItem", "ItemId = -2", "itemCard", "", "2", null, null, null));

            StringAssert.Contains(pdf, "(Card) Tj T*\n(Owner: ) Tj T*\n(Name) Tj T*\n(pie a) Tj T*\nET");
        }

        [TestMethod]
        public void AReportNamingAColumnItsDataLacksFails()
        {
            Session.LogIn("admin");

            var e = Assert.ThrowsException<LocalizedException>(() => Report.GetReportPDFBase64("sysTestItem", "ItemId = -2", "itemBroken", "", "1", null, null, null));
            // ReadInnerExceptions gathers the messages of the nested exceptions, so the
            // missing-column message is found even when it is not the top-level one.
            StringAssert.Contains(Util.ReadInnerExceptions(e), "The report's field Colour is not in its data.");
        }

        [TestMethod]
        public void AnObjectsReportViewIsExportedToExcelUnderItsDescription()
        {
            Session.LogIn("admin");

            var excel = Report.GetReportExcel("sysTestItem", "ItemId = -3", "itemsXls");

            Assert.IsTrue(excel.Success);
            // The file name joins a fixed prefix with the object's description for row -3.
            StringAssert.Contains(excel.Link, "mnt_repXLS_items of pie b.xlsx");
            // The header holds the view's column names in lower case, and "doubled" is 6 for a row
            // whose quantity is 3.
            CollectionAssert.AreEqual(new[] { "itemid|name|doubled", "-3|pie b|6" }, Sheet(excel.Link));
        }

        [TestMethod]
        public void AGridIsExportedToExcelInItsOrderWithoutItsInactiveColumns()
        {
            Session.LogIn("admin");

            // The arguments are: no extra filter, "ItemId" as the inactive column to drop, and
            // ordering by name descending.
            var excel = Report.GetExcelExport("sysTestReportItems", "ItemId < -1", "testItemsXls", null, new[] { "ItemId" },
                new List<PropertyOrder> { new PropertyOrder { PropertyName = "name", Asc = false } }, "");

            Assert.IsTrue(excel.Success);
            // ItemId is absent, and the rows run pie c, pie b, pie a because of the descending
            // order on name.
            CollectionAssert.AreEqual(new[] { "name|quantity", "pie c|4", "pie b|3", "pie a|2" }, Sheet(excel.Link));
        }

        [TestMethod]
        public void ACollectionsListIsExportedWithTheFilterAndOrderAsked()
        {
            Session.LogIn("admin");

            // The filter "Quantity > 2" drops pie a (quantity 2), and the descending order on
            // Quantity puts -4 (quantity 4) before -3 (quantity 3).
            var excel = Report.GetExcelExport("sysTestItems", "ItemId < -1", "testItemsListXls", "Quantity > 2", null,
                new List<PropertyOrder> { new PropertyOrder { PropertyName = "Quantity", Asc = false } }, "");

            CollectionAssert.AreEqual(new[] { "itemid|name|quantity", "-4|pie c|4", "-3|pie b|3" }, Sheet(excel.Link));
        }
    }
}
