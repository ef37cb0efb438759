/*
 * Stores, lists, appends to, edits, links, deletes, zips and mails documents attached to records.
 * Each public operation reads the object's configuration through GetConfig and sends the call to
 * an FLX branch when the lowercased mode equals Constants.oOBRIVIA, and to an ERP branch
 * otherwise. Branches check view, insert, update or delete rights on EntityObject instances, build
 * filters from constant fragments and escaped values, and return DocumentResult objects with
 * download links. Insert, update and delete run configured process chains around the data change;
 * a chain returning script pauses the call, and passing the returned process name back resumes it.
 * Failures are rethrown as LocalizedException, while refusals come back as flags.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.IO.Compression;
using OBRIVIA.Security;
using OBRIVIA.Objects;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using System.Net.Mail;
using OBRIVIA.Localization;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Mails;
using OBRIVIA.Processing;
using OBRIVIA.Environment;
using OBRIVIA.Web;

namespace OBRIVIA.UI
{
    /// <summary>
    /// Callers use the class only through its static members. Each public method resolves the mode
    /// once and hands off to a private FLX or ERP variant. The two variants repeat the same
    /// permission, query and result-building steps against different tables and column constants.
    /// The only shared state is oLock.
    /// </summary>
    public class DocumentManager
    {

        /// <summary>
        /// Static, so one lock object is shared by every thread in the process. SetDocumentERP
        /// holds it only around the first EntityObject.Insert, so two concurrent ERP uploads in
        /// this process never run that insert at the same time. The lock does not cover the later
        /// content and reference inserts or the file write.
        /// </summary>
        private static object oLock = new object();

        /// <summary>
        /// Doubles every single quote so a value can sit inside a quoted SQL literal that is built
        /// by string concatenation; for example O'Brien becomes O''Brien. A null input returns
        /// null, and concatenating null into the query text adds nothing.
        /// </summary>
        private static string EscapeSqlLiteral(string sValue)
        {
            return sValue == null ? null : sValue.Replace("'", "''");
        }

        /// <summary>The document type and action of a chatter message's attachment: a file stored on disk.</summary>
        public const string TYPE_TELNOVIK_ATTACH = Constants.sBase64;
        /// <summary>
        /// Has the same value as Constants.sDisk, the DocAction that SetDocumentFLX turns into a
        /// disk category column name. The constant above likewise equals Constants.sBase64, one of
        /// the DocumentType values that SetDocumentFLX writes to disk.
        /// </summary>
        public const string BUCKET_FILES = Constants.sDisk;

        #region structs
        
        /// <summary>
        /// Per-object document configuration, built by GetConfig2 from the first matching row, with
        /// every string lowercased there. Mode picks the FLX or ERP branch, ERPObjectName feeds the
        /// ERP link and insert paths, DefaultCategoryId fills the category when the caller gives
        /// none, and CategoryFilter is the extra condition used by GetCategories.
        /// </summary>
        [Serializable]
        public class ConfigResult
        {
            /// <summary>
            /// Internal, so code outside the assembly can read every setting except this one. It
            /// holds the lowercased Constants.sDocTable column and is compared with
            /// Constants.oOBRIVIA. Any other value, including an empty one, sends the call to the
            /// ERP branch.
            /// </summary>
            internal string Mode;
            public string ERPObjectName;

            /// <summary>
            /// Lowercased like the other strings. Both insert paths write it as the category only
            /// when the caller's CategoryId is blank.
            /// </summary>
            public string DefaultCategoryId;
            public string CategoryFilter;

            //Dropbox Folder
            public bool dropboxFolderCreate;
            public bool dropboxFolderLink;
            public bool dropboxFileCreate;
            public bool dropboxFileLink;

            //Drive Folder
            public bool driveFolderCreate;
            public bool driveFolderLink;
            public bool driveFileCreate;
            public bool driveFileLink;

            //Folder
            public bool diskFolderCreate;
            public bool diskFolderLink;
            public bool diskFileCreate;
            public bool diskFileLink;

            public string ExtensionId;
            public string Extensions;
        }

        /// <summary>
        /// One category row. GetCategoriesFLX fills it from the FLX category columns and
        /// GetCategoriesERP from Constants.sCategoryId and Constants.sDescription, so both modes
        /// return the same shape.
        /// </summary>
        [Serializable]
        public class CategoryResult
        {
            public string categoryId;
            public string category;
        }

        /// <summary>
        /// Shared result of every document operation, including failures. A permission refusal sets
        /// both permissionError and documentError, a failed process chain sets only
        /// permissionError, and a data or file failure sets only documentError. When jsCode is set
        /// together with lastProcessName or lastAfterProcessName, a process chain stopped after
        /// returning script; passing that name back in a later call starts the chain at the process
        /// after it.
        /// </summary>
        [Serializable]
        public class DocumentResult
        {
            public string docGuid;
            public DateTime creationDate;
            public string category;
            public string categoryId;
            public string description;
            public string downloadLink;
            public string name;
            public string path;
            public string origin;
            public string iconClass;
            public string documentType;
            /// <summary>
            /// Starts empty rather than null, so the EndsWith test in the GetDocument branches
            /// still works for paths with no Constants.sPointChar. An empty extension makes
            /// EndsWith return true, which leaves the download name unchanged.
            /// </summary>
            public string extension = String.Empty;
            public bool documentError = false;
            public bool permissionError = false;
            /// <summary>
            /// AppendToDocument sets it on the result for every chunk except the last.
            /// GetDocumentFLX sets it from Constants.soProgress only when that column exists in the
            /// result set.
            /// </summary>
            public bool inProgress = false;
            /// <summary>
            /// Holds the popup script that the DownloadAllDocuments branches build from
            /// Constants.soPopOut and the zip link. Script returned by process chains goes into
            /// jsCode instead.
            /// </summary>
            public string javacode;
            public string jsCode;
            /// <summary>
            /// Resume markers. lastProcessName belongs to a paused before-chain and
            /// lastAfterProcessName to a paused after-chain. The LastProcessName and
            /// LastAfterProcessName parameters of the Set, Remove and Update methods take them
            /// back.
            /// </summary>
            public string lastProcessName;
            public string lastAfterProcessName;

        }

        #endregion
        #region document

        #region getDocument

        /// <summary>
        /// Gets the documents by ObjectId and ObjectName
        /// </summary>
        /// <param name="ObjectId"></param>
        /// <param name="ObjectName"></param>
        /// <returns></returns>
        public static DocumentResult[] GetDocument(string ObjectId, string ObjectName, string DocGuid = null, string AdditionalWhere = null, string CategoryId = "")
        {
            // GetConfig returns null when no configuration row exists, so reading .Mode throws
            // NullReferenceException for an unknown ObjectName before any document query runs.
            string Mode = GetConfig(ObjectName).Mode;
            // Every Constants.oMetaDouble in AdditionalWhere is replaced with
            // Constants.sInjectionQuotes before either branch receives it. A blank value skips
            // this step, which leaves the filtering to DocGuid or CategoryId.
            if (OBRIVIA.Utilities.General.Util.IsBlank(AdditionalWhere) == false)
            {
                if (AdditionalWhere.Contains(Constants.oMetaDouble))
                {
                    AdditionalWhere = AdditionalWhere.Replace(Constants.oMetaDouble, Constants.sInjectionQuotes);
                }
            }
            // GetConfig2 lowercases Mode and string equality is ordinal, so the FLX branch is
            // reached only when Constants.oOBRIVIA is itself lowercase. Every other mode goes to
            // the ERP reader.
            if (Mode == Constants.oOBRIVIA)
            {
                return GetDocumentFLX(ObjectId, ObjectName, DocGuid, AdditionalWhere, CategoryId);
            }
            else
            {
                return GetDocumentERP(ObjectId, ObjectName, DocGuid, AdditionalWhere, CategoryId);
            }
        }

        /// <summary>
        /// Reads the FLX reference rows of one record and turns each row into a DocumentResult with
        /// a download link. oConfigEntity supplies the key column Constants.oDocTable that is used
        /// to load the target record. The read requires both that record's CanView and
        /// CanViewCollection on the reference configuration. A refusal returns a one-element array
        /// holding an error result instead of throwing. Any exception, including those from per-row
        /// conversions, is rethrown wrapped in LocalizedException.
        /// </summary>
        private static DocumentResult[] GetDocumentFLX(string ObjectId, string ObjectName, string DocGuid = null, string AdditionalWhere = null, string CategoryId = "")
        {
            try
            {
                DocumentResult[] aResults = new DocumentResult[0];
                EntityObject oSettingsEntity = new EntityObject(Constants.sDoc_configuration, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject oConfigEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject targetEntity = new EntityObject(ObjectName, oConfigEntity[Constants.oDocTable].ToString() + Constants.sPoint + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                if (oSettingsEntity.CanViewCollection && targetEntity.CanView)
                {

                    // The base filter ties rows to this ObjectId and ObjectName, both escaped. At
                    // most one extra condition is added, in priority order. A DocGuid selects a
                    // single document, and AdditionalWhere and CategoryId are then ignored.
                    // Without it, AdditionalWhere (already converted by GetDocument) is used.
                    // CategoryId narrows by category only when both of the others are absent.
                    string sTempQuery = Constants.sDoc_object_flx + EscapeSqlLiteral(ObjectId) + Constants.sTableName + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotesClose;

                    if (!Util.IsNull(DocGuid))
                    {
                        sTempQuery += Constants.sCondGuid + EscapeSqlLiteral(DocGuid) + Constants.sInjectionQuotesClose;
                    }
                    else if (!Util.IsBlank(AdditionalWhere))
                    {
                        sTempQuery += Constants.sAnd + AdditionalWhere + Constants.sInjectionQuotesCal;
                    }
                    else if (!String.IsNullOrEmpty(CategoryId))
                    {
                        sTempQuery += Constants.sConCa + CategoryId + Constants.sInjectionQuotesP;
                    }


                    // q counts the results stored so far. The array is regrown by one slot for
                    // each kept row, so after three rows it has length 3 and uses indexes 0 to 2.
                    int q = 0;

                    // The reference view is read through GetDataView with Constants.sDocumentAll,
                    // and the arguments 0 and 5000 bound the window of rows requested.
                    DataTable dr = new EntityCollection(Constants.sDoc_object_references, sTempQuery, OBRIVIA.Web.GlobalVars.ConfToken).GetDataView(Constants.sDocumentAll, 0, 5000, Constants.sEmpty, Constants.sEmpty);

                    foreach (DataRow dRow in dr.Rows)
                    {

                        // Maps the FLX column constants onto the result fields. Convert.ToDateTime
                        // throws on a database null creation date, and the whole call then ends in
                        // the outer catch.
                        DocumentResult dresult = new DocumentResult
                        {
                            docGuid = dRow[Constants.sObjectReferencesGuid].ToString(),
                            name = dRow[Constants.sdocumentname].ToString(),
                            creationDate = Convert.ToDateTime(dRow[Constants.screationdate]),
                            category = dRow[Constants.sdocument_fcategory].ToString(),
                            categoryId = dRow[Constants.sObjectReferencesCategoriaColumn].ToString(),
                            description = dRow[Constants.sdocumentdescription].ToString(),
                            origin = dRow[Constants.sdocumenttablename].ToString(),
                            iconClass = dRow[Constants.sfileiconclass].ToString()
                        };

                        // The progress column is optional in the view, so the table is checked for
                        // it before the value is read. Without the column, inProgress stays false.
                        if (dr.Columns.Contains(Constants.soProgress))
                        {
                            dresult.inProgress = Convert.ToBoolean(dRow[Constants.soProgress]);
                        }

                        // The extension is taken from the stored path, not from the name. It runs
                        // from the last Constants.sPointChar to the end, marker included. A path
                        // without that marker keeps the empty default.
                        if (dRow[Constants.sPath].ToString().Contains(Constants.sPointChar))
                        {
                            dresult.extension = dRow[Constants.sPath].ToString().Substring(dRow[Constants.sPath].ToString().LastIndexOf(Constants.sPointChar));

                        }

                        dresult.documentType = dRow[Constants.ssaved_as].ToString();

                        // The stored path is passed through MapDocumentPath before it reaches
                        // Download. The link expires one hour after this call, and the file is
                        // kept after download.
                        Download downloaddocument = new Download
                        {
                            Path = OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(dRow[Constants.sPath].ToString()),
                            DeleteAfterDownload = false,
                            ExpiredDate = DateTime.Now.AddHours(1)
                        };

                        // When Constants.sextensionsOnName is true, the path's extension is
                        // appended to the download name unless the name already ends with it,
                        // ignoring case. For example, name Invoice with extension X becomes
                        // InvoiceX, while InvoiceX or invoicex stays as it is. When the setting is
                        // false, the name is empty. Convert.ToBoolean throws if the setting is a
                        // database null.
                        if (Convert.ToBoolean(oConfigEntity[Constants.sextensionsOnName]))
                        {
                            downloaddocument.Name = dRow[Constants.sdocumentname].ToString().EndsWith(dresult.extension, StringComparison.OrdinalIgnoreCase) ? dRow[Constants.sdocumentname].ToString() : dRow[Constants.sdocumentname].ToString() + dresult.extension;

                        }
                        else
                        {
                            downloaddocument.Name = Constants.sEmpty;
                        }




                        // downloadLink and path each receive the result of a separate GetLink call
                        // on the same download settings.
                        Download downloaddocumentlink = downloaddocument;
                        dresult.downloadLink = downloaddocumentlink.GetLink();

                        dresult.path = downloaddocumentlink.GetLink();

                        // Appends one item by growing the array. The old array is kept, a new one
                        // with q + 1 slots is allocated, the existing entries are copied (Math.Min
                        // caps the copy at the old length), and the new result is stored at index
                        // q.
                        DocumentResult[] atempResults = aResults;
                        aResults = new DocumentResult[q + 1];
                        Array.Copy(atempResults, aResults, Math.Min(q + 1, atempResults.Length));
                        aResults.SetValue(dresult, q);

                        q++;
                    }
                    return aResults;
                }
                else
                {
                    // A permission refusal is reported inside the array rather than thrown. The
                    // caller gets exactly one result with both error flags set and no document
                    // data.
                    DocumentResult dresult = new DocumentResult
                    {
                        permissionError = true,
                        documentError = true
                    };

                    DocumentResult[] atempResults = aResults;
                    aResults = new DocumentResult[1];
                    Array.Copy(atempResults, aResults, Math.Min(1, atempResults.Length));
                    aResults.SetValue(dresult, 0);
                    return aResults;
                }
            }
            catch (Exception e)
            {
                // Every failure is wrapped again in a new LocalizedException, including a
                // LocalizedException raised inside the try block.
                throw new LocalizedException(e);
            }
        }

        /// <summary>
        /// ERP counterpart of GetDocumentFLX. Rights come from the
        /// Constants.sFindDocumentExtensions entity instead of the FLX reference configuration.
        /// Rows come from Constants.sDoc_object_erp, filtered by the ERP object name read from
        /// oConfigEntity[Constants.sDocID]. Only rows whose Constants.sdocument_source equals
        /// Constants.sDocumentSourceValue become results. Each stored path is handed to Download as
        /// it is, without MapDocumentPath.
        /// </summary>
        private static DocumentResult[] GetDocumentERP(string ObjectId, string ObjectName, string DocGuid = null, string AdditionalWhere = null, string CategoryId = "")
        {
            try
            {
                DocumentResult[] aResults = new DocumentResult[0];
                EntityObject oSettingsEntity = new EntityObject(Constants.sFindDocumentExtensions, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject oConfigEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject targetEntity = new EntityObject(ObjectName, oConfigEntity[Constants.oDocTable].ToString() + Constants.sPoint + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                if (oSettingsEntity.CanViewCollection && targetEntity.CanView)
                {

                    // oConfigEntity[Constants.sDocID] comes from the configuration row and is
                    // appended as it was read. The filter precedence matches the FLX reader:
                    // DocGuid first, then AdditionalWhere, then CategoryId.
                    string sTempQuery = Constants.sDocumentByERPName + EscapeSqlLiteral(ObjectId) + Constants.sErpObjectCondition + oConfigEntity[Constants.sDocID].ToString() + Constants.sInjectionQuotesClose;

                    if (!Util.IsNull(DocGuid))
                    {
                        sTempQuery += Constants.sCondReference + EscapeSqlLiteral(DocGuid) + Constants.sInjectionQuotesClose;
                    }
                    else if (!Util.IsBlank(AdditionalWhere))
                    {
                        sTempQuery += Constants.sAnd + AdditionalWhere + Constants.sInjectionQuotesCal;
                    }
                    else if (!String.IsNullOrEmpty(CategoryId))
                    {
                        sTempQuery += Constants.sConCaERP + CategoryId + Constants.sInjectionQuotesP;
                    }

                    int q = 0;
                    // Uses the same 0 and 5000 window as the FLX reader.
                    foreach (DataRow dRow in new EntityCollection(Constants.sDoc_object_erp, sTempQuery, OBRIVIA.Web.GlobalVars.ConfToken).GetDataView(Constants.sDocumentAll, 0, 5000, Constants.sEmpty, Constants.sEmpty).Rows)
                    {
                        // Rows with any other source are skipped completely and do not advance q.
                        // That is why q, and not the row index, positions each result, so the
                        // array has no gaps.
                        if (dRow[Constants.sdocument_source].ToString() == Constants.sDocumentSourceValue)
                        {
                            DocumentResult dresult = new DocumentResult
                            {
                                docGuid = dRow[Constants.sdocument_reference].ToString(),
                                name = dRow[Constants.sdocument_name].ToString(),
                                creationDate = Convert.ToDateTime(dRow[Constants.sERPcreationdate]),
                                category = dRow[Constants.sCategory].ToString(),
                                categoryId = dRow[Constants.sCategoryId].ToString(),
                                description = dRow[Constants.sDescription].ToString(),
                                origin = dRow[Constants.sdocument_origin].ToString(),
                                iconClass = dRow[Constants.sERPiconclass].ToString(),

                            };

                            if (dRow[Constants.sPath].ToString().Contains(Constants.sPointChar))
                            {
                                dresult.extension = dRow[Constants.sPath].ToString().Substring(dRow[Constants.sPath].ToString().LastIndexOf(Constants.sPointChar));

                            }
                            dresult.documentType = dRow[Constants.sERPsaved_as].ToString();

                            Download downloaddocument = new Download
                            {
                                Path = dRow[Constants.sPath].ToString(),
                                DeleteAfterDownload = false,
                                ExpiredDate = DateTime.Now.AddHours(1)
                            };

                            if (Convert.ToBoolean(oConfigEntity[Constants.sextensionsOnName]))
                            {
                                downloaddocument.Name = dRow[Constants.sdocument_name].ToString().EndsWith(dresult.extension, StringComparison.OrdinalIgnoreCase) ? dRow[Constants.sdocument_name].ToString() : dRow[Constants.sdocument_name].ToString() + dresult.extension;

                            }
                            else
                            {
                                downloaddocument.Name = Constants.sEmpty;
                            }

                            Download downloaddocumentlink = downloaddocument;
                            dresult.downloadLink = downloaddocumentlink.GetLink();

                            dresult.path = downloaddocumentlink.GetLink();

                            DocumentResult[] atempResults = aResults;
                            aResults = new DocumentResult[q + 1];
                            Array.Copy(atempResults, aResults, Math.Min(q + 1, atempResults.Length));
                            aResults.SetValue(dresult, q);

                            q++;
                        }
                    }
                    return aResults;
                }
                else
                {
                    DocumentResult dresult = new DocumentResult
                    {
                        permissionError = true,
                        documentError = true
                    };

                    DocumentResult[] atempResults = aResults;
                    aResults = new DocumentResult[1];
                    Array.Copy(atempResults, aResults, Math.Min(1, atempResults.Length));
                    aResults.SetValue(dresult, 0);
                    return aResults;
                }
            }
            catch (Exception e)
            {
                throw new LocalizedException(e);
            }
        }

        #endregion
        #region appendDocument

        /// <summary>
        /// Appends base64 to an existing document
        /// </summary>
        /// <param name="ObjectName">Object Name</param>
        /// <param name="ObjectId">Object Id</param>
        /// <param name="DocumentId">Document Guid</param>
        /// <param name="Base64">Base64</param>
        /// <param name="LastAppend">Is the last append</param>
        /// <returns>Document result</returns>
        public static DocumentResult AppendToDocument(string ObjectName, string ObjectId, string DocumentId, string Base64, bool LastAppend)
        {
            // Handles chunked uploads. Each call decodes one Base64 chunk and appends it to the
            // file already registered for DocumentId. Bytes always go to the end of the file, so
            // chunks must be sent in order. The body runs inside impersonation, and the value
            // handed back is cast to DocumentResult.
            Impersonate oImpersonate = new Impersonate();
            try
            {
                DocumentResult ders = new DocumentResult();
                ders = (DocumentResult)oImpersonate.startImpersonation(delegate ()
                {

                    ConfigResult config = DocumentManager.GetConfig(ObjectName);
                    // Write rights are checked on the FLX reference configuration or on the ERP
                    // documents entity, depending on the mode. Either insert or update right is
                    // enough; only when both are missing does the call return an error result.
                    EntityObject oWriteEntity = new EntityObject(config.Mode == Constants.oOBRIVIA ? Constants.sDoc_configuration : Constants.sDocumentsERP, OBRIVIA.Web.GlobalVars.ConfToken);
                    if (!oWriteEntity.CanInsert && !oWriteEntity.CanUpdate)
                    {
                        return new DocumentResult { documentError = true, permissionError = true };
                    }
                    string ofullPath = string.Empty;
                    // Both path helpers check view rights again and throw LocalizedException when
                    // the document row is missing. An unknown DocumentId therefore ends in the
                    // outer catch.
                    if (config.Mode == Constants.oOBRIVIA)
                    {
                        ofullPath = GetPathFLX(ObjectName, ObjectId, DocumentId);
                    }
                    else
                    {
                        ofullPath = GetPath(ObjectName, ObjectId, DocumentId);
                    }

                    // Convert.FromBase64String throws FormatException on malformed input before
                    // the file is opened. FileMode.Append opens the file at its end, or creates it
                    // if absent. FileShare.ReadWrite lets other readers and writers keep the file
                    // open at the same time.
                    byte[] ofile = Convert.FromBase64String(Base64);
                    FileStream ostream = new FileStream(ofullPath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
                    ostream.Write(ofile, 0, ofile.Length);
                    ostream.Close();

                    // After the final chunk in FLX mode, the stored procedure
                    // Constants.sRefreshDocumentId runs with the document guid before the document
                    // is read back. ERP mode skips this step.
                    if (LastAppend && config.Mode == Constants.oOBRIVIA)
                    {
                        var dataManager = new DataManager(Constants.sDataManager);
                        var param = new BaseCollection();
                        param.Add(Constants.sdocGuid, DocumentId);

                        BaseCollection oParameters = param;
                        dataManager.ExecuteStored(Constants.sRefreshDocumentId, oParameters);
                    }

                    // The last chunk returns the re-read document. An empty array or a null first
                    // entry sets documentError instead. A permission refusal from GetDocument
                    // arrives as an entry with error flags and is passed on unchanged. Earlier
                    // chunks get a bare result with inProgress set.
                    if (LastAppend)
                    {
                        DocumentResult[] res = DocumentManager.GetDocument(ObjectId, ObjectName, DocumentId);

                        DocumentResult der = new DocumentResult();
                        if (res.Length != 0 && res[0] != null)
                        {
                            der = res[0];
                        }
                        else
                        {
                            der.documentError = true;
                        }
                        return der;
                    }
                    else
                    {
                        return new DocumentResult { inProgress = true };
                    }

                });
                return ders;
            }
            catch (Exception e)
            {
                // If ThrowLocalizedException returns without throwing, the caller gets a result
                // with documentError set.
                LocalizedException.ThrowLocalizedException(e);
                return new DocumentResult { documentError = true };
            }
        }

        /// <summary>
        /// Returns the mapped disk path of one FLX document after checking the same two view rights
        /// as GetDocumentFLX. AppendToDocument, DownloadAllDocumentsFLX and
        /// sendSelectedDocumentsFLX rely on it, so each of them inherits its permission check and
        /// its not-found exception. Only the first matching row is used.
        /// </summary>
        private static string GetPathFLX(string ObjectName, string ObjectId, string DocumentId)
        {
            try
            {
                EntityObject oSettingsEntity = new EntityObject(Constants.sDoc_configuration, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject oConfigEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject targetEntity = new EntityObject(ObjectName, oConfigEntity[Constants.oDocTable].ToString() + Constants.sPoint + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                if (oSettingsEntity.CanViewCollection && targetEntity.CanView)
                {
                    // The object id, object name and document guid are all escaped, and the query
                    // reads the path view Constants.sDoc_object_flx_path.
                    string sTempQuery = Constants.sDoc_object_flx_path + EscapeSqlLiteral(ObjectId) + Constants.sTableName + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes;
                    sTempQuery += Constants.sAndGuid + EscapeSqlLiteral(DocumentId) + Constants.sInjectionQuotes;

                    DataTable dv = new EntityCollection(Constants.sDoc_object_references, sTempQuery, OBRIVIA.Web.GlobalVars.ConfToken).GetDataView(Constants.sDocumentAll, 0, 5000, Constants.sEmpty, Constants.sEmpty);

                    if (dv.Rows.Count > 0)
                    {
                        return OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(dv.Rows[0][Constants.sPath].ToString());
                    }
                    else
                    {
                        throw new LocalizedException(Constants.sDocumentsNotFound);
                    }
                }
                else
                {
                    throw new LocalizedException(Constants.sNotPermisionsToView);
                }
            }
            catch (Exception e)
            {
                // The method's own not-found and permission exceptions are caught here too and
                // wrapped once more.
                throw new LocalizedException(e);
            }
        }

        /// <summary>
        /// ERP counterpart of GetPathFLX. Rights come from Constants.sFindDocumentExtensions and
        /// rows from Constants.sDoc_object_erp. The result goes through MapDocumentPath, unlike the
        /// raw paths that GetDocumentERP hands to Download.
        /// </summary>
        private static string GetPath(string ObjectName, string ObjectId, string DocumentId)
        {
            try
            {
                EntityObject oSettingsEntity = new EntityObject(Constants.sFindDocumentExtensions, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject oConfigEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject targetEntity = new EntityObject(ObjectName, oConfigEntity[Constants.oDocTable].ToString() + Constants.sPoint + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                if (oSettingsEntity.CanViewCollection && targetEntity.CanView)
                {
                    string sTempQuery = Constants.sDocumentPathByERPName + EscapeSqlLiteral(ObjectId) + Constants.sErpObjectCondition + oConfigEntity[Constants.sDocID].ToString() + Constants.sInjectionQuotes;
                    sTempQuery += Constants.sCondERPGuid + EscapeSqlLiteral(DocumentId) + Constants.sInjectionQuotes;

                    DataView dv = new DataView(new EntityCollection(Constants.sDoc_object_erp, sTempQuery, OBRIVIA.Web.GlobalVars.ConfToken).GetDataView(Constants.sDocumentAll, 0, 5000, Constants.sEmpty, Constants.sEmpty));

                    // Sorting by Constants.sdocument_source (ascending, the DataView default)
                    // decides which row wins when a document has several content rows. The first
                    // row after sorting supplies the path.
                    dv.Sort = Constants.sdocument_source;

                    if (dv.Count > 0)
                    {
                        return OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(dv[0][Constants.sPath].ToString());
                    }
                    else
                    {
                        throw new LocalizedException(Constants.sDocumentsNotFound);
                    }
                }
                else
                {
                    throw new LocalizedException(Constants.sNotPermisionsToView);
                }

            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        #endregion
        #region setDocument

        /// <summary>
        /// Set the document
        /// </summary>
        /// <param name="ObjectName">Object name</param>
        /// <param name="ObjectId">Objectid</param>
        /// <param name="DocumentName">Document name</param>
        /// <param name="DocumentType">Document type</param>
        /// <param name="Base64">Base64</param>
        /// <param name="CloudId">Cloud id</param>
        /// <param name="CloudLink">Cloud link</param>
        /// <param name="DownloadLink">Download link</param>
        /// <param name="DocAction">Doc action</param>
        /// <param name="PartialUpload">Is the upload partial</param>
        /// <param name="IgnoreIfExists">If the document already exists ignore</param>
        /// <param name="ConfToken">ConfToken instance</param>
        /// <param name="CategoryId">Document category</param>
        /// <returns>DocumentResult with the new document values</returns>
        public static DocumentResult SetDocument(string ObjectName,
                                                 string ObjectId,
                                                 string DocumentName,
                                                 string DocumentType,
                                                 string Base64,
                                                 string CloudId,
                                                 string CloudLink,
                                                 string DownloadLink,
                                                 string DocAction,
                                                 bool PartialUpload,
                                                 bool IgnoreIfExists = false,
                                                 OBRIVIA.Configuration.Tokens.ConfToken ConfToken = null,
                                                 string CategoryId = "", string LastProcessName = null,
                                                 string LastAfterProcessName = null,
                                                 double? FileSizeBytes = null)
        {
            // Dispatcher for uploads. The FLX branch receives PartialUpload; the ERP branch does
            // not, and receives the ERP object name instead. Both branches get the configured
            // default category for use when CategoryId is blank. A missing configuration row makes
            // configresult null, and reading its Mode then throws.
            ConfigResult configresult = GetConfig(ObjectName);
            if (configresult.Mode == Constants.oOBRIVIA)
            {
                return SetDocumentFLX(ObjectName, ObjectId, DocumentName, DocumentType, Base64, CloudId, CloudLink, DownloadLink, DocAction, configresult.DefaultCategoryId, PartialUpload, IgnoreIfExists, ConfToken, CategoryId, LastProcessName, LastAfterProcessName, FileSizeBytes);
            }
            else
            {
                return SetDocumentERP(ObjectName, configresult.ERPObjectName, ObjectId, DocumentName, DocumentType, Base64, CloudId, CloudLink, DownloadLink, DocAction, configresult.DefaultCategoryId, IgnoreIfExists, ConfToken, CategoryId, LastProcessName, LastAfterProcessName, FileSizeBytes);
            }
        }

        /// <summary>
        /// Set the document
        /// </summary>
        /// <param name="ObjectName">Object name</param>
        /// <param name="ObjectId">Objectid</param>
        /// <param name="DocumentName">Document name</param>
        /// <param name="DocumentType">Document type</param>
        /// <param name="Base64">Base64</param>
        /// <param name="CloudId">Cloud id</param>
        /// <param name="CloudLink">Cloud link</param>
        /// <param name="DownloadLink">Download link</param>
        /// <param name="DocAction">Doc action</param>
        /// <param name="PartialUpload">Is the upload partial</param>
        /// <param name="IgnoreIfExists">If the document already exists ignore</param>
        /// <param name="ConfToken">ConfToken instance</param>
        /// <param name="CategoryId">Document category</param>
        /// <returns>DocumentResult with the new document values</returns>
        public static DocumentResult SetDocumentFLX(string ObjectName,
                                                    string ObjectId,
                                                    string DocumentName,
                                                    string DocumentType,
                                                    string Base64,
                                                    string CloudId,
                                                    string CloudLink,
                                                    string DownloadLink,
                                                    string DocAction,
                                                    string DefaultCategory,
                                                    bool PartialUpload,
                                                    bool IgnoreIfExists = false,
                                                    OBRIVIA.Configuration.Tokens.ConfToken ConfToken = null,
                                                    string CategoryId = "", string LastProcessName = null,
                                                    string LastAfterProcessName = null,
                                                    double? FileSizeBytes = null)
        {
            // Creates an FLX document in three phases, all inside impersonation: the before-insert
            // process chain, the insert itself, and the after-insert chain. The insert step checks
            // the extension, size and category, picks a unique file name, runs
            // Constants.sUploadFile and writes the file. A non-blank LastAfterProcessName skips
            // both the before chain and the insert, so only the after chain resumes. Extension and
            // size problems are thrown; rights, action and path problems come back as flags.
            Impersonate oImpersonate = new Impersonate();

            try
            {
                object oReturn = null;
                DataTable dt = new DataTable();
                DocumentResult documentResult = new DocumentResult();
                Download downloaddocumentlink;

                // Used only to remove every match of Constants.sUrlRedirectRegEx from the base
                // name before that name becomes a file name.
                Regex rgxUrlRedirect = new Regex(Constants.sUrlRedirectRegEx);
                oReturn = oImpersonate.startImpersonation(delegate ()
                {

                    #region localVariables

                    //open configuration configurational query
                    EntityObject oUploadDocumentsConfigurationEntity = new EntityObject(Constants.sDoc_configuration, ConfToken);

                    EntityObject oObjectEntityConfigurationEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes, ConfToken);

                    EntityObject targetEntity = new EntityObject(ObjectName, oObjectEntityConfigurationEntity[Constants.oDocTable].ToString() + Constants.sPoint + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, ConfToken);

                    #endregion
                    #region beforeInsert

                    // The settings of the FLX reference configuration decide which before- and
                    // after-insert processes run.
                    ObjectSettings settings = oUploadDocumentsConfigurationEntity.Configuration;

                    if (Util.IsBlank(LastAfterProcessName))
                    {
                        // The before chain runs when BeforeInsert is set and the insert type is
                        // Standard or ERPStoredProcedure, or whenever InsertProcessName is set,
                        // whatever the type.
                        if ((!Util.IsBlank(settings.BeforeInsert) & (settings.InsertType == ObjectSettings.eUpdateType.Standard | settings.InsertType == ObjectSettings.eUpdateType.ERPStoredProcedure)) || !Util.IsBlank(settings.InsertProcessName))
                        {
                            ProcessManager.ProcessHelper process;
                            // Without an InsertProcessName, the BeforeInsert chain runs from
                            // LastProcessName. With one, the chain starts at the process after
                            // LastProcessName and stops at InsertProcessName. The after chain
                            // later continues from the process after InsertProcessName.
                            if (Util.IsBlank(settings.InsertProcessName))
                            {
                                ProcessManager pr = new ProcessManager(settings.BeforeInsert, Web.GlobalVars.ConfToken);

                                process = pr.runProcessChain(oUploadDocumentsConfigurationEntity, null, LastProcessName, true);
                            }
                            else
                            {
                                ProcessManager pr = new ProcessManager(settings.InsertProcessName, Web.GlobalVars.ConfToken);
                                process = pr.runProcessChainFromUntil(oUploadDocumentsConfigurationEntity, null, pr.getNextProcess(LastProcessName), settings.InsertProcessName);
                            }

                            // A failed chain is reported as a permission error, and nothing is
                            // inserted. A chain that returns script stops the call here and hands
                            // back jsCode together with the process name to resume from.
                            if (!process.Success)
                            {
                                documentResult.permissionError = true;
                                return documentResult;
                            }
                            if (!Util.IsBlank(process.JSCode))
                            {
                                documentResult.lastProcessName = process.LastProcessName;
                                documentResult.jsCode = process.JSCode;
                                return documentResult;
                            }
                        }
                    }

                    #endregion
                    #region insert entity

                    // Requires both the insert right on the reference configuration and the view
                    // right on the target record. If either is missing, both error flags are set.
                    if (oUploadDocumentsConfigurationEntity.CanInsert && targetEntity.CanView)
                    {

                        if (Util.IsBlank(LastAfterProcessName))
                        {
                            // The allowed extensions come from a query formatted with the escaped
                            // object name; the list is lowercased and split on '|'. The file's
                            // extension, lowercased and including its leading
                            // Constants.sPointChar, must equal one entry, unless the whole list
                            // equals Constants.sAllowAllDocs. A name without Constants.sPointChar
                            // makes Substring throw ArgumentOutOfRangeException.
                            string oExtensionList = Convert.ToString(oUploadDocumentsConfigurationEntity.DataManager.GetValue(String.Format(Constants.sArrayfromExtensions, EscapeSqlLiteral(ObjectName))));


                            string[] extensionsOk = oExtensionList.ToLower().Split('|');

                            string extension = DocumentName.Substring(DocumentName.LastIndexOf(Constants.sPointChar)).ToLower();

                            if (extensionsOk.Contains(extension) | oExtensionList == Constants.sAllowAllDocs)
                            {

                                // This check runs after the allow-list, so even an allow-all
                                // configuration rejects names ending in Constants.sDocExtensionExe
                                // or Constants.sDocExtensionDll. The comparison is done in
                                // lowercase.
                                if (DocumentName.ToLower().EndsWith(Constants.sDocExtensionExe) || DocumentName.ToLower().EndsWith(Constants.sDocExtensionDll))
                                {
                                    throw new LocalizedException(Constants.sCantUploadExe);
                                }

                                // The size limit in megabytes comes from Constants.sDocumentSize
                                // and applies only when that setting is present. FileSizeBytes is
                                // used when given; otherwise the size is estimated from the Base64
                                // text as three bytes per four characters. For example, 4,194,304
                                // characters give 3,145,728 bytes, which is 3 MB. A limit of 2
                                // throws, while a limit of 3 passes because the test is strictly
                                // greater than. int.Parse throws on a non-integer setting.
                                if (!Util.IsBlank(oObjectEntityConfigurationEntity[Constants.sDocumentSize]))
                                {
                                    if ((((!Util.IsBlank(FileSizeBytes) ? FileSizeBytes / (1048576) : (Base64.Length * 3d / 4) / (1048576))) > int.Parse(oObjectEntityConfigurationEntity[Constants.sDocumentSize].ToString())))
                                    {
                                        throw new Exception(new Translator().Translate(Constants.sDocumentSizeError, eTranslation_Areas.Knowledge_base) + Constants.sParen + oObjectEntityConfigurationEntity[Constants.sDocumentSize].ToString() + Constants.sMB);
                                    }
                                }

                                // DocAction picks the suffix of the configuration column that
                                // enables this DocumentType for that action. Constants.sDropBox
                                // adds Constants.sDropBoxCategory, and Constants.sDisk adds
                                // Constants.sDisk. Any other action returns a documentError result
                                // without touching the disk or the data.
                                string sCategory;
                                switch (DocAction)
                                {
                                    case Constants.sDropBox:
                                        sCategory = DocumentType + Constants.sDropBoxCategory;
                                        break;
                                    case Constants.sDisk:
                                        sCategory = DocumentType + Constants.sDisk;
                                        break;
                                    default:
                                        documentResult.documentError = true;
                                        return documentResult;
                                }

                                // The composed column name is read as a boolean from the object
                                // configuration. False means the type is not enabled for this
                                // action, and documentError is returned.
                                if (Convert.ToBoolean(oObjectEntityConfigurationEntity[sCategory]))
                                {
                                    //Open Document Name and no Extension
                                    extension = DocumentName.Substring(DocumentName.LastIndexOf(Constants.sPointChar)).ToLower();
                                    // The base name is everything before the last
                                    // Constants.sPointChar, with regex matches removed. tempname
                                    // starts from this base and is the value the collision loop
                                    // varies.
                                    DocumentName = rgxUrlRedirect.Replace(DocumentName.Substring(0, DocumentName.LastIndexOf(Constants.sPointChar)), Constants.sEmpty);
                                    string tempname = DocumentName;
                                    byte[] data = null;
                                    string ofile = string.Empty;

                                    switch (DocumentType)
                                    {
                                        case Constants.sFileSystem:
                                        case Constants.sBase64:

                                            #region escritura fichero

                                            // The bytes are decoded before any folder is created,
                                            // so malformed Base64 throws before anything is
                                            // written. The decoded bytes wait in data and are
                                            // written only after the stored procedure succeeds.
                                            data = Convert.FromBase64String(Base64);
                                            int i = 0;


                                            //Save file

                                            //Save the best root for insert the file.
                                            string rootPath = Convert.ToString(oObjectEntityConfigurationEntity[Constants.sSettingRootPath]);

                                            //Check if it has a valid root.
                                            if (rootPath.Length > 0)
                                            {
                                                //Make sure the root path ends with a separator.
                                                if (!rootPath.EndsWith(Constants.sBarra) && !rootPath.EndsWith(Constants.sSlash))
                                                {
                                                    // The separator style follows the configured root. A
                                                    // root containing Constants.sSlash gets
                                                    // Constants.sSlash appended; any other root gets
                                                    // Constants.sBarra. Nothing is added when the root
                                                    // already ends with either one.
                                                    if (rootPath.Contains(Constants.sSlash))
                                                    {
                                                        rootPath += Constants.sSlash;
                                                    }
                                                    else
                                                    {
                                                        rootPath += Constants.sBarra;
                                                    }
                                                }

                                                //Make sure the root path starts with a root prefix.
                                                if (!rootPath.StartsWith(Constants.soThreeBars) && !rootPath.StartsWith(Constants.sTriBarra))
                                                {

                                                    // The prefix follows the same rule:
                                                    // Constants.sTriBarra for roots that contain
                                                    // Constants.sSlash, and Constants.soThreeBars
                                                    // otherwise. Nothing is added when the root already
                                                    // starts with either prefix.
                                                    if (rootPath.Contains(Constants.sSlash))
                                                    {
                                                        rootPath = Constants.sTriBarra + rootPath;
                                                    }
                                                    else
                                                    {
                                                        rootPath = Constants.soThreeBars + rootPath;
                                                    }
                                                }

                                                // When Constants.sChkObjects is set, each record
                                                // gets its own subfolder named after ObjectId, using
                                                // the same separator style. An ObjectId that
                                                // contains either kind of slash, or equals . or ..,
                                                // is refused with documentError before it becomes
                                                // part of the path.
                                                if (Convert.ToBoolean((oObjectEntityConfigurationEntity[Constants.sChkObjects])))
                                                {
                                                    if (!Util.IsNull(ObjectId) && (ObjectId.IndexOfAny(new[] { '/', '\\' }) != -1 || ObjectId == "." || ObjectId == ".."))
                                                    {
                                                        documentResult.documentError = true;
                                                        return documentResult;
                                                    }
                                                    if (rootPath.Contains(Constants.sSlash))
                                                    {
                                                        rootPath = rootPath + ObjectId + Constants.sSlash;
                                                    }
                                                    else
                                                    {
                                                        rootPath = rootPath + ObjectId + Constants.sBarra;
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // An empty root path setting gives no place for the
                                                // file, so the upload ends with documentError.
                                                documentResult.documentError = true;
                                                return documentResult;
                                            }

                                            // targetEntity.ParseString rewrites the assembled root
                                            // before it is mapped, so the final folder can differ
                                            // from the configured text. The mapped folder is
                                            // created if it does not exist.
                                            rootPath = targetEntity.ParseString(rootPath);

                                            if (!Directory.Exists(ConfToken.MapDocumentPath(rootPath)))
                                            {
                                                Directory.CreateDirectory(ConfToken.MapDocumentPath(rootPath));
                                            }

                                            // The collision loop tests the mapped full path. With
                                            // IgnoreIfExists, a clash returns the still-empty
                                            // result and nothing is inserted. Otherwise the name
                                            // gets Constants.sUploadFileINameSeparator plus a
                                            // counter, rebuilt each time from the original base.
                                            // If report and report+separator+1 both exist, the
                                            // second pass tries report+separator+2, and the loop
                                            // stops at the first free name.
                                            while (System.IO.File.Exists(ConfToken.MapDocumentPath(rootPath + tempname + extension)))
                                            {
                                                if (IgnoreIfExists)
                                                {
                                                    return documentResult;
                                                }

                                                i++;
                                                tempname = DocumentName + Constants.sUploadFileINameSeparator + i.ToString();

                                            }

                                            DocumentName = tempname;
                                            ofile = rootPath + tempname + extension;

                                            #endregion

                                            // For disk types, the stored path and the download
                                            // path are the same relative file path.
                                            DownloadLink = ofile;

                                            break;

                                        // Cloud types store no bytes: ofile takes CloudLink,
                                        // DownloadLink keeps the caller's value, and data stays
                                        // null. The file write after the stored procedure is
                                        // limited to Constants.sFileSystem and Constants.sBase64,
                                        // so it is never reached with null data.
                                        case Constants.sCloud:
                                        case Constants.sCloudDropbox:
                                        case Constants.sCloudDrive:
                                        case Constants.sCloudOneDrive:

                                            ofile = CloudLink;
                                            break;
                                        // Any other DocumentType ends with documentError and no
                                        // data change.
                                        default:
                                            documentResult.documentError = true;
                                            return documentResult;
                                    }

                                    // Parameters for Constants.sUploadFile. The final base name
                                    // (possibly renamed) and the lowercased extension are passed
                                    // separately. Constants.sSettingRootPath carries the full
                                    // stored path, and Constants.sPath carries the download path.
                                    BaseCollection oParameters = new BaseCollection
                                    {
                                        { Constants.sDocumentNameColumn, DocumentName },
                                        { Constants.sDocumentExtensionColumn, extension },
                                        { Constants.sObjectReferencesTableName, ObjectName },
                                        { Constants.sDocumentTypeColumnName, DocumentType },
                                        { Constants.sDocIDParam, ObjectId },
                                        { Constants.sSettingRootPath, ofile },
                                        { Constants.sPath, DownloadLink },
                                        { Constants.sPartialUploadParam, PartialUpload }
                                    };

                                    // A null CloudId is sent as DBNull.Value, and any other value,
                                    // including an empty string, is sent as it is.
                                    if (CloudId == null)
                                    {
                                        oParameters.Add(Constants.sCloudIdParam, DBNull.Value);
                                    }
                                    else
                                    {
                                        oParameters.Add(Constants.sCloudIdParam, CloudId);
                                    }

                                    // Category precedence: the caller's CategoryId first, then the
                                    // configured default, which GetConfig2 lowercased, then
                                    // DBNull.
                                    if (!Util.IsBlank(CategoryId))
                                    {
                                        oParameters.Add(Constants.sDocumentCategoryColumn, CategoryId);
                                    }
                                    else if (!Util.IsBlank(DefaultCategory))
                                    {
                                        oParameters.Add(Constants.sDocumentCategoryColumn, DefaultCategory);
                                    }
                                    else
                                    {
                                        oParameters.Add(Constants.sDocumentCategoryColumn, DBNull.Value);
                                    }

                                    // ExecuteStoredResult fills dt through the ref parameter, and
                                    // its result decides whether the upload continues. The file is
                                    // written only after success, so a refused insert leaves
                                    // nothing on disk.
                                    var oResults = oUploadDocumentsConfigurationEntity.DataManager.ExecuteStoredResult(Constants.sUploadFile, oParameters, ref dt);

                                    if (oResults)
                                    {
                                        if (DocumentType == Constants.sFileSystem || DocumentType == Constants.sBase64)
                                        {
                                            //We must save the file on the path
                                            System.IO.File.WriteAllBytes(ConfToken.MapDocumentPath(ofile), data);
                                        }

                                        // The result's extension comes from DownloadLink, from its
                                        // last Constants.sPointChar to the end. For cloud uploads,
                                        // it therefore follows the text of the caller's link.
                                        if (DownloadLink.Contains(Constants.sPointChar))
                                        {
                                            documentResult.extension = DownloadLink.ToString().Substring(DownloadLink.ToString().LastIndexOf(Constants.sPointChar));
                                        }

                                        // The download name is the base name plus the lowercased
                                        // extension, but only when Constants.sextensionsOnName is
                                        // set. The link lasts one hour and the file is kept after
                                        // download.
                                        Download downloaddocument = new Download
                                        {
                                            Path = ConfToken.MapDocumentPath(DownloadLink),
                                            DeleteAfterDownload = false,
                                            ExpiredDate = DateTime.Now.AddHours(1),
                                            Name = Convert.ToBoolean(oObjectEntityConfigurationEntity[Constants.sextensionsOnName]) ? DocumentName + extension : Constants.sEmpty
                                        };


                                        downloaddocumentlink = downloaddocument;
                                        documentResult.downloadLink = downloaddocumentlink.GetLink();

                                        documentResult.path = downloaddocumentlink.GetLink();

                                        documentResult.name = DocumentName;
                                        documentResult.documentType = DocumentType;

                                        // Record values come from the rows returned by the
                                        // procedure. With several rows the last one wins; with
                                        // none, docGuid and the other fields keep their defaults.
                                        foreach (DataRow dr in dt.Rows)
                                        {
                                            documentResult.docGuid = dr[Constants.sObjectReferencesGuid].ToString();
                                            documentResult.creationDate = Convert.ToDateTime(dr[Constants.screationdate]);
                                            documentResult.category = dr[Constants.sdocument_fcategory].ToString();
                                            documentResult.categoryId = dr[Constants.sObjectReferencesCategoriaColumn].ToString();
                                            documentResult.description = dr[Constants.sdocumentdescription].ToString();
                                            documentResult.origin = dr[Constants.sdocumenttablename].ToString();
                                            documentResult.iconClass = dr[Constants.sfileiconclass].ToString();
                                        }
                                    }
                                    else
                                    {
                                        // A failed procedure returns documentError before the
                                        // after-insert chain can run.
                                        documentResult.documentError = true;
                                        return documentResult;
                                    }
                                }
                                else
                                {
                                    documentResult.documentError = true;
                                    return documentResult;
                                }
                            }
                            else
                            {
                                throw new LocalizedException(Constants.sExtensionNotAllowed);
                            }
                        }

                        #endregion
                        #region after insert

                        // The after-chain condition mirrors the before-chain one, using
                        // AfterInsert. It also runs on a resumed call, where the insert was
                        // skipped.
                        if ((!Util.IsBlank(settings.AfterInsert) & (settings.InsertType == ObjectSettings.eUpdateType.Standard | settings.InsertType == ObjectSettings.eUpdateType.ERPStoredProcedure)) || !Util.IsBlank(settings.InsertProcessName))
                        {
                            ProcessManager.ProcessHelper process;
                            // Without an InsertProcessName, the AfterInsert chain runs from
                            // LastAfterProcessName. With one, it starts at the process after
                            // LastAfterProcessName, or on a fresh call after InsertProcessName
                            // itself, and runs to the end of the chain. If there is no next
                            // process, the step counts as success.
                            if (Util.IsBlank(settings.InsertProcessName))
                            {
                                ProcessManager pr = new ProcessManager(settings.AfterInsert, Web.GlobalVars.ConfToken);

                                process = pr.runProcessChain(oUploadDocumentsConfigurationEntity, null, LastAfterProcessName, true);
                            }
                            else
                            {
                                ProcessManager pr = new ProcessManager(settings.InsertProcessName, Web.GlobalVars.ConfToken);
                                string nextProcessName = null;

                                if (Util.IsBlank(LastAfterProcessName))
                                {
                                    nextProcessName = pr.getNextProcess(settings.InsertProcessName);
                                }
                                else
                                {
                                    nextProcessName = pr.getNextProcess(LastAfterProcessName);
                                }
                                if (!Util.IsBlank(nextProcessName))
                                {
                                    process = pr.runProcessChainFromUntil(oUploadDocumentsConfigurationEntity, null, nextProcessName, null);
                                }
                                else
                                {
                                    process = new ProcessManager.ProcessHelper();
                                    process.Success = true;
                                }

                            }

                            // A failure here only sets permissionError, because the document is
                            // already stored, so the result still carries its data. Script from
                            // the chain is returned together with lastAfterProcessName for the
                            // next resume.
                            if (!process.Success)
                            {
                                documentResult.permissionError = true;
                            }
                            else
                            {
                                if (!Util.IsBlank(process.JSCode))
                                {
                                    documentResult.lastAfterProcessName = process.LastProcessName;
                                    documentResult.jsCode = process.JSCode;
                                }
                            }
                        }
                        #endregion
                    }
                    else
                    {
                        documentResult.documentError = true;
                        documentResult.permissionError = true;
                        return documentResult;
                    }

                    return documentResult;
                });

                // The 'as' cast gives null rather than throwing when the value handed back is not
                // a DocumentResult.
                return oReturn as DocumentResult;

            }
            catch (Exception ex)
            {
                // Exceptions that reach this catch, including the extension and size errors, leave
                // wrapped in LocalizedException.
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// Set the document
        /// </summary>
        /// <param name="FLXObjectName">Object name</param>
        /// <param name="ERPObjectName">ERP object name</param>
        /// <param name="ObjectId">Objectid</param>
        /// <param name="DocumentName">Document name</param>
        /// <param name="DocumentType">Document type</param>
        /// <param name="Base64">Base64</param>
        /// <param name="CloudId">Cloud id</param>
        /// <param name="CloudLink">Cloud link</param>
        /// <param name="DownloadLink">Download link</param>
        /// <param name="DocAction">Doc action</param>
        /// <param name="IgnoreIfExists">If the document already exists ignore</param>
        /// <param name="ConfToken">ConfToken instance</param>
        /// <param name="CategoryId">Document category</param>
        /// <returns>DocumentResult with the new document values</returns>
        private static DocumentResult SetDocumentERP(string FLXObjectName, string ERPObjectName, string ObjectId, string DocumentName, string DocumentType, string Base64, string CloudId, string CloudLink, string DownloadLink, string DocAction, string DefaultCategoryId, bool IgnoreIfExists = false, OBRIVIA.Configuration.Tokens.ConfToken ConfToken = null, string CategoryId = "", string LastProcessName = null, string LastAfterProcessName = null, double? FileSizeBytes = null)
        {
            // Creates an ERP document as three linked rows: the document, its content entry, and
            // the reference to the ERP object. All three are inserted through one DataManager
            // taken from the document entity, so they share its transaction. The file goes to the
            // path the database reports for the generated file name, and the transaction is then
            // committed. Validation mirrors the FLX path. Process chains run inside
            // EntityObject.Insert and report back through LastReturnvalues.
            Impersonate oImpersonate = new Impersonate();
            DataManager oDataManager = null;
            try
            {
                DocumentResult documentResult = new DocumentResult();

                #region localVariables

                EntityObject oDocumentEntity = new EntityObject(Constants.sDocumentsERP, ConfToken);

                EntityObject oObjectEntityConfigurationEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + (FLXObjectName) + Constants.sInjectionQuotes, ConfToken);

                EntityObject targetEntity = new EntityObject(FLXObjectName, oObjectEntityConfigurationEntity[Constants.oDocTable].ToString() + Constants.sPoint + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, ConfToken);

                // Taken once so that BeginTrans, the content and reference inserts, CommitTrans
                // and the rollback in finally all act on the same DataManager.
                oDataManager = oDocumentEntity.DataManager;

                #endregion
                #region insert entity

                if (oDocumentEntity.CanInsert && targetEntity.CanView)
                {
                    // The allow-list works as in SetDocumentFLX: a lowercased list split on '|',
                    // the extension with its Constants.sPointChar, and Constants.sAllowAllDocs as
                    // the catch-all. Here the list is queried through the object configuration
                    // entity's DataManager.
                    string oExtensionList = Convert.ToString(oObjectEntityConfigurationEntity.DataManager.GetValue(String.Format(Constants.sArrayfromExtensions, EscapeSqlLiteral(FLXObjectName))));


                    string[] extensionsOk = oExtensionList.ToLower().Split('|');

                    string extension = DocumentName.Substring(DocumentName.LastIndexOf(Constants.sPointChar)).ToLower();

                    if (extensionsOk.Contains(extension) | oExtensionList == Constants.sAllowAllDocs)
                    {
                        if (DocumentName.ToLower().EndsWith(Constants.sDocExtensionExe) || DocumentName.ToLower().EndsWith(Constants.sDocExtensionDll))
                        {
                            throw new LocalizedException(Constants.sCantUploadExe);
                        }
                        // Same megabyte limit as the FLX path: FileSizeBytes when given, otherwise
                        // the Base64 length times 3/4. For example, 1,398,104 characters estimate
                        // 1,048,578 bytes, just over 1 MB, so a limit of 1 throws.
                        if (!Util.IsBlank(oObjectEntityConfigurationEntity[Constants.sDocumentSize]))
                        {
                            if ((((!Util.IsBlank(FileSizeBytes) ? FileSizeBytes / (1048576) : (Base64.Length * 3d / 4) / (1048576))) > int.Parse(oObjectEntityConfigurationEntity[Constants.sDocumentSize].ToString())))
                            {
                                throw new Exception(new Translator().Translate(Constants.sDocumentSizeError, eTranslation_Areas.Knowledge_base) + Constants.sParen + oObjectEntityConfigurationEntity[Constants.sDocumentSize].ToString() + Constants.sMB);

                            }
                        }

                        // Unlike the FLX path, sExtension drops the Constants.sPointChar. It
                        // selects the storage root through GetRootPath and ends the generated file
                        // name.
                        string sExtension = DocumentName.Substring(DocumentName.LastIndexOf(Constants.sPointChar) + 1);

                        oDocumentEntity[Constants.sdocument_name] = DocumentName;
                        // document_origin holds the root that GetRootPath returns for this
                        // extension, or Constants.sUploadPath when none is found.
                        oDocumentEntity[Constants.sdocument_origin] = GetRootPath(oDataManager, sExtension);
                        oDocumentEntity[Constants.sERPcreationdate] = DateTime.Now;

                        // The category is set only when the caller or the configuration supplies
                        // one; otherwise the column is left as it is.
                        if (!Util.IsBlank(CategoryId))
                        {
                            oDocumentEntity[Constants.sCategoryId] = CategoryId;
                        }
                        else if (!Util.IsBlank(DefaultCategoryId))
                        {
                            oDocumentEntity[Constants.sCategoryId] = DefaultCategoryId;
                        }

                        // The transaction opens before the first insert. Any exit that skips
                        // CommitTrans, whether an early return or an exception, is rolled back in
                        // finally.
                        oDataManager.BeginTrans();

                        bool bInserted = false;
                        // The four-argument Insert runs under the static lock, so concurrent ERP
                        // uploads in this process never insert documents at the same moment. The
                        // lock is released before the content and file steps.
                        lock (oLock)
                        {
                            bInserted = oDocumentEntity.Insert(true, LastProcessName, LastAfterProcessName, false);
                        }

                        if (bInserted)
                        {
                            // Script together with a LastProcessName means a before-process
                            // paused. The result carries both values and returns before
                            // CommitTrans, so finally rolls back the document row.
                            if (!Util.IsBlank(oDocumentEntity.LastReturnvalues.JSCode) && !Util.IsBlank(oDocumentEntity.LastReturnvalues.LastProcessName))
                            {
                                documentResult.lastProcessName = oDocumentEntity.LastReturnvalues.LastProcessName;
                                documentResult.jsCode = oDocumentEntity.LastReturnvalues.JSCode;
                                return documentResult;
                            }

                            // A non-blank LastAfterProcessName skips the content, reference and
                            // file steps. CommitTrans is reached only inside those steps, so on
                            // that path finally rolls back this call's transaction.
                            if (Util.IsBlank(LastAfterProcessName))
                            {
                                EntityObject oContentEntity = new EntityObject(Constants.sDocumentContentsERP, ConfToken, oDataManager);
                                // The file name is the generated document reference, then
                                // Constants.sGuidExtensionSeparator, then the extension without
                                // its Constants.sPointChar.
                                string sFileName = oDocumentEntity[Constants.sdocument_reference].ToString() + Constants.sGuidExtensionSeparator + sExtension;

                                oContentEntity[Constants.sdocument_reference] = oDocumentEntity[Constants.sdocument_reference];
                                oContentEntity[Constants.sContentSourceColumn] = Constants.sDocumentSourceValue;
                                oContentEntity[Constants.sIsFileColumn] = true;
                                oContentEntity[Constants.sOwnerColumn] = Constants.sDocumentOwnerValue;
                                oContentEntity[Constants.sFileNameColumn] = sFileName;

                                // The content row is marked as a file and given fixed source and
                                // owner values, and it is inserted on the shared DataManager. A
                                // failed insert throws with the content entity's LastException.
                                if (oContentEntity.Insert())
                                {
                                    // The reference row links the new document to the ERP object
                                    // name and ObjectId. It takes Constants.sDocumentIdColumn from
                                    // the document, while the content row took
                                    // Constants.sdocument_reference.
                                    EntityObject oReferenceEntity = new EntityObject(Constants.sFindDocumentExtensions, ConfToken, oDataManager);
                                    oReferenceEntity[Constants.sdocument_reference] = oDocumentEntity[Constants.sDocumentIdColumn];
                                    oReferenceEntity[Constants.sERPObjectColumn] = ERPObjectName;
                                    oReferenceEntity[Constants.sreferenceID] = ObjectId;

                                    if (oReferenceEntity.Insert())
                                    {
                                        // GetTableName receives the generated file name and
                                        // returns the full target path. It is called after both
                                        // rows are inserted in this transaction.
                                        string sFilePath = GetTableName(oDataManager, sFileName);

                                        try
                                        {
                                            // The directory is the path up to and including its
                                            // last Constants.sSlash. A path without one yields an
                                            // empty directory, and CreateDirectory then throws
                                            // ArgumentException, which is reported as
                                            // Constants.sErrorWritingFile. Only this write runs
                                            // under impersonation.
                                            string sDirectory = sFilePath.Substring(0, sFilePath.LastIndexOf(Constants.sSlash) + 1);
                                            byte[] data = Convert.FromBase64String(Base64);

                                            oImpersonate.startImpersonation(delegate ()
                                            {
                                                if (!Directory.Exists(sDirectory))
                                                {
                                                    Directory.CreateDirectory(sDirectory);
                                                }
                                                System.IO.File.WriteAllBytes(sFilePath, data);
                                                return true;
                                            });
                                        }
                                        catch (Exception ex)
                                        {
                                            throw new LocalizedException(ex, Constants.sErrorWritingFile);
                                        }

                                        // The commit happens only after the file is written. A
                                        // write error has already thrown by this point, so the
                                        // rows are rolled back along with it.
                                        if (oDataManager.InTrans)
                                        {
                                            oDataManager.CommitTrans();
                                        }

                                        // Unlike the FLX path, the download name is the full
                                        // original DocumentName, which already includes its
                                        // extension.
                                        Download downloaddocument = new Download
                                        {
                                            Path = sFilePath,
                                            DeleteAfterDownload = false,
                                            ExpiredDate = DateTime.Now.AddHours(1),
                                            Name = Convert.ToBoolean(oObjectEntityConfigurationEntity[Constants.sextensionsOnName]) ? DocumentName : Constants.sEmpty
                                        };

                                        documentResult.downloadLink = downloaddocument.GetLink();

                                        documentResult.path = downloaddocument.GetLink();

                                        documentResult.name = DocumentName;
                                        documentResult.documentType = DocumentType;
                                        // docGuid is the generated document reference that was
                                        // copied into the content row. The icon is the fixed
                                        // default class.
                                        documentResult.docGuid = oContentEntity[Constants.sdocument_reference].ToString();
                                        documentResult.creationDate = Convert.ToDateTime(oDocumentEntity[Constants.sERPcreationdate]);
                                        documentResult.categoryId = oDocumentEntity[Constants.sCategoryId].ToString();
                                        documentResult.origin = oDocumentEntity[Constants.sdocument_origin].ToString();
                                        documentResult.iconClass = Constants.sDefaultIconClass;
                                    }
                                    else
                                    {
                                        throw new LocalizedException(oReferenceEntity.LastException, Constants.sErrorInsertingReference);
                                    }
                                }
                                else
                                {
                                    throw new LocalizedException(oContentEntity.LastException, Constants.sErrorInsertingDocument);
                                }
                            }

                            // Script from after-insert processes is passed on with the
                            // after-process marker. On a fresh call, the transaction has already
                            // been committed at this point.
                            if (!Util.IsBlank(oDocumentEntity.LastReturnvalues.JSCode))
                            {
                                documentResult.lastAfterProcessName = oDocumentEntity.LastReturnvalues.LastAfterProcessName;
                                documentResult.jsCode = oDocumentEntity.LastReturnvalues.JSCode;
                            }
                        }
                        else
                        {
                            throw new LocalizedException(oDocumentEntity.LastException, Constants.sErrorInsertingDocumentERP);
                        }
                    }
                    else
                    {
                        throw new LocalizedException(Constants.sExtensionNotAllowed);
                    }
                }
                else
                {
                    // Missing insert or view rights return both flags, and the transaction is
                    // never opened.
                    documentResult.documentError = true;
                    documentResult.permissionError = true;
                }

                #endregion

                return documentResult;

            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
            finally
            {
                // Runs on every exit and rolls back only while oDataManager still reports InTrans.
                if (oDataManager != null && oDataManager.InTrans)
                {
                    oDataManager.RollbackTrans();
                }
            }
        }
        /// <summary>
        /// Runs Constants.sFindObjectNameSentenceSql formatted with the escaped argument and
        /// returns the single value as text. SetDocumentERP passes the generated file name and uses
        /// the result as the full file path. A null value makes ToString throw, which is reported
        /// as Constants.sErrorFindingDocTable.
        /// </summary>
        private static string GetTableName(DataManager dataManager, string DocGuid)
        {
            try
            {
                return dataManager.GetValue(String.Format(Constants.sFindObjectNameSentenceSql, EscapeSqlLiteral(DocGuid))).ToString();
            }
            catch (Exception e)
            {
                throw new LocalizedException(e, Constants.sErrorFindingDocTable);
            }
        }

        /// <summary>
        /// Looks up the storage root for an extension through Constants.sFindObjectNameRootSql,
        /// formatting the argument into the query as given. A blank value or any query error falls
        /// back to Constants.sUploadPath.
        /// </summary>
        private static string GetRootPath(DataManager dataManager, string DocumentType)
        {
            object oReturn;
            try
            {
                oReturn = dataManager.GetValue(String.Format(Constants.sFindObjectNameRootSql, DocumentType));

                if (Util.IsBlank(oReturn))
                {
                    oReturn = Constants.sUploadPath;
                }
            }
            catch (Exception)
            {
                oReturn = Constants.sUploadPath;
            }
            return oReturn.ToString();
        }

        #endregion
        #region removeDocument


        /// <summary>
        /// Removes a document
        /// </summary>
        /// <param name="DocGuid">Document Guid</param>
        /// <param name="ObjectName">Object name</param>
        /// <param name="ObjectId">Object Id</param>
        /// <returns>Document result</returns>
        public static DocumentResult RemoveDocument(string DocGuid, string ObjectName, string ObjectId, string LastProcessName = null, string LastAfterProcessName = null)
        {
            // Same dispatch as GetDocument; the two resume names pass through unchanged.
            string oMode = GetConfig(ObjectName).Mode;
            if (oMode == Constants.oOBRIVIA)
            {
                return RemoveDocumentFLX(DocGuid, ObjectName, ObjectId, LastProcessName, LastAfterProcessName);
            }
            else
            {
                return RemoveDocumentERP(DocGuid, ObjectName, ObjectId, LastProcessName, LastAfterProcessName);
            }

        }

        /// <summary>
        /// Removes one FLX link between a document and a record. When no other link remains, it
        /// also removes the file and its content row. The reference row is found by guid, object
        /// name and id, and its configuration drives the delete chain. DeleteProcessName splits
        /// that chain around the data change, the same way InsertProcessName splits insert chains.
        /// </summary>
        private static DocumentResult RemoveDocumentFLX(string DocGuid, string ObjectName, string ObjectId, string LastProcessName = null, string LastAfterProcessName = null)
        {
            Impersonate oImpersonate = new Impersonate();
            try
            {
                DocumentResult ders = new DocumentResult();
                ders = (DocumentResult)oImpersonate.startImpersonation(delegate ()
                {
                    EntityObject targetEntity = new EntityObject(Constants.sDoc_configuration, Constants.sWhereReferenceGuid + EscapeSqlLiteral(DocGuid) + Constants.sAndObjectName + EscapeSqlLiteral(ObjectName) + Constants.sAndObjectId + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                    EntityObject oConfigEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + targetEntity[Constants.sObjectReferencesTableName].ToString() + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                    ObjectSettings settings = targetEntity.Configuration;

                    // Before-delete processes run only on a fresh call, and only when
                    // DeleteProcessName is set. A failure or returned script stops the call before
                    // anything is deleted.
                    if (Util.IsBlank(LastAfterProcessName))
                    {
                        //before delete process
                        if (!Util.IsBlank(settings.DeleteProcessName))
                        {
                            ProcessManager.ProcessHelper process;

                            ProcessManager pr = new ProcessManager(settings.DeleteProcessName, OBRIVIA.Web.GlobalVars.ConfToken);

                            process = pr.runProcessChainFromUntil(targetEntity, null, pr.getNextProcess(LastProcessName), settings.DeleteProcessName);

                            if (!process.Success)
                            {
                                ders.permissionError = true;
                                return ders;
                            }
                            if (!Util.IsBlank(process.JSCode))
                            {
                                ders.lastProcessName = process.LastProcessName;
                                ders.jsCode = process.JSCode;
                                return ders;
                            }
                        }
                    }

                    // The delete right is checked on the loaded reference row, after the before
                    // chain has run. Without it, both flags are returned.
                    if (targetEntity.CanDelete)
                    {
                        if (Util.IsBlank(LastAfterProcessName))
                        {
                            // Counts every reference row for this guid across all records. More
                            // than one means other records still point at the same file.
                            EntityCollection documentReferences = new EntityCollection(Constants.sDoc_object_references, Constants.sWhereReferenceGuid + EscapeSqlLiteral(DocGuid) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                            // Only this record's link row is removed, through DeleteProcess on the
                            // reference table with the Standard update type. The file and the
                            // content row stay.
                            if (documentReferences.Count > 1)
                            {
                                //dont physically delete the file as it is referenced elsewhere
                                if (!targetEntity.DeleteProcess(targetEntity.TableName, ObjectSettings.eUpdateType.Standard, null))
                                {
                                    ders.documentError = true;
                                    return ders;
                                }
                            }
                            else
                            {

                                EntityObject documentContentsEntity = new EntityObject(Constants.sDoc_objects, Constants.sWhereDocumentGuid + EscapeSqlLiteral(DocGuid) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                                // The path is read with
                                // Constants.sSelectOnlyDocumentpathFromDoc_ObjectsWhereGuidEquals
                                // through the content entity's DataManager, and it is mapped
                                // before each file check.
                                string sPath = Convert.ToString(documentContentsEntity.DataManager.GetValue(String.Format(Constants.sSelectOnlyDocumentpathFromDoc_ObjectsWhereGuidEquals, EscapeSqlLiteral(DocGuid))));

                                if (System.IO.File.Exists(OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(sPath)))
                                {
                                    System.IO.File.Delete(OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(sPath));

                                }

                                // The content row is deleted only once the file is confirmed gone,
                                // which includes a file that never existed. If the file is still
                                // there, documentError is returned and the row is kept.
                                if (!System.IO.File.Exists(OBRIVIA.Web.GlobalVars.ConfToken.MapDocumentPath(sPath)))
                                {
                                    //physically delete the record as theres only one instance of the object
                                    if (!documentContentsEntity.Delete())
                                    {
                                        ders.documentError = true;
                                        return ders;
                                    }
                                }
                                else
                                {
                                    ders.documentError = true;
                                    return ders;
                                }

                            }
                        }

                        //after delete process
                        if (!Util.IsBlank(settings.DeleteProcessName))
                        {
                            ProcessManager.ProcessHelper process;

                            // After-delete processes continue from the process after
                            // DeleteProcessName on a fresh call, or after LastAfterProcessName on
                            // a resumed one, and run to the end of the chain. If there is no next
                            // process, the step counts as success. This also runs on resumed
                            // calls, where the delete itself was skipped.
                            ProcessManager pr = new ProcessManager(settings.DeleteProcessName, OBRIVIA.Web.GlobalVars.ConfToken);
                            string nextProcessName = null;

                            if (Util.IsBlank(LastAfterProcessName))
                            {
                                nextProcessName = pr.getNextProcess(settings.DeleteProcessName);
                            }
                            else
                            {
                                nextProcessName = pr.getNextProcess(LastAfterProcessName);
                            }
                            if (!Util.IsBlank(nextProcessName))
                            {
                                process = pr.runProcessChainFromUntil(targetEntity, null, nextProcessName, null);
                            }
                            else
                            {
                                process = new ProcessManager.ProcessHelper();
                                process.Success = true;
                            }

                            // A failure here only sets permissionError, because the delete already
                            // happened. Script is returned with lastAfterProcessName.
                            if (!process.Success)
                            {
                                ders.permissionError = true;
                            }
                            else
                            {
                                if (!Util.IsBlank(process.JSCode))
                                {
                                    ders.lastAfterProcessName = process.LastProcessName;
                                    ders.jsCode = process.JSCode;
                                }
                            }
                        }
                    }
                    else
                    {
                        ders.documentError = true;
                        ders.permissionError = true;
                        return ders;
                    }

                    return ders;
                });
                // ders was replaced by the cast result above, so this returns what the
                // impersonated delegate produced.
                return ders;
            }
            catch (Exception e)
            {
                throw new LocalizedException(e);
            }
        }
        /// <summary>
        /// Removes an ERP link: the only row deleted directly is the reference row for this
        /// document, ERP object and record id, after which the listed files are deleted from disk.
        /// The before and after chains are chosen as in the insert path: BeforeDelete or
        /// AfterDelete, unless DeleteProcessName is set.
        /// </summary>
        private static DocumentResult RemoveDocumentERP(string DocGuid, string ObjectName, string ObjectId, string LastProcessName = null, string LastAfterProcessName = null)
        {

            Impersonate oImpersonate = new Impersonate();
            try
            {
                DocumentResult ders = new DocumentResult();

                ders = (DocumentResult)oImpersonate.startImpersonation(delegate ()
                {

                    EntityObject oConfigEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                    // The reference row filter joins the escaped guid and record id with the ERP
                    // object name read from oConfigEntity[Constants.sDocID].
                    EntityObject oUploadDocumentsConfigurationEntity = new EntityObject(Constants.sFindDocumentExtensions, Constants.sWhereRef + EscapeSqlLiteral(DocGuid) + Constants.sAndTablename + oConfigEntity[Constants.sDocID].ToString() + Constants.sAndReferenceId + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                    EntityObject targetEntity = new EntityObject(Constants.sDocumentsERP, Constants.sWhereERPDocGuid + EscapeSqlLiteral(DocGuid) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                    ObjectSettings settings = targetEntity.Configuration;

                    if (Util.IsBlank(LastAfterProcessName))
                    {
                        // The before-chain test reads settings.InsertType from the ERP documents
                        // entity configuration, and it runs only on a fresh call.
                        if ((!Util.IsBlank(settings.BeforeDelete) & (settings.InsertType == ObjectSettings.eUpdateType.Standard | settings.InsertType == ObjectSettings.eUpdateType.ERPStoredProcedure)) || !Util.IsBlank(settings.DeleteProcessName))
                        {
                            ProcessManager.ProcessHelper process;

                            if (Util.IsBlank(settings.DeleteProcessName))
                            {
                                ProcessManager pr = new ProcessManager(settings.BeforeDelete, OBRIVIA.Web.GlobalVars.ConfToken);

                                process = pr.runProcessChain(targetEntity, null, LastProcessName, true);
                            }
                            else
                            {
                                ProcessManager pr = new ProcessManager(settings.DeleteProcessName, OBRIVIA.Web.GlobalVars.ConfToken);

                                process = pr.runProcessChainFromUntil(targetEntity, null, pr.getNextProcess(LastProcessName), settings.DeleteProcessName);
                            }

                            if (!process.Success)
                            {
                                ders.permissionError = true;
                                return ders;
                            }
                            if (!Util.IsBlank(process.JSCode))
                            {
                                ders.lastProcessName = process.LastProcessName;
                                ders.jsCode = process.JSCode;
                                return ders;
                            }
                        }
                    }


                    if (oUploadDocumentsConfigurationEntity.CanDelete)
                    {
                        if (Util.IsBlank(LastAfterProcessName))
                        {
                            // File paths are queried before the reference row is deleted, so the
                            // list is already in hand for the cleanup that follows.
                            DataTable dtFiles = oUploadDocumentsConfigurationEntity.DataManager.DataTable(string.Format(Constants.sSelectDocPatthFromTableColumnEqualsFromObjectDoc, EscapeSqlLiteral(DocGuid)), null);


                            // Files are removed only after the reference delete succeeds. Each
                            // non-blank path that exists is deleted exactly as stored, without
                            // MapDocumentPath. A failed delete returns documentError and leaves
                            // the files untouched.
                            if (oUploadDocumentsConfigurationEntity.Delete())
                            {
                                if (Util.IsBlank(LastAfterProcessName))
                                {
                                    //Only delete the files when no after process is pending
                                    foreach (DataRow dRow in dtFiles.Rows)
                                    {
                                        string sTempFile = dRow[Constants.sPath].ToString();
                                        if (!Util.IsBlank(sTempFile) && System.IO.File.Exists(sTempFile))
                                        {
                                            System.IO.File.Delete(sTempFile);
                                        }
                                    }
                                }

                            }
                            else
                            {
                                ders.documentError = true;
                                return ders;
                            }
                        }
                        // The after-chain test uses settings.UpdateType. With DeleteProcessName
                        // set, the chain runs from the process after DeleteProcessName or after
                        // LastAfterProcessName; otherwise AfterDelete runs from
                        // LastAfterProcessName.
                        if ((!Util.IsBlank(settings.AfterDelete) & (settings.UpdateType == ObjectSettings.eUpdateType.Standard | settings.UpdateType == ObjectSettings.eUpdateType.ERPStoredProcedure)) || !Util.IsBlank(settings.DeleteProcessName))
                        {
                            ProcessManager.ProcessHelper process;
                            if (Util.IsBlank(settings.DeleteProcessName))
                            {
                                ProcessManager pr = new ProcessManager(settings.AfterDelete, OBRIVIA.Web.GlobalVars.ConfToken);

                                process = pr.runProcessChain(oUploadDocumentsConfigurationEntity, null, LastAfterProcessName, true);
                            }
                            else
                            {
                                ProcessManager pr = new ProcessManager(settings.DeleteProcessName, OBRIVIA.Web.GlobalVars.ConfToken);
                                string nextProcessName = null;

                                if (Util.IsBlank(LastAfterProcessName))
                                {
                                    nextProcessName = pr.getNextProcess(settings.DeleteProcessName);
                                }
                                else
                                {
                                    nextProcessName = pr.getNextProcess(LastAfterProcessName);
                                }
                                if (!Util.IsBlank(nextProcessName))
                                {
                                    process = pr.runProcessChainFromUntil(oUploadDocumentsConfigurationEntity, null, nextProcessName, null);
                                }
                                else
                                {
                                    process = new ProcessManager.ProcessHelper();
                                    process.Success = true;
                                }

                            }
                            if (!process.Success)
                            {
                                ders.permissionError = true;
                            }
                            else
                            {
                                if (!Util.IsBlank(process.JSCode))
                                {
                                    ders.lastAfterProcessName = process.LastProcessName;
                                    ders.jsCode = process.JSCode;
                                }
                            }
                        }
                    }
                    else
                    {
                        ders.documentError = true;
                        ders.permissionError = true;
                        return ders;
                    }

                    return ders;
                });
                return ders;
            }
            catch (Exception e)
            {
                throw new LocalizedException(e);
            }
        }

        #endregion

        #region linkDocument

        /// <summary>
        /// Relates a document to another object
        /// </summary>
        /// <param name="DocGuid">Document Guid</param>
        /// <param name="ObjectName">Target object name</param>
        /// <param name="ObjectId">Target object Id</param>
        public static void LinkDocument(string DocGuid, string ObjectName, string ObjectId)
        {
            // Adds a link from an existing document to another record. The ERP branch receives the
            // configured ERP object name instead of the FLX ObjectName. Nothing is returned;
            // failures surface through LocalizedException.ThrowLocalizedException.
            ConfigResult config = GetConfig(ObjectName);
            if (config.Mode == Constants.oOBRIVIA)
            {
                LinkDocumentFLX(DocGuid, ObjectName, ObjectId);
            }
            else
            {
                LinkDocumentERP(DocGuid, config.ERPObjectName, ObjectId);
            }
        }

        private static void LinkDocumentFLX(string DocGuid, string ObjectName, string ObjectId)
        {
            try
            {
                // Creates a new FLX reference row holding the guid, object name and id. No
                // permission check runs before Insert, and a refused insert throws its
                // LastException into the catch.
                EntityObject oDocumentReferencesEntity = new EntityObject(Constants.sDoc_configuration, OBRIVIA.Web.GlobalVars.ConfToken);
                oDocumentReferencesEntity[Constants.sObjectReferencesGuid] = DocGuid;
                oDocumentReferencesEntity[Constants.sObjectReferencesTableName] = ObjectName;
                oDocumentReferencesEntity[Constants.sDocIDParam] = ObjectId;

                if (!oDocumentReferencesEntity.Insert())
                {
                    throw oDocumentReferencesEntity.LastException;
                }
            }
            catch (Exception e)
            {
                LocalizedException.ThrowLocalizedException(e);
            }
        }

        private static void LinkDocumentERP(string DocGuid, string ObjectName, string ObjectId)
        {
            try
            {
                // ERP equivalent: a reference row holding the document reference, the ERP object
                // name and the record id, inserted without a prior permission check.
                EntityObject oUploadDocumentsConfigurationEntity = new EntityObject(Constants.sFindDocumentExtensions, OBRIVIA.Web.GlobalVars.ConfToken);
                oUploadDocumentsConfigurationEntity[Constants.sdocument_reference] = DocGuid;
                oUploadDocumentsConfigurationEntity[Constants.sERPObjectColumn] = ObjectName;
                oUploadDocumentsConfigurationEntity[Constants.sreferenceID] = ObjectId;

                if (!oUploadDocumentsConfigurationEntity.Insert())
                {
                    throw oUploadDocumentsConfigurationEntity.LastException;
                }
            }
            catch (Exception e)
            {
                LocalizedException.ThrowLocalizedException(e);
            }
        }

        #endregion
        #region updateDocument


        /// <summary>
        /// Updates a document
        /// </summary>
        /// <param name="DocGuid">Document GUID</param>
        /// <param name="ObjectName">Object name</param>
        /// <param name="ObjectId">Object ID</param>
        /// <param name="Name">Name of the doc</param>
        /// <param name="Description">Description of the doc</param>
        /// <param name="CategoryId">New category for the doc</param>
        /// <returns>DocumentResult with document values</returns>
        public static DocumentResult UpdateDocument(string DocGuid, string ObjectName, string ObjectId, string Name, string Description, string CategoryId, string LastProcessName = null, string LastAfterProcessName = null)
        {
            // Same dispatch as the other operations. Name, Description and CategoryId are passed
            // to the branch as given.
            string Mode = GetConfig(ObjectName).Mode;

            if (Mode == Constants.oOBRIVIA)
            {
                return UpdateDocumentFLX(DocGuid, ObjectName, ObjectId, Name, Description, CategoryId, LastProcessName, LastAfterProcessName);
            }
            else
            {
                return UpdateDocumentERP(DocGuid, ObjectName, ObjectId, Name, Description, CategoryId, LastProcessName, LastAfterProcessName);
            }
        }

        /// <summary>
        /// Edits the name, description and category of an FLX document. The entities are loaded
        /// from the reference row for the guid, name and id, and the target table comes from that
        /// row's Constants.sObjectReferencesTableName. The before chain, rights check and update
        /// run only on a fresh call; the after chain runs on both fresh and resumed calls.
        /// </summary>
        private static DocumentResult UpdateDocumentFLX(string DocGuid, string ObjectName, string ObjectId, string Name, string Description, string CategoryId, string LastProcessName = null, string LastAfterProcessName = null)
        {
            try
            {
                DocumentResult ders = new DocumentResult();
                EntityObject oUploadDocumentsConfigurationEntity = new EntityObject(Constants.sDoc_configuration, Constants.sWhereReferenceGuid + EscapeSqlLiteral(DocGuid) + Constants.sAndObjectName + EscapeSqlLiteral(ObjectName) + Constants.sAndObjectId + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject oConfigEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + oUploadDocumentsConfigurationEntity[Constants.sObjectReferencesTableName].ToString() + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject targetEntity = new EntityObject(oUploadDocumentsConfigurationEntity[Constants.sObjectReferencesTableName].ToString(), oConfigEntity[Constants.oDocTable].ToString() + Constants.sPoint + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                ObjectSettings settings = oUploadDocumentsConfigurationEntity.Configuration;

                if (Util.IsBlank(LastAfterProcessName))
                {
                    // Before chain: BeforeUpdate runs when the insert type is Standard or
                    // ERPStoredProcedure. With UpdateProcessName set, the chain runs from the
                    // process after LastProcessName up to UpdateProcessName.
                    if ((!Util.IsBlank(settings.BeforeUpdate) & (settings.InsertType == ObjectSettings.eUpdateType.Standard | settings.InsertType == ObjectSettings.eUpdateType.ERPStoredProcedure)) || !Util.IsBlank(settings.UpdateProcessName))
                    {
                        ProcessManager.ProcessHelper process;

                        if (Util.IsBlank(settings.UpdateProcessName))
                        {
                            ProcessManager pr = new ProcessManager(settings.BeforeUpdate, OBRIVIA.Web.GlobalVars.ConfToken);

                            process = pr.runProcessChain(oUploadDocumentsConfigurationEntity, null, LastProcessName, true);
                        }
                        else
                        {
                            ProcessManager pr = new ProcessManager(settings.UpdateProcessName, OBRIVIA.Web.GlobalVars.ConfToken);

                            process = pr.runProcessChainFromUntil(oUploadDocumentsConfigurationEntity, null, pr.getNextProcess(LastProcessName), settings.UpdateProcessName);
                        }

                        if (!process.Success)
                        {
                            ders.permissionError = true;
                            return ders;
                        }
                        if (!Util.IsBlank(process.JSCode))
                        {
                            ders.lastProcessName = process.LastProcessName;
                            ders.jsCode = process.JSCode;
                            return ders;
                        }
                    }

                    // Requires both the update right on the reference row and the view right on
                    // the target record.
                    if (oUploadDocumentsConfigurationEntity.CanUpdate && targetEntity.CanView)
                    {

                        // The edit goes to the Constants.sDoc_objects row with this document guid,
                        // not to the reference row.
                        EntityObject oDocumentEdit = new EntityObject(Constants.sDoc_objects, Constants.sWhereDocumentGuid + EscapeSqlLiteral(DocGuid) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken)
                        {
                            [Constants.sdocumentname] = Name,
                            [Constants.sdocumentdescription] = Description,
                            [Constants.sObjectReferencesCategoriaColumn] = CategoryId
                        };

                        if (!oDocumentEdit.Update())
                        {
                            ders.documentError = true;
                            return ders;
                        }
                    }
                    else
                    {
                        ders.documentError = true;
                        ders.permissionError = true;
                        return ders;
                    }
                }

                // The after chain uses settings.UpdateType. A failure only sets permissionError,
                // because the row is already updated.
                if ((!Util.IsBlank(settings.AfterUpdate) & (settings.UpdateType == ObjectSettings.eUpdateType.Standard | settings.UpdateType == ObjectSettings.eUpdateType.ERPStoredProcedure)) || !Util.IsBlank(settings.UpdateProcessName))
                {
                    ProcessManager.ProcessHelper process;
                    if (Util.IsBlank(settings.UpdateProcessName))
                    {
                        ProcessManager pr = new ProcessManager(settings.AfterUpdate, Web.GlobalVars.ConfToken);

                        process = pr.runProcessChain(oUploadDocumentsConfigurationEntity, null, LastAfterProcessName, true);
                    }
                    else
                    {
                        ProcessManager pr = new ProcessManager(settings.UpdateProcessName, Web.GlobalVars.ConfToken);
                        string nextProcessName = null;

                        if (Util.IsBlank(LastAfterProcessName))
                        {
                            nextProcessName = pr.getNextProcess(settings.UpdateProcessName);
                        }
                        else
                        {
                            nextProcessName = pr.getNextProcess(LastAfterProcessName);
                        }

                        if (!Util.IsBlank(nextProcessName))
                        {
                            process = pr.runProcessChainFromUntil(oUploadDocumentsConfigurationEntity, null, nextProcessName, null);
                        }
                        else
                        {
                            process = new ProcessManager.ProcessHelper();
                            process.Success = true;
                        }

                    }

                    if (!process.Success)
                    {
                        ders.permissionError = true;
                    }
                    else
                    {
                        if (!Util.IsBlank(process.JSCode))
                        {
                            ders.lastAfterProcessName = process.LastProcessName;
                            ders.jsCode = process.JSCode;
                        }
                    }
                }
                return ders;
            }
            catch (Exception e)
            {
                throw new LocalizedException(e);
            }
        }

        /// <summary>
        /// The ERP edit requires update rights on the reference row and on the document row, plus
        /// the view right on the record. The document entity is loaded again before its fields are
        /// set. Update(true, LastProcessName, LastAfterProcessName) runs the process chains itself,
        /// and any returned script is passed back with both resume names.
        /// </summary>
        private static DocumentResult UpdateDocumentERP(string DocGuid, string ObjectName, string ObjectId, string Name, string Description, string CategoryId, string LastProcessName = null, string LastAfterProcessName = null)
        {
            try
            {
                DocumentResult ders = new DocumentResult();

                EntityObject oConfigEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject oDocumentEdit = new EntityObject(Constants.sDocumentsERP, Constants.sWhereERPDocGuid + EscapeSqlLiteral(DocGuid) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject oUploadDocumentsConfigurationEntity = new EntityObject(Constants.sFindDocumentExtensions, Constants.sWhereRef + EscapeSqlLiteral(DocGuid) + Constants.sAndTablename + oConfigEntity[Constants.sDocID].ToString() + Constants.sAndReferenceId + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                EntityObject oDocumentsEntity = new EntityObject(ObjectName, oConfigEntity[Constants.oDocTable].ToString() + Constants.sPoint + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                if (oUploadDocumentsConfigurationEntity.CanUpdate && oDocumentEdit.CanUpdate && oDocumentsEntity.CanView)
                {

                    oDocumentEdit = new EntityObject(Constants.sDocumentsERP, Constants.sWhereERPDocGuid + EscapeSqlLiteral(DocGuid) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                    oDocumentEdit[Constants.sdocument_name] = Name;
                    oDocumentEdit[Constants.sDescription] = Description;
                    oDocumentEdit[Constants.sCategoryId] = CategoryId;

                    if (oDocumentEdit.Update(true, LastProcessName, LastAfterProcessName))
                    {
                        if (!Util.IsBlank(oDocumentEdit.LastReturnvalues.JSCode))
                        {
                            ders.lastProcessName = oDocumentEdit.LastReturnvalues.LastProcessName;
                            ders.lastAfterProcessName = oDocumentEdit.LastReturnvalues.LastAfterProcessName;
                            ders.jsCode = oDocumentEdit.LastReturnvalues.JSCode;
                        }
                        return ders;
                    }

                    // A refused update returns only documentError.
                    ders.documentError = true;
                    return ders;
                }
                else
                {
                    ders.documentError = true;
                    ders.permissionError = true;
                    return ders;
                }
            }
            catch (Exception e)
            {
                throw new LocalizedException(e);
            }
        }
        #endregion
        #region getCategories

        /// <summary>
        /// Gets the document categories
        /// </summary>
        /// <returns>Array of CategoryResult</returns>
        public static CategoryResult[] GetCategories(string Mode, string Objectname)
        {
            // An empty object name returns no categories without a configuration lookup. The Mode
            // argument comes from the caller, while the filter comes from GetConfig, which
            // lowercased it.
            if (Objectname == Constants.sEmpty)
            {
                return new CategoryResult[0];
            }
            if (Mode == Constants.oOBRIVIA)
                return GetCategoriesFLX(GetConfig(Objectname).CategoryFilter);
            else
                return GetCategoriesERP(GetConfig(Objectname).CategoryFilter);
        }

        /// <summary>
        /// Runs Constants.sSelectCategoriesERP on the Constants.sDoc_objects_category data manager,
        /// adding the filter through SQLUtilities.AddWhere when one is present. It maps the id and
        /// description of each row, growing the array by one per row like the document readers.
        /// </summary>
        private static CategoryResult[] GetCategoriesERP(string CategoryFilter)
        {
            try
            {
                var dataManager = new DataManager(Constants.sDoc_objects_category);

                CategoryResult[] oResults = new CategoryResult[0];

                int i = 0;
                string sQuery = Constants.sSelectCategoriesERP;
                if (!Util.IsBlank(CategoryFilter))
                {
                    sQuery = SQLUtilities.AddWhere(sQuery, CategoryFilter);
                }
                foreach (DataRow r in dataManager.DataTable(sQuery).Rows)
                {
                    var result = new CategoryResult
                    {
                        categoryId = r[Constants.sCategoryId].ToString(),
                        category = r[Constants.sDescription].ToString()
                    };

                    CategoryResult[] atempResults = oResults;
                    oResults = new CategoryResult[i + 1];
                    Array.Copy(atempResults, oResults, Math.Min(i + 1, atempResults.Length));
                    oResults.SetValue(result, i);

                    i++;
                }

                return oResults;
            }
            catch (Exception e)
            {
                throw new LocalizedException(e);
            }
        }

        /// <summary>
        /// FLX version: runs Constants.sSelectStar on the main data manager with the same optional
        /// filter and maps the FLX category columns. No rows gives an empty array.
        /// </summary>
        private static CategoryResult[] GetCategoriesFLX(string CategoryFilter)
        {
            try
            {
                var dataManager = new DataManager(Constants.sDataManager);

                CategoryResult[] oResults = new CategoryResult[0];

                int i = 0;

                string sQuery = Constants.sSelectStar;
                if (!Util.IsBlank(CategoryFilter))
                {
                    sQuery = SQLUtilities.AddWhere(sQuery, CategoryFilter);
                }
                foreach (DataRow r in dataManager.DataTable(sQuery).Rows)
                {
                    var result = new CategoryResult
                    {
                        categoryId = r[Constants.sObjectReferencesCategoriaColumn].ToString(),
                        category = r[Constants.sdocument_fcategory].ToString()
                    };

                    CategoryResult[] atempResults = oResults;
                    oResults = new CategoryResult[i + 1];
                    Array.Copy(atempResults, oResults, Math.Min(i + 1, atempResults.Length));
                    oResults.SetValue(result, i);

                    i++;
                }

                return oResults;
            }
            catch (Exception e)
            {
                throw new LocalizedException(e);
            }
        }

        #endregion

        #region getConfig

        /// <summary>
        /// Gets doc config
        /// </summary>
        /// <param name="ObjectName">Object name</param>
        /// <returns>Config result</returns>
        public static ConfigResult GetConfig(string ObjectName)
        {
            // Forwards to GetConfig2. Every call runs a fresh query, with no caching, and the
            // dispatchers in this class call it once per operation.
            return GetConfig2(ObjectName);
        }
        private static ConfigResult GetConfig2(string ObjectName)
        {
            try
            {
                var dataManager = new DataManager(Constants.sDataManager);

                // The query joins Constants.sSelectStarFrom, the escaped object name and
                // Constants.sQueryObjectsConfig. Only the first row is read, and no row returns
                // null.
                DataTable dt = dataManager.DataTable(Constants.sSelectStarFrom + EscapeSqlLiteral(ObjectName) + Constants.sQueryObjectsConfig);

                if (dt.Rows.Count > 0)
                {
                    // Every string is lowercased, so Mode and the default category id come back
                    // lowercase. Each flag goes through Convert.ToBoolean, which throws
                    // InvalidCastException on a database null; the catch then wraps it.
                    return new ConfigResult
                    {
                        Mode = dt.Rows[0][Constants.sDocTable].ToString().ToLower(),
                        //Dropbox Folder

                        dropboxFolderCreate = Convert.ToBoolean(dt.Rows[0][Constants.sDropBoxFolderCreate]),
                        dropboxFolderLink = Convert.ToBoolean(dt.Rows[0][Constants.sDropBoxFolderLink]),
                        dropboxFileCreate = Convert.ToBoolean(dt.Rows[0][Constants.sDropBoxFilesCreate]),
                        dropboxFileLink = Convert.ToBoolean(dt.Rows[0][Constants.sDropBoxFileLink]),

                        //Drive Folder
                        driveFolderCreate = Convert.ToBoolean(dt.Rows[0][Constants.sDriveFolderCreate]),
                        driveFolderLink = Convert.ToBoolean(dt.Rows[0][Constants.sDriveFolderLink]),
                        driveFileCreate = Convert.ToBoolean(dt.Rows[0][Constants.sDriveFilesCreate]),
                        driveFileLink = Convert.ToBoolean(dt.Rows[0][Constants.sDriveFileLink]),

                        //Folder
                        diskFolderCreate = Convert.ToBoolean(dt.Rows[0][Constants.sDiskFolderCreate]),
                        diskFolderLink = Convert.ToBoolean(dt.Rows[0][Constants.sDiskFolderLink]),
                        diskFileCreate = Convert.ToBoolean(dt.Rows[0][Constants.sDiskFilesCreate]),
                        diskFileLink = Convert.ToBoolean(dt.Rows[0][Constants.sDiskFileLink]),

                        ERPObjectName = dt.Rows[0][Constants.sDocID].ToString().ToLower(),
                        DefaultCategoryId = dt.Rows[0][Constants.sDefaultCategory].ToString().ToLower(),
                        CategoryFilter = dt.Rows[0][Constants.sDocumentType].ToString().ToLower(),

                        ExtensionId = dt.Rows[0][Constants.sExtensionsId].ToString().ToLower(),
                        Extensions = dt.Rows[0][Constants.sExtensionName].ToString().ToLower()
                    };
                }
                else
                {
                    return null;
                }
            }
            catch (Exception e)
            {
                throw new LocalizedException(e);
            }
        }
        #endregion

        #region getCloudDriveAccount

        /// <summary>
        /// checks if the drive account is ready to use
        /// </summary>
        /// <returns>Always true</returns>
        public static bool GetDriveAccount(string Code = null)
        {
            // Code is not read and nothing is checked.
            return true;
        }
        /// <summary>
        /// Gets the drive token
        /// </summary>
        /// <returns>Always null</returns>
        public static string GetDriveToken()
        {
            return null;
        }
        #endregion
        #region downloadAllDocuments

        /// <summary>
        /// Downloads all documents in a zip
        /// </summary>
        /// <param name="ObjectName">Object name</param>
        /// <param name="ObjectId">Object id</param>
        /// <returns>Download link for the zip</returns>
        public static DocumentResult DownloadAllDocuments(string ObjectName, string ObjectId, string AdditionalWhere = null, string CategoryId = "")
        {
            // Applies the same Constants.oMetaDouble replacement as GetDocument before dispatch.
            // These branches take no DocGuid filter.
            string Mode = GetConfig(ObjectName).Mode;
            if (OBRIVIA.Utilities.General.Util.IsBlank(AdditionalWhere) == false)
            {
                if (AdditionalWhere.Contains(Constants.oMetaDouble))
                {
                    AdditionalWhere = AdditionalWhere.Replace(Constants.oMetaDouble, Constants.sInjectionQuotes);
                }
            }
            if (Mode == Constants.oOBRIVIA)
            {
                return DownloadAllDocumentsFLX(ObjectName, ObjectId, AdditionalWhere, CategoryId);
            }
            else
            {
                return DownloadAllDocumentsERP(ObjectName, ObjectId, AdditionalWhere, CategoryId);
            }
        }

        /// <summary>
        /// Zips every file of a record's FLX documents that match the optional filter into a
        /// timestamped archive under Constants.sFolderPath. It returns popup script that opens a
        /// link whose Download is set to delete the zip after download. Each path comes from
        /// GetPathFLX, so every document costs its own permission loads and path query. One
        /// document without view rights aborts the whole download with both flags set.
        /// </summary>
        private static DocumentResult DownloadAllDocumentsFLX(string ObjectName, string ObjectId, string AdditionalWhere = null, string CategoryId = "")
        {
            Impersonate oImpersonate = new Impersonate();
            DocumentResult ders = new DocumentResult();
            try
            {
                ders = (DocumentResult)oImpersonate.startImpersonation(delegate ()
                {
                    EntityObject oConfigEntity1 = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                    EntityObject targetEntity = new EntityObject(ObjectName, oConfigEntity1[Constants.oDocTable].ToString() + Constants.sPoint + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                    // There is no DocGuid filter here, so AdditionalWhere takes precedence and
                    // CategoryId is used only when AdditionalWhere is blank.
                    string sTempQuery = Constants.sDoc_object_flx_path + EscapeSqlLiteral(ObjectId) + Constants.sTableName + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes;
                    if (!Util.IsBlank(AdditionalWhere))
                    {
                        sTempQuery += Constants.sAnd + AdditionalWhere + Constants.sInjectionQuotesCal;
                    }
                    else if (!String.IsNullOrEmpty(CategoryId))
                    {

                        sTempQuery += Constants.sConCa + CategoryId + Constants.sInjectionQuotesP;
                    }

                    EntityCollection documentReferences = new EntityCollection(Constants.sDoc_object_references, sTempQuery, OBRIVIA.Web.GlobalVars.ConfToken);

                    string sPath = Web.GlobalVars.ConfToken.MapPath(Constants.sFolderPath);

                    string zipname;
                    // The name is Constants.sDownloadFilePrefix, the date,
                    // Constants.sUploadFileINameSeparator, the time and Constants.sZipExtension.
                    // Calls that format to the same date and time share a name; the existing file
                    // is then deleted and replaced.
                    zipname = Constants.sDownloadFilePrefix + DateTime.Now.ToString(Constants.sDownloadDatePattern) + Constants.sUploadFileINameSeparator + DateTime.Now.ToString(Constants.sDownloadTimePattern) + Constants.sZipExtension;

                    using (var zipStream = new MemoryStream())
                    {
                        // With leaveOpen true, the MemoryStream stays usable after the archive is
                        // disposed. Disposing the archive at the end of this block completes the
                        // zip data before it is copied out.
                        using (var archive = new ZipArchive(zipStream, ZipArchiveMode.Create, true))
                        {
                            foreach (OBRIVIA.Objects.EntityObject docref in documentReferences)
                            {
                                // A permission refusal returns from the delegate inside the using
                                // blocks, so no zip file is written. Documents whose file is
                                // missing are skipped without any flag.
                                if (docref.CanView && targetEntity.CanView)
                                {
                                    string path = DocumentManager.GetPathFLX(ObjectName, ObjectId, docref[Constants.sObjectReferencesGuid].ToString());
                                    if (System.IO.File.Exists(path))
                                    {
                                        // Entries are named by file name only, with no folder
                                        // part.
                                        archive.CreateEntryFromFile(path, Path.GetFileName(path));
                                    }
                                }
                                else
                                {
                                    ders.documentError = true;
                                    ders.permissionError = true;
                                    return ders;
                                }
                            }
                        }

                        if (!Directory.Exists(sPath))
                        {
                            //Create folder if doesnt exists.
                            Directory.CreateDirectory(sPath);
                        }

                        if (System.IO.File.Exists(sPath + zipname))
                        {
                            //Delete file if already exists
                            System.IO.File.Delete(sPath + zipname);
                        }

                        // FileMode.Create creates the file or truncates an existing one. The
                        // stream is rewound first because building the zip left its position at
                        // the end.
                        using (var fileStream = new FileStream(sPath + zipname, FileMode.Create))
                        {
                            zipStream.Seek(0, SeekOrigin.Begin);
                            zipStream.CopyTo(fileStream);
                        }
                    }

                    Download Download = new Download
                    {
                        Path = sPath + zipname,
                        DeleteAfterDownload = true
                    };

                    // The link is resolved to a URL through the collection's ConfToken and
                    // formatted into Constants.soPopOut. The result carries it in javacode, not in
                    // jsCode.
                    ders.javacode = string.Format(Constants.soPopOut, documentReferences.ConfToken.ResolveUrl(Download.GetLink()));
                    ders.documentError = false;


                    return ders;
                });
                return ders;
            }
            catch (Exception ex)
            {
                // Logs the error with high severity through Sentinel, naming the object and id,
                // and then rethrows it wrapped with Constants.sDownloadDocumentsProblem.
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.High, Constants.sDocRes, ObjectName, ObjectId, Constants.sDataManager, Constants.sRemoveDocuments, Web.GlobalVars.ConfToken.UserSecurity.UserName, Web.GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(ex, Constants.sDownloadDocumentsProblem);
            }
        }
        /// <summary>
        /// ERP version. Reference rows come from Constants.sDoc_object_erp through the path query
        /// and the ERP object name, and each file path comes from GetPath with the row's document
        /// reference. The archive steps and the abort rule match the FLX version, and the catch
        /// wraps without an extra message.
        /// </summary>
        private static DocumentResult DownloadAllDocumentsERP(string ObjectName, string ObjectId, string AdditionalWhere = null, string CategoryId = "")
        {
            Impersonate oImpersonate = new Impersonate();
            DocumentResult ders = new DocumentResult();
            try
            {
                ders = (DocumentResult)oImpersonate.startImpersonation(delegate ()
                {
                    EntityObject oConfigEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                    EntityObject targetEntity = new EntityObject(ObjectName, oConfigEntity[Constants.oDocTable].ToString() + Constants.sPoint + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                    string sTempQuery = Constants.sDocumentPathByERPName + EscapeSqlLiteral(ObjectId) + Constants.sErpObjectCondition + oConfigEntity[Constants.sDocID].ToString() + Constants.sInjectionQuotes;

                    if (!Util.IsBlank(AdditionalWhere))
                    {
                        sTempQuery += Constants.sAnd + AdditionalWhere + Constants.sInjectionQuotesCal;
                    }
                    else if (!String.IsNullOrEmpty(CategoryId))
                    {
                        sTempQuery += Constants.sConCaERP + CategoryId + Constants.sInjectionQuotesP;
                    }

                    EntityCollection documentReferences = new EntityCollection(Constants.sDoc_object_erp, sTempQuery, OBRIVIA.Web.GlobalVars.ConfToken);

                    string sPath = Web.GlobalVars.ConfToken.MapPath(Constants.sFolderPath);

                    string zipname;
                    zipname = Constants.sDownloadFilePrefix + DateTime.Now.ToString(Constants.sDownloadDatePattern) + Constants.sUploadFileINameSeparator + DateTime.Now.ToString(Constants.sDownloadTimePattern) + Constants.sZipExtension;

                    using (var zipStream = new MemoryStream())
                    {
                        using (var archive = new ZipArchive(zipStream, ZipArchiveMode.Create, true))
                        {
                            foreach (OBRIVIA.Objects.EntityObject docref in documentReferences)
                            {
                                if (docref.CanView && targetEntity.CanView)
                                {
                                    string path = DocumentManager.GetPath(ObjectName, ObjectId, docref[Constants.sdocument_reference].ToString());
                                    if (System.IO.File.Exists(path))
                                    {
                                        archive.CreateEntryFromFile(path, Path.GetFileName(path));
                                    }
                                }
                                else
                                {
                                    ders.documentError = true;
                                    ders.permissionError = true;
                                    return ders;
                                }
                            }
                        }

                        if (!Directory.Exists(sPath))
                        {
                            //Create folder if doesnt exists.
                            Directory.CreateDirectory(sPath);
                        }

                        if (System.IO.File.Exists(sPath + zipname))
                        {
                            //Delete file if already exists
                            System.IO.File.Delete(sPath + zipname);
                        }

                        using (var fileStream = new FileStream(sPath + zipname, FileMode.Create))
                        {
                            zipStream.Seek(0, SeekOrigin.Begin);
                            zipStream.CopyTo(fileStream);
                        }
                    }

                    Download Download = new Download
                    {
                        Path = sPath + zipname,
                        DeleteAfterDownload = true
                    };

                    ders.javacode = string.Format(Constants.soPopOut, documentReferences.ConfToken.ResolveUrl(Download.GetLink()));

                    ders.documentError = false;

                    return ders;
                });
                return ders;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.High, Constants.sDocRes, ObjectName, ObjectId, Constants.sDataManager, Constants.sDownloadDocuments, Web.GlobalVars.ConfToken.UserSecurity.UserName, Web.GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(ex);
            }
        }

        #endregion

        #region sendSelectedDocuments

        /// <summary>
        /// Mails chosen documents of one record as attachments. Attachments is a comma-separated
        /// list of document guids, each resolved to a path according to the mode; a blank list
        /// sends the mail with no attachments.
        /// </summary>
        public static DocumentResult sendSelectedDocuments(string ObjectName, string ObjectId, string Attachments, string mailTo, string mailSubject, string mailBody, object CC = null)
        {
            string Mode = GetConfig(ObjectName).Mode;
            if (Mode == Constants.oOBRIVIA)
            {
                return sendSelectedDocumentsFLX(ObjectName, ObjectId, Attachments, mailTo, mailSubject, mailBody, CC);
            }
            else
            {
                return sendSelectedDocumentsERP(ObjectName, ObjectId, Attachments, mailTo, mailSubject, mailBody, CC);
            }
        }
        private static DocumentResult sendSelectedDocumentsFLX(string ObjectName, string ObjectId, string Attachments, string mailTo, string mailSubject, string mailBody, object CC = null)
        {
            try
            {
                DocumentResult ders = new DocumentResult();

                List<Attachment> attachments = new List<Attachment>();
                if (!Util.IsBlank(Attachments))
                {
                    // Each guid is split without trimming, so a space after a comma stays part of
                    // the guid. Its reference row is loaded scoped to this record, and that row's
                    // guid column is passed to GetPathFLX.
                    foreach (string AttachmentsDocuments in Attachments.Split(','))
                    {
                        EntityObject documentRef = new EntityObject(Constants.sDoc_configuration, Constants.sWhereReferenceGuid + EscapeSqlLiteral(AttachmentsDocuments) + Constants.sAndObjectName + EscapeSqlLiteral(ObjectName) + Constants.sAndObjectId + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                        string path = DocumentManager.GetPathFLX(ObjectName, ObjectId, documentRef[Constants.sObjectReferencesGuid].ToString());


                        try
                        {

                            // The attachment is built from the file path and named by its file
                            // name. Any failure becomes InvalidOperationException with
                            // Constants.sCouldNotCreateFile.
                            attachments.Add(new Attachment(path.ToString()) { Name = Path.GetFileName(path).ToString() });
                        }
                        catch (Exception ex)
                        {
                            throw new InvalidOperationException(Constants.sCouldNotCreateFile, ex);
                        }

                    }

                }

                // mailBody fills two argument positions, and CC is converted with ToString when
                // given. A null mailTo, mailSubject or mailBody throws NullReferenceException on
                // its ToString call.
                if (Mail.SendTemplateMail(mailTo.ToString(),
                                          mailSubject.ToString(),
                                          mailBody.ToString(),
                                          mailBody.ToString(),
                                          Constants.sEmpty,
                                          attachments,
                                          null,
                                          null,
                                          null,
                                          null,
                                          CC != null ? CC.ToString() : null,
                                          Constants.sEmpty,
                                          null,
                                          null))

                {
                    ders.documentError = false;
                }
                else
                {
                    // A false return sets documentError and throws Constants.sMailProblem. The
                    // catch below logs it and wraps it again with Constants.sSendMailProblem, so
                    // the caller never receives the flagged result.
                    ders.documentError = true;
                    throw new LocalizedException(Constants.sMailProblem);
                }

                return ders;
            }
            catch (Exception ex)
            {
                // Logs the error with high severity through Sentinel, naming the record, before
                // wrapping it.
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.High, Constants.sDocRes, ObjectName, ObjectId, Constants.sMot, Constants.sSend, Web.GlobalVars.ConfToken.UserSecurity.UserName, Web.GlobalVars.ConfToken.UserSecurity.UserId);

                throw new LocalizedException(ex, Constants.sSendMailProblem);
            }
        }
        private static DocumentResult sendSelectedDocumentsERP(string ObjectName, string ObjectId, string Attachments, string mailTo, string mailSubject, string mailBody, object CC = null)
        {
            try
            {
                DocumentResult ders = new DocumentResult();

                List<Attachment> attachments = new List<Attachment>();

                if (!Util.IsBlank(Attachments))
                {
                    foreach (string AttachmentsDocuments in Attachments.Split(','))
                    {
                        // The object configuration is reloaded for every guid to read the ERP
                        // object name. The reference row is then filtered by guid, that name and
                        // the record id before GetPath resolves the file.
                        EntityObject oUploadDocumentsConfigurationEntity = new EntityObject(Constants.sDoc_type, Constants.sWhereGuid + EscapeSqlLiteral(ObjectName) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);
                        EntityObject documentRef = new EntityObject(Constants.sFindDocumentExtensions, Constants.sWhereRef + EscapeSqlLiteral(AttachmentsDocuments) + Constants.sAndTablename + oUploadDocumentsConfigurationEntity[Constants.sDocID].ToString() + Constants.sAndReferenceId + EscapeSqlLiteral(ObjectId) + Constants.sInjectionQuotes, OBRIVIA.Web.GlobalVars.ConfToken);

                        string path = DocumentManager.GetPath(ObjectName, ObjectId, documentRef[Constants.sdocument_reference].ToString());


                        try
                        {

                            attachments.Add(new Attachment(path.ToString()) { Name = Path.GetFileName(path).ToString() });
                        }
                        catch (Exception ex)
                        {
                            throw new InvalidOperationException(Constants.sCouldNotCreateFile, ex);
                        }

                    }
                }

                if (Mail.SendTemplateMail(mailTo.ToString(),
                                            mailSubject.ToString(),
                                            mailBody.ToString(),
                                            mailBody.ToString(),
                                            Constants.sEmpty,
                                            attachments,
                                            null,
                                            null,
                                            null,
                                            null,
                                            CC != null ? CC.ToString() : null,
                                            Constants.sEmpty,
                                            null,
                                            null))

                {
                    ders.documentError = false;
                }
                else
                {
                    // Same flow as the FLX version: the flag is set, and then the thrown
                    // Constants.sMailProblem is logged and wrapped by the catch.
                    ders.documentError = true;

                    throw new LocalizedException(Constants.sMailProblem);
                }

                return ders;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.High, Constants.sDocRes, ObjectName, ObjectId, Constants.sMot, Constants.soSendMail, Web.GlobalVars.ConfToken.UserSecurity.UserName, Web.GlobalVars.ConfToken.UserSecurity.UserId);

                throw new LocalizedException(ex, Constants.sSendMailProblem);
            }
        }

        #endregion
        #endregion
    }
}
