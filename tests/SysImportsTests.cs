/*
 * Builds small real .xlsx workbooks with the Open XML SDK under the application folder and runs
 * the import processes on them as admin. It checks that each run fails and that the exception
 * message contains a given key. The ExcelToJSON test runs the same workbook twice, once with the
 * delete-on-success flag set and once with the delete-on-error flag set. It then checks that the
 * file still exists on disk.
 */
using System;
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>SysImports (db/95_services.sql): its import definitions, texts and messages are hidden strings, so each job stops at its first oa.oi accessor.</summary>
    [TestClass]
    public class SysImportsTests
    {
        /// <summary>A workbook under the application folder: a header row and the given rows of text cells.</summary>
        private static string MakeWorkbook(string name, params string[][] rows)
        {
            // The file goes under BaseDirectory/imports, while the returned "~/imports/..." form
            // is what the processes receive as Path.
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "imports", name);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            // Disposing the document at the end of the using block saves the package to the path.
            using (SpreadsheetDocument document = SpreadsheetDocument.Create(path, SpreadsheetDocumentType.Workbook))
            {
                WorkbookPart workbook = document.AddWorkbookPart();
                workbook.Workbook = new Workbook();
                WorksheetPart sheet = workbook.AddNewPart<WorksheetPart>();
                var data = new SheetData();
                for (int r = 0; r < rows.Length; r++)
                {
                    // Row indexes are 1-based, so rows[0], the header, becomes row 1.
                    var row = new Row { RowIndex = (uint)r + 1 };
                    for (int c = 0; c < rows[r].Length; c++)
                    {
                        // The column letter is 'A' plus the cell's index, so c = 1 and r = 0 give
                        // "B1". With single letters, only 26 columns can be named. Each value is
                        // stored as an inline string cell, numbers included.
                        row.Append(new Cell { CellReference = (char)('A' + c) + (r + 1).ToString(), DataType = CellValues.String, CellValue = new CellValue(rows[r][c]) });
                    }
                    data.Append(row);
                }
                sheet.Worksheet = new Worksheet(data);
                // A workbook needs a Sheets entry that links its one sheet, here named "Cuentas"
                // with SheetId 1, to the worksheet part by relationship id.
                workbook.Workbook.AppendChild(new Sheets(new Sheet { Id = workbook.GetIdOfPart(sheet), SheetId = 1, Name = "Cuentas" }));
            }
            return "~/imports/" + name;
        }

        private static ProcessManager.ProcessHelper Run(string processName, params KeyValuePairs[] values)
        {
            // The params array is passed by ref, so a process can change the caller's values.
            return new ProcessManager(processName, Session.LogIn("admin")).run(null, ref values);
        }

        [TestMethod]
        public void ExcelToJSONStopsAtItsHiddenTextsAndItsCleanUpAtTheNext()
        {
            // A header row and two data rows; the second data row holds the non-numeric "x" under
            // Importe.
            string path = MakeWorkbook("cuentas.xlsx", new[] { "Nombre", "Importe" }, new[] { "uno", "1" }, new[] { "dos", "x" });

            var kept = Run("sysExcelToJSON", new KeyValuePairs("Path", path), new KeyValuePairs("SuccessDeleteFile", true), new KeyValuePairs("ErrorDeleteFile", false));
            // Same workbook, with the flags swapped, so the error path that deletes the file is
            // the one reached.
            var cleaned = Run("sysExcelToJSON", new KeyValuePairs("Path", path), new KeyValuePairs("SuccessDeleteFile", false), new KeyValuePairs("ErrorDeleteFile", true));

            Assert.IsFalse(kept.Success);
            StringAssert.Contains(kept.LastException.Message, "hidden string oi.ie ");
            StringAssert.Contains(cleaned.LastException.Message, "hidden string oi.aM ", "deleting the failed workbook looks its folder up by a hidden pattern");
            // Neither run removed the workbook from disk.
            Assert.IsTrue(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "imports", "cuentas.xlsx")));
        }

        [TestMethod]
        public void GetImportSettingsStopsWhereItLogsItsFailure()
        {
            // none.xlsx is never created by this test.
            var ret = Run("sysGetImportSettings", new KeyValuePairs("ImportId", "1"), new KeyValuePairs("FileName", "~/imports/none.xlsx"));

            Assert.IsFalse(ret.Success);
            StringAssert.Contains(ret.LastException.Message, "hidden string oi.iE ");
        }

        [TestMethod]
        public void DownloadTemplateStopsAtTheImportDefinitionsName()
        {
            var ret = Run("sysDownloadTemplate", new KeyValuePairs("ImportId", "1"));

            Assert.IsFalse(ret.Success);
            StringAssert.Contains(ret.LastException.Message, "hidden string oi.Iy ");
        }
    }
}
