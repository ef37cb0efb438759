/*
 * Turns a DataSet into an .xlsx file with the Open XML SDK. DataSetToExcel builds a worksheet part
 * for each table, holding a header row of column names and then one row per data row, and
 * registers it in the workbook's Sheets list. Cell picks a numeric or an inline-text cell from
 * each value's runtime type.
 */
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

namespace OBRIVIA.Utilities.General
{
    public static partial class Util
    {
        /// <summary>
        /// Writes the data set as an Excel workbook (.xlsx) at path, its folder made if missing: a sheet for each table,
        /// named as the table, its column names in the first row, then its rows (numbers as numbers, the rest as text).
        /// </summary>
        public static bool DataSetToExcel(string path, DataSet data)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            using (SpreadsheetDocument document = SpreadsheetDocument.Create(path, SpreadsheetDocumentType.Workbook))
            {
                WorkbookPart workbook = document.AddWorkbookPart();
                workbook.Workbook = new Workbook();
                Sheets sheets = workbook.Workbook.AppendChild(new Sheets());
                // Sheet ids start at 1 and rise by one per table, so the third table gets id 3
                // and, if it has no name, the sheet name "Sheet3".
                uint sheetId = 1;
                foreach (DataTable table in data.Tables)
                {
                    WorksheetPart worksheet = workbook.AddNewPart<WorksheetPart>();
                    var rows = new SheetData();
                    rows.AppendChild(new Row(table.Columns.Cast<DataColumn>().Select(c => Cell(c.ColumnName))));
                    foreach (DataRow row in table.Rows)
                    {
                        rows.AppendChild(new Row(row.ItemArray.Select(Cell)));
                    }
                    worksheet.Worksheet = new Worksheet(rows);
                    // The Sheet entry links the workbook to the worksheet part by its relationship
                    // id, and without that entry Excel lists no sheet for the part.
                    sheets.AppendChild(new Sheet { Id = workbook.GetIdOfPart(worksheet), SheetId = sheetId, Name = Util.IsBlank(table.TableName) ? "Sheet" + sheetId : table.TableName });
                    sheetId++;
                }
                workbook.Workbook.Save();
            }
            return true;
        }

        private static Cell Cell(object value)
        {
            switch (value)
            {
                case int _:
                case long _:
                case short _:
                case decimal _:
                case double _:
                case float _:
                    // The invariant culture keeps a dot as the decimal separator, so 1234.5 is
                    // written "1234.5" whatever the server's culture, as the file format expects.
                    return new Cell { DataType = CellValues.Number, CellValue = new CellValue(Convert.ToString(value, CultureInfo.InvariantCulture)) };
                default:
                    // Every other type, including bool, DateTime and DBNull, becomes inline text,
                    // and a DBNull value gives an empty cell text.
                    return new Cell { DataType = CellValues.InlineString, InlineString = new InlineString(new Text(Convert.ToString(value, CultureInfo.InvariantCulture))) };
            }
        }
    }
}
