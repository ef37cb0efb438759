/*
 * Imports spreadsheet data and serves import templates. GetImportSettings loads an import's
 * settings record and, when a field of that record equals the oa.oi.Iz() value, converts the
 * uploaded workbook through ExcelToJSON. It then passes the resulting text to a ProcessManager as
 * a custom column and logs the outcome and timing via SaveExecutionResult. ExcelToJSON reads every
 * sheet with the Open XML SDK, using GetCellValue for cell text and GetCellRow for column
 * placement, and may delete the file afterwards. DownloadTemplate turns the record's template path
 * into a link script.
 */
using Newtonsoft.Json;
using System;
using System.Data;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using DocumentFormat.OpenXml.Spreadsheet;
using System.IO;
using DocumentFormat.OpenXml.Packaging;

using OBRIVIA.Security;
using OBRIVIA.Utilities;
using OBRIVIA.Processing;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;
using OBRIVIA.Objects;

namespace OBRIVIA
{
    public class SysImports
    {
        /// <summary>
        /// Every path, including the exception path, logs the run through SaveExecutionResult.
        /// Because ExcelToJSON throws on failure, a bad workbook lands in the catch and is logged
        /// with its message. If SaveExecutionResult itself fails, its LocalizedException escapes
        /// this method.
        /// </summary>
        public static bool GetImportSettings(EntityObject Entity, string ImportId, string FileName, ref ProcessHelper Ret)
        {
            DateTime StartProcessingDate = DateTime.Now;
            try
            {

                EntityObject CurrentImport = new EntityObject(
                  oa.oi.Iy(),
                  oa.oi.IZ() + ImportId + oa.oi.Bo(),
                  Ret.ConfToken);

                string JsonParam = null;
                // When the field does not match, JsonParam stays null and the process still runs,
                // receiving null in its custom column.
                if (CurrentImport[oa.oi.bA()] as string == oa.oi.Iz())
                {
                    JsonParam = ExcelToJSON((string)FileName, Util.ConvertToBoolean(CurrentImport[oa.oi.iA()]),
                                                                              Util.ConvertToBoolean(CurrentImport[oa.oi.ia()]), ref Ret);
                }

                ProcessManager pmEntITy = new ProcessManager(CurrentImport[oa.oi.bd()].ToString(), Ret.ConfToken);

                KeyValuePairs[] CustomColumns = new KeyValuePairs[] { new KeyValuePairs(oa.oi.iB(), JsonParam) };
                ProcessHelper Helper = pmEntITy.run(Entity, ref CustomColumns, true);

                if (Helper.Success)
                {
                    Ret.JSCode = Helper.JSCode;
                    Ret.Success = true;
                    SaveExecutionResult(ImportId, Ret.ConfToken.UserSecurity.UserId, Ret.Success, null, FileName, StartProcessingDate, ref Ret);
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = Helper.LastException;
                    SaveExecutionResult(ImportId, Ret.ConfToken.UserSecurity.UserId, Ret.Success, Helper.LastException.Message, FileName, StartProcessingDate, ref Ret);
                }

                return Ret.Success;
            }
            catch (Exception Ex)
            {
                Ret.Success = false;
                Ret.LastException = Ex;
                SaveExecutionResult(ImportId, Ret.ConfToken.UserSecurity.UserId, Ret.Success, Ex.Message, FileName, StartProcessingDate, ref Ret);
                return false;
            }
        }
        /// <summary>
        /// Writes one log entry through a stored procedure: import id, user, success flag, message,
        /// file path, start time, and the current time as the end time. A message without a value
        /// is stored as DBNull. Any failure is rethrown wrapped in a LocalizedException.
        /// </summary>
        private static void SaveExecutionResult(string ImportId, string UserId, bool Success, object Message, string FullPath, DateTime StartProcessingDate, ref ProcessHelper Ret)
        {
            try
            {
                Data.DataManager _DataManager = new Data.DataManager(oa.oi.x());

                BaseCollection Params = new BaseCollection();
                Params[oa.oi.ib()] = ImportId;
                Params[oa.oi.Bi()] = UserId;
                Params[oa.oi.ac()] = Success;
                Params[oa.oi.iC()] = (Util.HasValue(Message) ? (object)Message : System.DBNull.Value);
                Params[oa.oi.Bn()] = FullPath;
                Params[oa.oi.ic()] = StartProcessingDate;
                Params[oa.oi.iD()] = System.DateTime.Now;

                _DataManager.ExecuteStored(oa.oi.id(), Params);
                _DataManager.Close();
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, oa.oi.iE());
            }
        }
        /// <summary>
        /// Builds one text result from all sheets: opening text, then for each sheet a name-based
        /// prefix followed by the sheet serialized as a DataTable, then closing text. The first row
        /// supplies column names and each later row becomes a data row. Errors are rethrown wrapped
        /// together with the path.
        /// </summary>
        public static string ExcelToJSON(string Path, bool SuccessDeleteFile, bool ErrorDeleteFile, ref ProcessHelper Ret)
        {
            Impersonate Impersonation = new Impersonate();
            bool Success = false;
            // Ret is a ref parameter and cannot be captured by the lambda below, so a local copy
            // is used inside it. Success is a local for the same reason, so the finally block sees
            // what the lambda set.
            ProcessHelper CurrentHelper = Ret;
            string Message = null;
            try
            {
                Message = oa.oi.DJ();
                Impersonation.startImpersonation(() =>
                {
                    if (!File.Exists(CurrentHelper.ConfToken.MapPath(Path))) { throw new LocalizedException(oa.oi.nQ() + Path); }
                    using (SpreadsheetDocument document = SpreadsheetDocument.Open(CurrentHelper.ConfToken.MapPath(Path), false))
                    {
                        foreach (Sheet sheet in document.WorkbookPart.Workbook.Sheets)
                        {
                            // The sheet name is decomposed to Unicode FormD before the pattern
                            // replacement, so accented letters are split into a base letter plus
                            // separate combining marks.
                            Message += oa.oi.DK() +
                                       Regex.Replace(sheet.Name.ToString().Normalize(NormalizationForm.FormD), oa.oi.nq(), oa.oi.a()) +
                                       oa.oi.gN();
                            //Definiendo la tabla donde se guardara los datos como objetos
                            System.Data.DataTable Table = new System.Data.DataTable();
                            //Obteniendo sheet
                            WorksheetPart worksheetPart = document.WorkbookPart.GetPartById(sheet.Id) as WorksheetPart;
                            foreach (Row row in worksheetPart.Worksheet.GetFirstChild<SheetData>().Descendants<Row>())
                            {
                                // Only the row whose RowIndex is 1 defines columns. If a sheet's
                                // first stored row has another index, the table has no columns and
                                // the range check below skips every cell.
                                if (row.RowIndex == 1)
                                {
                                    foreach (Cell cell in row.Descendants<Cell>())
                                    {
                                        Table.Columns.Add(
                                            Regex.Replace(GetCellValue(document, cell).Normalize(NormalizationForm.FormD), oa.oi.nq(), oa.oi.a()));
                                    }
                                }
                                else
                                {
                                    // An empty row is added first and each cell is written at its
                                    // column position. Cells the file omits therefore leave gaps
                                    // instead of shifting later values left, and cells beyond the
                                    // header's column count are dropped.
                                    Table.Rows.Add();
                                    foreach (Cell cell in row.Descendants<Cell>())
                                    {
                                        int rowIndex = GetCellRow(cell);
                                        if (rowIndex < Table.Columns.Count)
                                        {
                                            Table.Rows[Table.Rows.Count - 1][rowIndex] = GetCellValue(document, cell);
                                            if (Table.Rows[Table.Rows.Count - 1][rowIndex] == (object)oa.oi.a()) { Table.Rows[Table.Rows.Count - 1][rowIndex] = DBNull.Value; };
                                        }
                                    }
                                }
                            }
                            Message += JsonConvert.SerializeObject(Table) + oa.oi.aQ();
                        }
                    }
                    // Drops the last character of the accumulated text, the tail of whatever was
                    // appended after the final sheet, before the closing text is added.
                    Message = Message.Substring(0, Message.Length - 1) + oa.oi.Dj();
                    Success = true;
                    return true;
                });
                return Message;
            }
            catch (Exception ex)
            {
                Success = false;
                throw new LocalizedException(ex, oa.oi.ie() + Path);
            }
            finally
            {
                // Deletion runs whether conversion succeeded or threw, governed by
                // SuccessDeleteFile or ErrorDeleteFile. If at most one file in the folder matches
                // the oa.oi.aM() pattern, the folder is deleted together with the file.
                if ((Success == true && SuccessDeleteFile == true) || (Success == false && ErrorDeleteFile == true))
                {
                    if (File.Exists(Ret.ConfToken.MapPath(Path)))
                    {
                        DirectoryInfo PathInfo = new DirectoryInfo(Ret.ConfToken.MapPath(Path));
                        if (PathInfo.Parent.GetFiles(oa.oi.aM()).Length > 1)
                        {
                            File.Delete(Ret.ConfToken.MapPath(Path));
                        }
                        else
                        {
                            File.Delete(Ret.ConfToken.MapPath(Path));
                            PathInfo.Parent.Delete();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns a cell as text. Without a CellValue it returns the inner text. Shared strings
        /// come from the shared string table, and String-typed cells return their raw value. Styled
        /// cells are converted according to the number format id of their CellFormat. Unstyled
        /// cells of any other type return the raw stored value.
        /// </summary>
        private static string GetCellValue(SpreadsheetDocument document, Cell cell)
        {
            if (cell.CellValue == null)
            {
                if (cell.InnerText == null)
                    return oa.oi.a();
                else
                    return cell.InnerText;
            }
            string value = cell.CellValue.InnerText;
            if (cell.DataType != null && cell.DataType.Value == CellValues.SharedString)
                return document.WorkbookPart.SharedStringTablePart.SharedStringTable.ChildElements[Int32.Parse(value)].InnerText;
            else if (cell.DataType != null && cell.DataType.Value == CellValues.String)
                return value;
            else if (cell.StyleIndex != null)
            {
                uint styleIndex = ((CellFormat)document.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.ChildElements[Int32.Parse(cell.StyleIndex.InnerText)]).NumberFormatId.Value;
                switch (styleIndex)
                {
                    case 14:
                    case 15:
                    case 16:
                    case 17:
                    case 18:
                    case 19:
                    case 20:
                    case 21:
                    case 22:
                    case 30:
                    case 34:
                    case 45:
                    case 46:
                    case 47:
                    case 51:
                    case 52:
                    case 53:
                    case 55:
                    case 56:
                    case 58:
                    case 164:
                    case 165:
                    case 166:
                    case 167:
                    case 168:
                    case 169:
                    case 170:
                    case 171:
                    case 172:
                    case 173:
                    case 174:
                    case 175:
                    case 176:
                    case 177:
                    case 178:
                    case 179:
                    case 180:
                    case 181:
                    case 182:
                    case 183:
                    case 184:
                    case 185:
                    case 186:
                    case 187: // Standard Date Format
                        // Splits the serial into whole days and a fraction of a day. A value of
                        // 0.75 has no day part, so it becomes only a long time string for 18:00. A
                        // whole value becomes a short date, and anything else becomes a full date
                        // and time, each formatted in the current culture.
                        decimal daysD = Math.Truncate(Convert.ToDecimal(value.Replace(oa.oi.Hq(), oa.oi.aQ())));
                        decimal timeD = Convert.ToDecimal(value.Replace(oa.oi.Hq(), oa.oi.aQ())) - daysD;
                        if (daysD == 0)
                        {
                            value = DateTime.FromOADate((double)daysD).AddDays((double)timeD).ToLongTimeString(); // Hour

                        }
                        else if (timeD == 0)
                        {
                            value = DateTime.FromOADate((double)daysD).ToShortDateString(); // Date
                        }
                        else
                        {
                            value = DateTime.FromOADate((double)daysD).AddDays((double)timeD).ToString(); // Date Hour
                        }
                        break;
                    case 0: // General
                    case 2: // Number 0.00
                        int Val;
                        // Whole numbers are re-emitted through double formatting. Anything that
                        // does not parse as an int, such as a decimal, keeps its raw stored text.
                        if (int.TryParse(value, out Val))
                        {
                            value = double.Parse(value.Replace(oa.oi.Hq(), oa.oi.aQ())).ToString();
                        }
                        else
                        {
                            value = cell.CellValue.InnerText;
                        }

                        break;
                    default:
                        value = cell.CellValue.InnerText; // StandardFormat
                        break;
                }
            }
            return value;
        }

        /// <summary>
        /// Despite its name this returns the zero-based column index built from the letters of the
        /// cell reference, stopping at the first digit. The first letter is taken as is, and each
        /// further letter computes (running + 1) * 26 + letter. Examples: B3 gives 1, AB5 gives (0
        /// + 1) * 26 + 1 = 27, and BA gives (1 + 1) * 26 + 0 = 52.
        /// </summary>
        private static int GetCellRow(Cell cell)
        {
            UInt32 row = 0;
            int i = 0;
            foreach (char charter in cell.CellReference.ToString().ToUpper().ToArray())
            {
                if (Char.IsLetter(charter))
                {
                    i++; int value = (int)charter - 65;
                    if (row == 0 & i == 1)
                    {
                        row = (UInt32)value;
                    }
                    else
                    {
                        row = ((row + 1) * 26) + (UInt32)value;
                    }
                }
                else { return (int)row; }
            }
            return (int)row;
        }

        /// <summary>
        /// Reads the template path from the same settings record and maps it to a physical path for
        /// a Download object. It then places the resolved link, formatted into a script, in
        /// Ret.JSCode. Failures are returned in Ret rather than thrown.
        /// </summary>
        public static bool DownloadTemplate(EntityObject Entity, string ImportId, ref ProcessHelper Ret)
        {
            try
            {
                EntityObject CurrentImport = new EntityObject(
                  oa.oi.Iy(),
                  oa.oi.IZ() + ImportId + oa.oi.Bo(),
                  Ret.ConfToken);

                Download objDownload = new Download();

                objDownload.Path = Ret.ConfToken.MapPath(CurrentImport[oa.oi.iF()].ToString());
                Ret.JSCode = string.Format(oa.oi.@if(), Ret.ConfToken.ResolveUrl(objDownload.GetLink()));
                Ret.Success = true;


                return Ret.Success;
            }
            catch (Exception Ex)
            {
                Ret.Success = false;
                Ret.LastException = Ex;
                return false;
            }
        }
    }
}
