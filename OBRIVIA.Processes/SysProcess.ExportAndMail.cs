/*
 * Turns scripted SQL procedure and function text into per-object script files in a session folder.
 * It also reads serialized change data for a list of tables, exports each table's first-row script
 * text to a local folder or to a downloadable zip, sends plain-text mail, and unlocks empty key
 * fields on new form records. Results go back through a ProcessManager.ProcessHelper, which
 * carries Success, LastException, Data or extra JSCode. Both local export methods fall back to
 * zipData when no usable target folder is found. zipData then hands the browser a download link
 * instead of writing files in place.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net.Mail;
using System.Text;
using System.Text.RegularExpressions;
using System.Data;
using OBRIVIA.Processing;
using OBRIVIA.Web;
using Microsoft.SqlServer.Management.Smo;
using OBRIVIA.Exceptions;
using System.IO.Compression;
using OBRIVIA.Objects;
using OBRIVIA.Localization;
using System.Data.SqlClient;
using OBRIVIA.Data;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Security;
using System.Net;
using Newtonsoft.Json;
using OBRIVIA.Utilities;
using OBRIVIA.Utilities.General;

namespace OBRIVIA
{
    public partial class SysProcess
    {                
        /// <summary>
        /// Rewrites a procedure script so its header comes first, then writes everything to one
        /// .sql file named after the procedure inside sessionFolder. The header starts as the
        /// single line with the create-procedure prefix. It is cleaned of grant options and
        /// dependency markers, its bracketed parameters are normalized, and declaration lines for
        /// configuration values and paths can be folded into it. The other lines that survive the
        /// filters become the body. Each body line is followed by a newline, the end-of-process
        /// line and another newline.
        /// </summary>
        private static void ModifySPHeaders(List<string> sp_code, string sp_name, string sessionFolder)
        {
            string head_grant_options = Constants.SYSPROCESS_HEAD_GRANT_OPTIONS;
            string head_dependence = Constants.SYSPROCESS_HEAD_DEPENDENCE;
            // Single throws if no line, or more than one line, starts with the create-procedure
            // prefix, so the script must contain exactly one such header line.
            string first_line = sp_code.Single(v => v.StartsWith(Constants.SYSPROCESS_HEAD_BEGIN_CREATE_PROC));
            first_line = Regex.Replace(first_line, head_grant_options, Constants.STRING_EMPTY);
            first_line = Regex.Replace(first_line, head_dependence, Constants.SYSPROCESS_HEAD_DEPENDENCE_REPLACE);

            // Each bracket match is cleaned by removing the remark delimiter and line-break
            // constants and trimming. Every match except the first is prefixed with a single
            // quote, and every match except the last loses its commas and gets the comma separator
            // plus a space appended. With three matches A, B, C the result is A-clean + separator,
            // quote + B-clean + separator, quote + C-clean. Replace is a text substitution of
            // every occurrence of the match in the current header, and it is done on the already
            // edited header.
            MatchCollection oMatchCollection = Regex.Matches(first_line, Constants.SYSPROCESS_REGEXP_BRACKETS);
            int hc = 1;
            foreach (Match oMatch in oMatchCollection)
            {
                if (hc == 1)
                {
                    // A lone match is both first and last, so it is only cleaned, with no quote
                    // and no trailing separator.
                    if (hc == oMatchCollection.Count)
                    {
                        first_line = first_line.Replace(oMatch.Value, oMatch.Value.Replace(Constants.SENTENCE_REM_DELIMITER, Constants.STRING_EMPTY).Replace(Constants.SYSPROCESS_HEAD_LINE_BREAK, Constants.STRING_EMPTY).Trim());
                    }
                    else
                    {
                        first_line = first_line.Replace(oMatch.Value, oMatch.Value.Replace(Constants.SENTENCE_REM_DELIMITER, Constants.STRING_EMPTY).Replace(Constants.SYSPROCESS_HEAD_LINE_BREAK, Constants.STRING_EMPTY).Replace(Constants.COMMA_SEPARATOR, Constants.STRING_EMPTY).Trim() + Constants.COMMA_SEPARATOR + Constants.EMPTY_SPACE);
                    }                    
                }
                else
                {
                    if (hc == oMatchCollection.Count)
                    {
                        first_line = first_line.Replace(oMatch.Value, Constants.SINGLE_QUOTATION_MARK + oMatch.Value.Replace(Constants.SENTENCE_REM_DELIMITER, Constants.STRING_EMPTY).Replace(Constants.SYSPROCESS_HEAD_LINE_BREAK, Constants.STRING_EMPTY).Trim());
                    }
                    else
                    {
                        first_line = first_line.Replace(oMatch.Value, Constants.SINGLE_QUOTATION_MARK + oMatch.Value.Replace(Constants.SENTENCE_REM_DELIMITER, Constants.STRING_EMPTY).Replace(Constants.SYSPROCESS_HEAD_LINE_BREAK, Constants.STRING_EMPTY).Replace(Constants.COMMA_SEPARATOR, Constants.STRING_EMPTY).Trim() + Constants.COMMA_SEPARATOR + Constants.EMPTY_SPACE);
                    }                    
                }

                hc++;
            }

            // Builds the body from the remaining lines, in their original order, while some
            // declaration lines change the header instead of being copied.
            StringBuilder oStr = new StringBuilder();
            foreach (var l in sp_code)
            {
                // Lines starting with the USE, GO, remark or set-identity prefixes are dropped, as
                // are lines containing the progress-print or raise-error markers.
                if (!(l.StartsWith(Constants.SYSPROCESS_HEAD_USE) || l.StartsWith(Constants.SYSPROCESS_HEAD_GO) || l.StartsWith(Constants.SYSPROCESS_HEAD_REM)) && !(l.Contains(Constants.SYSPROCESS_HEAD_PRINT_PROGRESS) || l.Contains(Constants.SYSPROCESS_HEAD_RISE_ERROR)) && !(l.StartsWith(Constants.SYSPROCESS_HEAD_SET_IDENTITY)))
                {
                    if (l.StartsWith(Constants.SYSPROCESS_HEAD_BEGIN_DECLARATION)) 
                    {
                        // A configuration declaration that its regex can parse is not copied to
                        // the body. Instead, the header is edited, and lines that fail to parse
                        // are kept as ordinary body lines.
                        if (l.Contains(Constants.SYSPROCESS_HEAD_ADD_CONFIGURATION))
                        {
                            Regex oRgx = new Regex(Constants.SYSPROCESS_PARSE_CONFIGURATION_RGX, RegexOptions.Singleline);
                            Match oMatch = oRgx.Match(l);
                            if (oMatch.Success)
                            {
                                // The pattern is built from the captured value, escaped so regex
                                // characters in it are matched literally. The replacement count of
                                // 1 means only the first matching spot in the header gets the
                                // declaration prefix.
                                Regex oRgxReplace = new Regex(Constants.SYSPROCESS_PARSE_CONFIGURATION_DECLARATION + Regex.Escape(oMatch.Groups[Constants.VALUE_LITERAL].Value) + Constants.SYSPROCESS_PARSE_CONFIGURATION_DECLARATION_RGX_V, RegexOptions.Multiline);
                                first_line = oRgxReplace.Replace(first_line, new MatchEvaluator(v => {
                                    return Constants.SYSPROCESS_PARSE_CONFIGURATION_DECLARATION_REPLACE + v.Value;
                                }), 1);
                            }
                            else
                            {
                                oStr.Append(l);
                                oStr.Append(System.Environment.NewLine);
                                oStr.Append(Constants.END_PROCESS_LINE);
                                oStr.Append(System.Environment.NewLine);
                            }
                        }
                        else if (l.Contains(Constants.SYSPROCESS_HEAD_CONFIGURATION_PATH))
                        {
                            Regex oRgx = new Regex(Constants.SYSPROCESS_PARSE_CONFIGURATION_PATH_RGX, RegexOptions.Singleline);
                            Match oMatch = oRgx.Match(l);
                            if (oMatch.Success)
                            {
                                // The path parameter is inserted one character before the last
                                // closing parenthesis of the header. If the header had bracketed
                                // parameters, a parameter separator and a newline go first so the
                                // new one follows them. If the header has no closing parenthesis,
                                // the line stays in the body.
                                int index = first_line.LastIndexOf(Constants.CLOSED_PARENTHESIS);
                                if (index != -1)
                                {
                                    if (oMatchCollection.Count > 0)
                                    {
                                        // Inside the inserted text, remark delimiters in the
                                        // matched value become single quotes.
                                        first_line = first_line.Insert(index - 1, Constants.SYSPROCESS_HEAD_PARAM_SEPARATOR + System.Environment.NewLine + Constants.SINGLE_QUOTATION_MARK + oMatch.Value.Replace(Constants.SENTENCE_REM_DELIMITER, Constants.SINGLE_QUOTATION_MARK));
                                    }
                                    else
                                    {
                                        first_line = first_line.Insert(index - 1, Constants.SINGLE_QUOTATION_MARK + oMatch.Value.Replace(Constants.SENTENCE_REM_DELIMITER, Constants.SINGLE_QUOTATION_MARK));
                                    }
                                }
                                else
                                {
                                    oStr.Append(l);
                                    oStr.Append(System.Environment.NewLine);
                                    oStr.Append(Constants.END_PROCESS_LINE);
                                    oStr.Append(System.Environment.NewLine);
                                }
                            }
                            else
                            {
                                oStr.Append(l);
                                oStr.Append(System.Environment.NewLine);
                                oStr.Append(Constants.END_PROCESS_LINE);
                                oStr.Append(System.Environment.NewLine);
                            }
                        }
                        else
                        {
                            oStr.Append(l);
                            oStr.Append(System.Environment.NewLine);
                            oStr.Append(Constants.END_PROCESS_LINE);
                            oStr.Append(System.Environment.NewLine);
                        }
                    }
                    else if (l.StartsWith(Constants.SYSPROCESS_HEAD_EXEC) && l.Contains(Constants.SYSPROCESS_HEAD_SP))
                    {
                        // Procedure-call lines stay in the body but lose their grant options,
                        // using the same pattern as the header.
                        oStr.Append(Regex.Replace(l, head_grant_options, Constants.STRING_EMPTY));
                        oStr.Append(System.Environment.NewLine);
                        oStr.Append(Constants.END_PROCESS_LINE);
                        oStr.Append(System.Environment.NewLine);
                    }
                    else
                    {
                        oStr.Append(l);
                        oStr.Append(System.Environment.NewLine);
                        oStr.Append(Constants.END_PROCESS_LINE);
                        oStr.Append(System.Environment.NewLine);
                    }
                }
            }

            // WriteAllText overwrites any existing file of the same name, so rerunning the export
            // in the same session replaces earlier output.
            File.WriteAllText(Path.Combine(sessionFolder, sp_name + Constants.SQL_FILE_EXTENSION), first_line + Constants.END_PROCESS_LINE + System.Environment.NewLine + oStr.ToString());
        }

        /// <summary>
        /// Writes a function script to sessionFolder as function_name plus the SQL extension. Only
        /// the USE, GO and remark lines are filtered out, and the header is not rewritten. The kept
        /// lines are wrapped with the same newline, end-of-process line and newline sequence used
        /// for procedures.
        /// </summary>
        private static void ModifyFunctionHeaders(StringCollection function_code, string function_name, string sessionFolder)
        {
            StringBuilder oStr = new StringBuilder();
            foreach (string l in function_code)
            {
                if (!(l.StartsWith(Constants.SYSPROCESS_HEAD_USE) || l.StartsWith(Constants.SYSPROCESS_HEAD_GO) || l.StartsWith(Constants.SYSPROCESS_HEAD_REM)))
                {
                    oStr.Append(l);
                    oStr.Append(System.Environment.NewLine);
                    oStr.Append(Constants.END_PROCESS_LINE);
                    oStr.Append(System.Environment.NewLine);  
                }
            }

            File.WriteAllText(Path.Combine(sessionFolder, function_name + Constants.SQL_FILE_EXTENSION), oStr.ToString());
        }

        /// <summary>
        /// For each table name, runs a query against the application server that filters on the
        /// given date. It reads the serialized column of the first result row and collects a
        /// trimmed slice of it. The list is returned in Ret.Data under the VALUE key. Whenever the
        /// method returns, it returns true; any failure sets Ret and is rethrown as a
        /// LocalizedException.
        /// </summary>
        public static bool GetTableChanges(IEntity Entity, string date, string tables_string, ref ProcessManager.ProcessHelper Ret)
        {
            try
            {
                DataManager oMngr = new DataManager(SPs.OAppServer, false);

                Utilities.General.BaseCollection oColl = new Utilities.General.BaseCollection();
                List<string> IgnoreRet = new List<string>();

                // Split treats every character of the pipe separator constant as a delimiter, and
                // blank pieces from doubled or trailing separators are skipped.
                string[] tables = tables_string.Split(Constants.PIPE_DATA_SEPARATOR.ToCharArray());

                foreach (string t in tables)
                {
                    if (!Utilities.General.Util.IsBlank(t))
                    {
                        string wh = Constants.BRACKET_CLOSURE + t + Constants.CLOSED_PARENTHESIS_QUERY_ESCAPE + date + Constants.BRACKET_CLOSURE_ESCAPED;
                        // The query must return at least one row, because Rows[0] of the first
                        // table is read directly. If there is no row, the indexer throws and the
                        // catch below handles it.
                        string d = Utilities.SQL.SQLUtilities.DataRowToList(oMngr.DataSet(Constants.STRING_PROJECT_COMPARISSON_RET + t + Constants.SYSPROCESS_TABLE_CHANGES_WHERE + wh + Constants.SYSPROCESS_TABLE_CHANGES_END).Tables[0].Rows[0], GlobalVars.ConfToken, false)[Constants.SERIALIZED_NAME] as string;
                        // Drops the first three and last two characters of the serialized text. A
                        // value of length 10 keeps characters 3 through 7, five in all. A value
                        // shorter than five characters makes Substring throw.
                        IgnoreRet.Add(d.Substring(3, d.Length - 5));
                    }
                }
                
                
                oColl.Add(Constants.VALUE, IgnoreRet);

                Ret.Data = oColl;
                Ret.Success = true;

                return true;
            }
            catch (Exception ex)
            {
                // Ret is updated before rethrowing so that a caller holding the helper still sees
                // the failure and its original exception.
                Ret.Success = false;	
                Ret.LastException = ex;
                throw new LocalizedException(ex);
                
            }

        }

        /// <summary>
        /// Packs the first row's data of every qualifying table into an in-memory zip. It saves the
        /// zip under the temp folder with a time and date based name and appends script to t.JSCode
        /// that resolves a one-time download link. Only tables whose first row has a non-blank
        /// alias and a non-blank data value become entries.
        /// </summary>
        private static void zipData(IEntity Entity, DataSet dData, ProcessManager.ProcessHelper t)
        {
            ICurrent oCurrent = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));

            using (MemoryStream ms = new MemoryStream())
            {
                // The archive is opened with leaveOpen true, so the memory stream survives the
                // archive's disposal. The archive must be disposed first, at the end of this using
                // block, so the zip is finished before the stream is copied out.
                using (ZipArchive archive = new ZipArchive(ms, ZipArchiveMode.Create, true))
                {
                    foreach (DataTable tp in dData.Tables)
                    {
                        if (tp.Rows.Count > 0 && !Utilities.General.Util.IsBlank(tp.Rows[0][Constants.BUSINESS_PROC_ALIAS]) && !Utilities.General.Util.IsBlank(tp.Rows[0][Constants.BUSINESS_PROC_DATA]))
                        {
                            // Each entry is named after the lowercased alias plus the SQL
                            // extension, so two tables with the same alias would produce two
                            // entries with the same name.
                            using (Stream archiveFile = archive.CreateEntry(tp.Rows[0][Constants.BUSINESS_PROC_ALIAS].ToString().ToLower() + Constants.SQL_FILE_EXTENSION).Open())
                            {
                                // UTF8Encoding(true) writes a byte-order mark at the start of each
                                // entry.
                                using (StreamWriter stream = new StreamWriter(archiveFile, new UTF8Encoding(true)))
                                {
                                    stream.Write(tp.Rows[0][Constants.BUSINESS_PROC_DATA]);
                                }
                            }
                        }
                    }
                }

                string tPath = oCurrent.MapPath(Constants.SYSPROCESS_TEMP_FOLDER);
                // The file name is appended straight to the mapped folder path, so that path is
                // expected to end with a separator.
                string fileName = Constants.SYSTEM_TEMP_TIMESTAMP_PREFIX + DateTime.Now.ToString(Constants.SYSPROCESS_TIME_FORMAT) + Constants.UNDERSCORE + DateTime.Now.ToString(Constants.SYSPROCESS_DATE_FORMAT) + Constants.ZIP_FILE_EXTENSION;
                
                if (!Directory.Exists(tPath))
                {
                    Directory.CreateDirectory(tPath);
                }

                if (File.Exists(tPath + fileName))
                {
                    File.Delete(tPath + fileName);
                }
                using (var fileStream = new FileStream(tPath + fileName, FileMode.Create))
                {
                    // The stream position is at the end after writing, so it is rewound before
                    // copying, or nothing would be copied.
                    ms.Seek(0, SeekOrigin.Begin);
                    ms.CopyTo(fileStream);
                }

                Utilities.Download down = new Utilities.Download();
                down.Path = tPath + fileName;
                // The saved zip is marked for deletion once downloaded, so the temp folder does
                // not keep it.
                down.DeleteAfterDownload = true;
                t.JSCode += string.Format(Constants.JS_CONCAT_RESOLVE_URL, Entity.ConfToken.ResolveUrl(down.GetLink()));
            }
        }

        /// <summary>
        /// Writes each qualifying table's first-row data as lowercased alias.sql files into an
        /// export folder and appends a translated status line to outStr. If no folder is found, it
        /// reports failure and offers the data as a zip download through zipData instead.
        /// </summary>
        private static void localExportTable(IEntity Entity, DataSet dData, ProcessManager.ProcessHelper t, ref string outStr)
        {
            Translator oTrans = new Translator();
            string directory;
            // Despite its name, error stays true when a usable folder is known and becomes false
            // when the search fails; true leads to writing files.
            bool error = true;

            // A configured export folder is used as mapped, without checking that it exists;
            // File.Create will fail if it does not.
            if (Config.AppSettings.Contains(Constants.SYSPROCESS_EXPORT_FOLDER) && !Util.IsBlank(Config.AppSettings[Constants.SYSPROCESS_EXPORT_FOLDER].Value))
            {
                directory = t.ConfToken.MapPath(Config.AppSettings[Constants.SYSPROCESS_EXPORT_FOLDER].Value);
            }
            else 
            {
                directory = t.ConfToken.MapPath(Constants.SYSPROCESS_ROOT_LOCAL_EXPORT);
                // The trailing backslash is removed so that GetFileName returns the last folder
                // name and GetParent moves up one level instead of returning the same folder.
                if (directory.EndsWith(Constants.BACKSLASH))
                {
                    directory = directory.Remove(directory.Length - 1);
                }
                string dirName = Path.GetFileName(directory);
                DirectoryInfo oRoot = Directory.GetParent(directory);

                if (!Util.IsBlank(oRoot))
                {
                    // The first candidate is the mapped folder itself plus the table folder path.
                    // For a mapped root of C:\a\b\web\, this becomes C:\a\b\web followed by that
                    // path.
                    directory = oRoot.FullName + Constants.BACKSLASH + dirName + Constants.SYSPROCESS_EXPORT_TABLE_FOLDER_PATH;
                    if (!Directory.Exists(directory))
                    {
                        // The fallback climbs two more levels from the parent. In the example,
                        // that is from C:\a\b to the root C:\, then appends the table folder
                        // constant. A missing level or a missing folder ends the search with error
                        // set to false.
                        oRoot = oRoot.Parent;
                        if (!Util.IsBlank(oRoot))
                        {
                            oRoot = oRoot.Parent;
                            if (!Util.IsBlank(oRoot))
                            {
                                directory = oRoot.FullName + Constants.SYSPROCESS_EXPORT_TABLE_FOLDER;
                                if (!Directory.Exists(directory))
                                {
                                    error = false;
                                }
                            }
                            else
                            {
                                error = false;
                            }
                        }
                        else
                        {
                            error = false;
                        }
                    }
                }
                else
                {
                    error = false;
                }
            }

            if (error)
            {
                // Guarantees a trailing backslash, because file paths are built by plain
                // concatenation.
                if (!directory.EndsWith(Constants.BACKSLASH))
                {
                    directory = directory + Constants.BACKSLASH;
                }

                foreach (DataTable tp in dData.Tables)
                {
                    if (tp.Rows.Count > 0 && !Util.IsBlank(tp.Rows[0][Constants.BUSINESS_PROC_ALIAS]) && !Util.IsBlank(tp.Rows[0][Constants.BUSINESS_PROC_DATA]))
                    {
                        string path = directory + tp.Rows[0][Constants.BUSINESS_PROC_ALIAS].ToString().ToLower() + Constants.SQL_FILE_EXTENSION;
                        // Any existing file with the same name is deleted and then created again,
                        // so each export fully replaces the previous one.
                        if (File.Exists(path))
                        {
                            File.Delete(path);
                        }
                        using (Stream archiveFile = File.Create(path))
                        {
                            using (StreamWriter stream = new StreamWriter(archiveFile, new UTF8Encoding(true)))
                            {
                                stream.Write(tp.Rows[0][Constants.BUSINESS_PROC_DATA]);
                            }
                        }
                    }
                }
                // The success message ends with the folder actually written, followed by the
                // remark delimiter, so several exports can be appended to one outStr.
                outStr += oTrans.Translate(Constants.LOCALIZATION_SUCCESFULLY_WRITTEN, Localization.eTranslation_Areas.ENGLISH_SUGGEST_VALUES) + directory + Constants.SENTENCE_REM_DELIMITER;
            }
            else
            {
                outStr += oTrans.Translate(Constants.LOCALIZATION_UNSUCCESFULLY_WRITTEN, Localization.eTranslation_Areas.ENGLISH_SUGGEST_VALUES) + Constants.SENTENCE_REM_DELIMITER;
                // On failure the same data still reaches the user, as a zip download attached to
                // t.
                zipData(Entity, dData, t);
            }
        }

        /// <summary>
        /// Works like localExportTable, except that the folder name comes from ProceduresFolder
        /// instead of the mapped root. The candidate is the parent plus ProceduresFolder twice,
        /// nested, plus the table folder path. The fallback uses the great-grandparent with the
        /// stored-procedure root constant and the same nested pair.
        /// </summary>
        private static void localExportStoredProcedure(IEntity Entity, string ProceduresFolder, DataSet dData, ProcessManager.ProcessHelper t, ref string outStr)
        {
            Translator oTrans = new Translator();
            string directory;
            bool error = true;

            if (Config.AppSettings.Contains(Constants.SYSPROCESS_EXPORT_FOLDER) && !Util.IsBlank(Config.AppSettings[Constants.SYSPROCESS_EXPORT_FOLDER].Value))
            {
                directory = t.ConfToken.MapPath(Config.AppSettings[Constants.SYSPROCESS_EXPORT_FOLDER].Value);
            }
            else
            {
                directory = t.ConfToken.MapPath(Constants.SYSPROCESS_ROOT_LOCAL_EXPORT);
                if (directory.EndsWith(Constants.BACKSLASH))
                {
                    directory = directory.Remove(directory.Length - 1);
                }
                string dirName = ProceduresFolder;
                DirectoryInfo oRoot = Directory.GetParent(directory);

                if (!Util.IsBlank(oRoot))
                {
                    // With parent C:\a\b and ProceduresFolder P, the first candidate is C:\a\b\P\P
                    // followed by the table folder path.
                    directory = oRoot.FullName + Constants.BACKSLASH + dirName + Constants.BACKSLASH + dirName + Constants.SYSPROCESS_EXPORT_TABLE_FOLDER_PATH;
                    if (!Directory.Exists(directory))
                    {
                        oRoot = oRoot.Parent;
                        if (!Util.IsBlank(oRoot))
                        {
                            oRoot = oRoot.Parent;
                            if (!Util.IsBlank(oRoot))
                            {
                                // This fallback only sets error to false when the folder is
                                // missing, and the existence of a configured folder is never
                                // checked.
                                directory = oRoot.FullName + Constants.SYSPROCESS_EXPORT_STORED_NEW_ROOT + dirName + Constants.BACKSLASH + dirName + Constants.SYSPROCESS_EXPORT_TABLE_FOLDER_PATH;
                                if (!Directory.Exists(directory))
                                {
                                    error = false;
                                }
                            }
                            else
                            {
                                error = false;
                            }
                        }
                        else
                        {
                            error = false;
                        }
                    }
                }
                else
                {
                    error = false;
                }
            }

            if (error)
            {
                if (!directory.EndsWith(Constants.BACKSLASH))
                {
                    directory = directory + Constants.BACKSLASH;
                }

                foreach (DataTable tp in dData.Tables)
                {
                    if (tp.Rows.Count > 0 && !Util.IsBlank(tp.Rows[0][Constants.BUSINESS_PROC_ALIAS]) && !Util.IsBlank(tp.Rows[0][Constants.BUSINESS_PROC_DATA]))
                    {
                        string path = directory + tp.Rows[0][Constants.BUSINESS_PROC_ALIAS].ToString().ToLower() + Constants.SQL_FILE_EXTENSION;
                        if (File.Exists(path))
                        {
                            File.Delete(path);
                        }
                        using (Stream archiveFile = File.Create(path))
                        {
                            using (StreamWriter stream = new StreamWriter(archiveFile, new UTF8Encoding(true)))
                            {
                                stream.Write(tp.Rows[0][Constants.BUSINESS_PROC_DATA]);
                            }
                        }
                    }
                }
                outStr += oTrans.Translate(Constants.LOCALIZATION_SUCCESFULLY_WRITTEN, Localization.eTranslation_Areas.ENGLISH_SUGGEST_VALUES) + directory + Constants.SENTENCE_REM_DELIMITER;
            }
            else
            {
                outStr += oTrans.Translate(Constants.LOCALIZATION_UNSUCCESFULLY_WRITTEN, Localization.eTranslation_Areas.ENGLISH_SUGGEST_VALUES) + Constants.SENTENCE_REM_DELIMITER;
                zipData(Entity, dData, t);
            }
        }

        /// <summary>
        /// Sends Body as a plain-text message to one or more addresses. It records the outcome in
        /// Ret and returns true on success, and false with Ret.LastException set on any failure,
        /// including address parsing and SMTP errors. The message is disposed in every case.
        /// </summary>
        public static bool SendMail(OBRIVIA.Objects.EntityObject Entity, string EMail, string subject, string Body, ref ProcessManager.ProcessHelper Ret)
        {
            //Instanciamos un nuevo objeto de tipo MailMessage
            MailMessage correo = new MailMessage();
            try
            {
                // With an entity, subject and body placeholders are expanded by Entity.ParseString
                // before sending. Without one, the text is sent as given.
                if (Entity != null)
                {
                    subject = Entity.ParseString(subject);
                    Body = Entity.ParseString(Body);
                }

                correo.Subject = subject;
                // A semicolon-separated list adds each non-blank piece as a recipient, so empty
                // pieces from trailing or doubled semicolons are ignored. A single address is
                // added as is.
                if (EMail.Contains(Constants.SEMI_COLON))
                {
                    foreach (string em in EMail.Split(Constants.SEMI_COLON.ToCharArray()))
                    {
                        if (em.Trim() != null && em.Trim().Length > 0)
                        {
                            correo.To.Add(em);
                        }
                    }
                }
                else
                {
                    correo.To.Add(EMail);
                }

                SmtpClient smtp = new SmtpClient();
                EmailAccount account = null;
                
                // The logged-in user's SMTP account is preferred. The entity's configuration token
                // is used only when no one is logged in or the global token is blank.
                if (GlobalVars.IsLoggedIn && !Util.IsBlank(GlobalVars.ConfToken))
                {
                    account = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings;
                }
                else if (!Util.IsBlank(Entity) && !Util.IsBlank(Entity.ConfToken))
                {
                    account = Entity.ConfToken.UserSecurity.EmailAccountSettings;                    
                }

                // Without an account, the SmtpClient keeps the host, port and sender from its
                // default configuration, and From is left unset here.
                if (account != null)
                {
                    smtp.Host = account.SMTPHost;
                    smtp.Credentials = new System.Net.NetworkCredential(account.UserName, account.MailPassword);
                    smtp.Port = account.SMTPPort;
                    smtp.EnableSsl = account.UseSSL;
                    correo.From = new MailAddress(account.Account, account.VisibleName);
                }  
                //Podemos hacer varias cosas con AlternateViews, por ejemplo mandar el mismo mensaje pero en Texto plano,
                //en el ejemplo, primero especificamos el cuerpo en texto plano y lo agregamos como AlternateView al mensaje
                //Lo agregamoas como texto plano
                AlternateView plainView = AlternateView.CreateAlternateViewFromString(Body, null, Constants.TEXT_PLAIN);
                // Only the plain-text alternate view carries the body; the main Body property is
                // never set.
                correo.AlternateViews.Add(plainView);

                //Por último enviamos el mensaje
                correo.IsBodyHtml = false;

                smtp.Send(correo); //Este metodo lanza un Exception si no fue ejecutado correctamente
                Ret.Success = true;
                Ret.SuccessMessage = string.Format(Constants.SYSPROCESS_SEND_EMAIL_OK);
                return true;
            }
            catch (Exception e)
            {
                // Failures are reported through Ret and the return value, without rethrowing,
                // unlike GetTableChanges.
                Ret.Success = false;
                Ret.LastException = e;
                return false;
            }
            finally
            {
                correo.Dispose();
            }

        }

        /// <summary>
        /// On form load, returns actions that enable key fields of a new record that have no value
        /// yet. Existing records get an empty list, and a failure returns null with Ret.Success
        /// false.
        /// </summary>
        public static List<ProcessManager.FormAction> UnlockKeyFieldsLoadProcess(ProcessManager.FormSender aSender, ref ProcessManager.ProcessHelper Ret)
        {
            try
            {
                EntityObject Entity = aSender.Entity;
                List<ProcessManager.FormAction> oRet = new List<ProcessManager.FormAction>();

                // Saved records get no actions, so their key fields keep whatever enabled state
                // the form already has.
                if (Entity.IsNew)
                {
                    foreach (string key in Entity.KeyCollection.Keys)
                    {
                        // Only keys whose submitted form value is blank are unlocked. Keys that
                        // arrive with a value stay as the form set them.
                        if (Util.IsBlank(aSender.FormValues[key]))
                        {
                            oRet.Add(new ProcessManager.FormAction() { PropertyName = key, changeEnabled = true, newEnabled = true });                            
                        }
                    }
                }
                Ret.Success = true;
                return oRet;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return null;
            }
        }
    }
}
