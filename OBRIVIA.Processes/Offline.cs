/*
 * Serves the server side of a mobile offline sync. GetAppConfig gathers an app's configuration
 * tables from one stored procedure and translates or resolves their fields. sysOfflineSendTable
 * records a sync and stores one received page of JSON. SyncData later stitches the stored packets
 * into delimited strings, runs the process chain named in the app's eventAfterSync setting,
 * applies document and image changes, and marks the sync as processed. Other methods build a
 * mobile schema description, send push notifications, return a file as base64, store device
 * locations and images, and call an assistant provider. Each public method reports through the ref
 * ProcessHelper (Success, LastException, Data) and returns Success rather than letting exceptions
 * escape.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using OBRIVIA.Exceptions;
using OBRIVIA.Interfaces.Push;
using OBRIVIA.Utilities.General;

namespace OBRIVIA
{
    /// <summary>
    /// Static entry points that a process manager can call by name; apart from the lock object, the
    /// class holds no state between calls.
    /// </summary>
    public class Offline
    {
        /// <summary>
        /// Shared by every thread in the process. sysOfflineSendTable holds it only around
        /// syssp_Sync_CreatesSync, so at most one thread here runs that procedure at a time. The
        /// data insert that follows runs outside the lock, so pages of the same sync can be stored
        /// in parallel.
        /// </summary>
        public static object LockCreateSync = new object();

        #region Sync Code

        /// <summary>
        /// Retrieves configuration and resource information for the APP
        /// </summary>
        /// <param name="Entity">Entity Object</param>
        /// <param name="AppName">Name of App (Must have .app at the end of the name)</param>
        /// <param name="SyncType">Full, Incremental or RequestResources</param>
        /// <param name="Ret">Return process helper</param>
        /// <returns>True if it was successful</returns>
        public static bool GetAppConfig(OBRIVIA.Objects.EntityObject Entity, string AppName, object SyncType, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            // Any exception in the body, including a failed cast or an indexer lookup on a result
            // table that is not there, ends in the catch below as Ret.Success = false instead of
            // propagating.
            try
            {
                // One translator instance serves every translated field below, for both area-based
                // Translate calls and marker-based TranslateMarker calls.
                OBRIVIA.Localization.Translator tr = new Localization.Translator();
                // Doubles single quotes so the name can be embedded in the quoted CONTAINS filter
                // text; a null AppName becomes an empty string. Example: "O'Brien.app" becomes
                // "O''Brien.app".
                string SafeAppName = (AppName ?? string.Empty).Replace("'", "''");
                // Loads the oflAppConfiguration entity that matches the name and checks its
                // Config.EntityActive flag. When no active configuration is found, a translated
                // not-found error is thrown and surfaces as a failed result.
                if (!(bool)new OBRIVIA.Objects.EntityObject("oflAppConfiguration", "CONTAINS(Name,'" + SafeAppName + "')", Ret.ConfToken)[Config.EntityActive]) throw new Exception(tr.Translate("SyncAppAppiNotFound_Err", Localization.eTranslation_Areas.OBRIVIA_PROCESS));
                string UserName = string.Empty, UserId = string.Empty, FileB64 = string.Empty;
                string FileName;
                // A blank SyncType falls back to Config.TypeFullSync. Any other value is passed to
                // the procedure as its string form, without validation.
                string LocalSync = Config.TypeFullSync;
                if (!Util.IsBlank(SyncType))
                    LocalSync = SyncType.ToString();
                // The user id and name come from the caller's security token, not from the Entity
                // argument.
                UserId = Ret.ConfToken.UserSecurity.UserId;
                UserName = Ret.ConfToken.UserSecurity.UserName;
                // Runs against the connection registered under Config.AppID, not the caller's
                // configuration connection.
                Data.DataManager DataManager = new Data.DataManager(Config.AppID);
                var DataResults = new DataSet();
                string sqlCommand = "syssp_Sync_GetAppConfiguration";
                Utilities.General.BaseCollection Values = new Utilities.General.BaseCollection();
                Values.Add("AppName", AppName);
                Values.Add("UserId", UserId);
                Values.Add("UserName", UserName);
                Values.Add("SyncType", LocalSync);
                // The comma list names the returned result sets. Every later step reads Ret.Data
                // by these names (Variables, Initializations, Categories, ...), so the procedure's
                // output has to line up with this list.
                DataManager.ExecuteStoredResult(sqlCommand, Values, ref DataResults, "Variables,Initializations,Categories,Translations,References,ReferenceBase,JsScripts,JsScriptsBase,CustomData");
                // Each result table is converted to a list of BaseCollection rows and stored under
                // its table name. All the loops below then change these row collections in place.
                foreach (DataTable Table in DataResults.Tables)
                    Ret.Data.Add(Table.TableName, Utilities.SQL.SQLUtilities.DataTableToList(Table, null, false));
                // Translates the Value and Menu text of each variable in the variable translation
                // area. The translated text replaces the stored text, so the client receives it
                // already localized.
                foreach (Utilities.General.BaseCollection Var in (List<Utilities.General.BaseCollection>)Ret.Data["Variables"])
                {
                    Var["Value"] = tr.Translate(Var["Value"].ToString(), Localization.eTranslation_Areas.OBRIVIA_VARIABLE);
                    Var["Menu"] = tr.Translate(Var["Menu"].ToString(), Localization.eTranslation_Areas.OBRIVIA_VARIABLE);
                }
                // Only the first initialization row is used. Its FileName is replaced by a data
                // URI that holds the file's content.
                var INIData = (List<Utilities.General.BaseCollection>)Ret.Data["Initializations"];
                if (INIData.Count > 0)
                {
                    // Read errors are swallowed, so the data URI is written in any case. A missing
                    // or unreadable file gives an empty payload, e.g.
                    // "data:application/octet-stream;base64,".
                    try
                    {
                        FileName = INIData[0]["FileName"].ToString();
                        FileName = Ret.ConfToken.MapPath(FileName);
                        if (System.IO.File.Exists(FileName))
                        {
                            using (System.IO.FileStream fs = new System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                            {
                                var br = new System.IO.BinaryReader(fs);
                                // Reads the whole file in one call. Convert.ToInt32 throws
                                // OverflowException for a file longer than int.MaxValue bytes, and
                                // the empty catch absorbs it like any other read error.
                                FileB64 = Convert.ToBase64String(br.ReadBytes(Convert.ToInt32(fs.Length)));
                                fs.Close();
                            }
                        }
                    }
                    catch
                    {
                    }
                    ((List<Utilities.General.BaseCollection>)Ret.Data["Initializations"])[0]["FileName"] = "data:application/octet-stream;base64," + FileB64;
                }
                // Category names use the category translation area. The other text fields may hold
                // markers, so they go through TranslateMarker.
                foreach (Utilities.General.BaseCollection CatRow in (List<Utilities.General.BaseCollection>)Ret.Data["Categories"])
                {
                    CatRow["Name"] = tr.Translate(CatRow["Name"].ToString(), Localization.eTranslation_Areas.OBRIVIA_CATEGORY);
                    CatRow["iName"] = tr.TranslateMarker(CatRow["iName"].ToString());
                    CatRow["cName"] = tr.TranslateMarker(CatRow["cName"].ToString());
                    CatRow["CustomPageTitle"] = tr.TranslateMarker(CatRow["CustomPageTitle"].ToString());
                    CatRow["CustomPageBody"] = tr.TranslateMarker(CatRow["CustomPageBody"].ToString());
                    // The non-short-circuit & evaluates both IsBlank calls. EnabledIf is rewritten
                    // only when both EnabledIf and ObjectName have values. The expression is
                    // parsed against a collection of the object's parent entity, found through
                    // ObjectsConfiguration by ObjectName.
                    if (!Util.IsBlank(CatRow["EnabledIf"]) & !Util.IsBlank(CatRow["ObjectName"]))
                    {
                        var catEntity = new Objects.EntityCollection(Ret.ConfToken.ObjectsConfiguration[CatRow["ObjectName"].ToString()].ParentName, Ret.ConfToken);
                        CatRow["EnabledIf"] = catEntity.ParseString(CatRow["EnabledIf"].ToString(), false);
                    }
                }
                // A row whose IsFile flag is true gets its Translation from the file at the mapped
                // FilePath. Unlike the initialization file, a read failure here is not caught
                // locally and fails the whole call.
                foreach (Utilities.General.BaseCollection TransColRow in (List<Utilities.General.BaseCollection>)Ret.Data["Translations"])
                {
                    if (TransColRow.ContainsKey("IsFile") && Util.ConvertToBoolean(TransColRow["IsFile"]))
                    {
                        TransColRow["Translation"] = tr.TranslateMarker(System.IO.File.ReadAllText(Ret.ConfToken.MapPath(TransColRow["FilePath"].ToString())));
                    }
                    else
                    {
                        TransColRow["Translation"] = tr.TranslateMarker(TransColRow["Translation"].ToString());
                    }
                }
                // Same pattern as the Translations loop: the Reference text comes from the mapped
                // file when IsFile is true, otherwise from the row itself, and TranslateMarker is
                // applied either way.
                foreach (Utilities.General.BaseCollection Reference in (List<Utilities.General.BaseCollection>)Ret.Data["References"])
                {
                    if (Reference.ContainsKey("IsFile") && Util.ConvertToBoolean(Reference["IsFile"]))
                    {
                        Reference["Reference"] = tr.TranslateMarker(System.IO.File.ReadAllText(Ret.ConfToken.MapPath(Reference["FilePath"].ToString())));
                    }
                    else
                    {
                        Reference["Reference"] = tr.TranslateMarker(Reference["Reference"].ToString());
                    }
                }
                // Reads sysApplication rows that match the escaped name, passing page 0 and 5000
                // to GetDataView. Unlike the other entries, the result is kept as a DataTable,
                // stored under "Application", with each row's Name translated in the application
                // area.
                DataTable ApplicationData = new Objects.EntityCollection("sysApplication", "CONTAINS(Name,'" + SafeAppName + "')", Ret.ConfToken).GetDataView(string.Empty, 0, 5000, string.Empty, string.Empty);
                foreach (DataRow LocalDataRow in ApplicationData.Rows)
                    LocalDataRow["Name"] = tr.Translate(LocalDataRow["Name"].ToString(), Localization.eTranslation_Areas.OBRIVIA_APPLICATION);
                Ret.Data["Application"] = ApplicationData;
                // The base reference rows carry marker text in iName and cName, as the category
                // rows do.
                foreach (Utilities.General.BaseCollection Ref in (List<Utilities.General.BaseCollection>)Ret.Data["ReferenceBase"])
                {
                    Ref["iName"] = tr.TranslateMarker(Ref["iName"].ToString());
                    Ref["cName"] = tr.TranslateMarker(Ref["cName"].ToString());
                }
                // Non-blank DefaultValue entries are expanded with the current user's default
                // variables, so the client receives resolved values; blank ones are left as they
                // are.
                foreach (Utilities.General.BaseCollection JS in (List<Utilities.General.BaseCollection>)Ret.Data["JsScripts"])
                {
                    if (!Util.IsBlank(JS["DefaultValue"]))
                        JS["DefaultValue"] = Ret.ConfToken.UserSecurity.ParseDefaultVars(JS["DefaultValue"].ToString());
                }
                // Same expansion as JsScripts, applied to the base script rows.
                foreach (Utilities.General.BaseCollection JS in (List<Utilities.General.BaseCollection>)Ret.Data["JsScriptsBase"])
                {
                    if (!Util.IsBlank(JS["DefaultValue"]))
                        JS["DefaultValue"] = Ret.ConfToken.UserSecurity.ParseDefaultVars(JS["DefaultValue"].ToString());
                }
                // Indexing [0] requires the CustomData result to hold at least one row; an empty
                // result throws and fails the call. When that row has a Query, the query text is
                // replaced by the DataView obtained by running it through an oflCustomMobileData
                // collection.
                if (!Util.IsBlank(((List<Utilities.General.BaseCollection>)Ret.Data["CustomData"])[0]["Query"]))
                {
                    // The collection's second argument is built from Config.AppPath, the
                    // quote-escaped UserId and ".usr"; a null UserId adds nothing.
                    var dataEntity = new Objects.EntityCollection("oflCustomMobileData", Config.AppPath + (UserId ?? string.Empty).Replace("'", "''") + ".usr", Ret.ConfToken);
                    string query = ((List<Utilities.General.BaseCollection>)Ret.Data["CustomData"])[0]["Query"].ToString();
                    ((List<Utilities.General.BaseCollection>)Ret.Data["CustomData"])[0]["Query"] = dataEntity.GetDataView(query, 0, 5000, string.Empty, string.Empty);
                }
                // Success is set only after every table has been processed, so a partly built
                // Ret.Data still comes with Success = false.
                Ret.Success = true;
            }
            catch (Exception ex)
            {
                // Ret.Data keeps whatever entries were added before the failure; callers go by
                // Success and LastException.
                Ret.Success = false;
                Ret.LastException = ex;
            }
            return Ret.Success;
        }

        /// <summary>
        /// Sends data in a JSON format to run a sync process
        /// </summary>
        /// <param name="Entity">Entity Object</param>
        /// <param name="AppName">Name of App (Must have .app at the end of the name)</param>
        /// <param name="JsonValue">Serialized data from mobile app</param>
        /// <param name="SyncId">Usually a GUID sent from the mobile app to track the information</param>
        /// <param name="TableName">Name of Received Dataset</param>
        /// <param name="UserName">User Name</param>
        /// <param name="PageNumber">Page number when dataset is bigger than 5,000 rows</param>
        /// <param name="SyncType">Full, Incremental or RequestResources</param>
        /// <param name="DeviceToken">Deviec Token</param>
        /// <param name="Ret">Return process helper</param>
        /// <returns>True if it was successful</returns>
        public static bool sysOfflineSendTable(OBRIVIA.Objects.EntityObject Entity, string AppName, string JsonValue, string SyncId, string TableName, string UserName, int PageNumber, object SyncType, string DeviceToken, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            // Two stored procedure calls in a fixed order: register the sync, then store this
            // page. A failure in the first stops the page from being stored.
            try
            {
                // Both calls share one DataManager on the Config.AppID connection and read its
                // LastException after each call.
                Data.DataManager dataManager = new Data.DataManager(Config.AppID);
                // Same default as in GetAppConfig: a blank SyncType means a full sync.
                string localSyncType = Config.TypeFullSync;
                if (!Util.IsBlank(SyncType))
                    localSyncType = SyncType.ToString();
                var BaseCollection = new Utilities.General.BaseCollection();
                {
                    // withBlock is only an alias for BaseCollection while the registration
                    // parameters are filled.
                    var withBlock = BaseCollection;
                    withBlock.Add("SyncId", SyncId);
                    withBlock.Add("AppName", AppName);
                    withBlock.Add("UserName", UserName);
                    withBlock.Add("SyncType", localSyncType);
                    withBlock.Add("DeviceToken", DeviceToken);
                }
                // Only registration is serialized; see LockCreateSync.
                lock (LockCreateSync)
                {
                    dataManager.ExecuteStored("syssp_Sync_CreatesSync", BaseCollection);
                    // DataManager reports failure through LastException instead of throwing.
                    // Rethrowing here makes the outer catch record it and skips the data insert.
                    if (dataManager.LastException != null)
                        throw dataManager.LastException;
                }
                // A new collection, because the insert takes TableName, PageNumber and JSONValue
                // and not DeviceToken. Reusing the first collection would carry over the extra
                // key.
                BaseCollection = new Utilities.General.BaseCollection();
                BaseCollection.Add("SyncId", SyncId);
                BaseCollection.Add("AppName", AppName);
                BaseCollection.Add("UserName", UserName);
                BaseCollection.Add("TableName", TableName);
                BaseCollection.Add("PageNumber", PageNumber);
                BaseCollection.Add("JSONValue", JsonValue);
                BaseCollection.Add("SyncType", localSyncType);
                // Stores this page's raw JSON under its SyncId, table name and page number.
                // SyncData later reads these rows back as oflAppData packets.
                dataManager.ExecuteStored("syssp_Sync_SendData", BaseCollection);
                if (dataManager.LastException != null)
                    throw dataManager.LastException;
                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
            }
            return Ret.Success;
        }

        /// <summary>
        /// Processes every sync record of a collection
        /// </summary>
        /// <param name="Entity">Entity collection</param>
        /// <param name="Ret">Return process helper</param>
        /// <param name="OnlyDocs">True to skip the data packets</param>
        /// <returns>True if it was successful</returns>
        public static bool SyncDataCollection(OBRIVIA.Objects.EntityCollection Entity, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret, bool OnlyDocs = false)
        {
            try
            {
                // An empty collection skips the loop and still reports success.
                if (Entity.Count > 0)
                {
                    // Syncs run one after another. The first failure stops the loop, and syncs
                    // processed before it keep their results.
                    foreach (OBRIVIA.Objects.EntityObject SyncEntity in Entity)
                    {
                        if (!SyncData(SyncEntity, ref Ret, OnlyDocs))
                        {
                            // Replaces Ret.LastException with a new exception whose message joins
                            // the SyncId and the inner message. The inner exception object is not
                            // attached. Example: "Error processing sync 42: <message>".
                            throw new ArgumentException(string.Format("Error processing sync {0}: ", SyncEntity["SyncId"]) + Ret.LastException.Message);
                        }
                    }
                }
                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Process individually the records that was sent by the sync dataset(s)
        /// </summary>
        /// <param name="Entity">Entity Object</param>
        /// <param name="Ret">Return process helper</param>
        /// <returns>True if it was successful</returns>
        public static bool SyncData(OBRIVIA.Objects.EntityObject Entity, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret, bool OnlyDocs = false)
        {
            try
            {
                // Starts as true so later steps can set it to false and still continue. The final
                // return gives whatever value is left.
                Ret.Success = true;

                // Finds the app configuration by exact Name, with quotes escaped, using the sync
                // record's app name column.
                var Configuration = new OBRIVIA.Objects.EntityObject("oflAppConfiguration", string.Format("Name='{0}'", Convert.ToString(Entity[Config.ColumnAppName]).Replace("'", "''")), Ret.ConfToken);
                // Without an eventAfterSync action there is nothing to run, so the sync fails
                // before any packet is read or the record is changed.
                if (Util.IsBlank(Configuration["eventAfterSync"])) throw new ArgumentException("P_ProcessActionNotAvailable_Err: AppName=" + Entity[Config.ColumnAppName]?.ToString());
                // Loads the related oflAppData packet rows (page 0, size 5000 by the arguments)
                // into one DataView, so the same rows can be filtered again below by PacketType.
                var Source = new DataView(Entity.RelatedObjects("oflAppData").GetPageData(0, 5000, false, "CreatedDate", false, false));
                StringBuilder DataTemp = new StringBuilder(), DocumentsTemp = new StringBuilder(), ImagesTemp = new StringBuilder();
                // Holds the table of the last data packet appended. It decides whether the next
                // packet starts a new table segment or continues the current one.
                string PreviousTable = string.Empty;
                // Controls only the Doc and Img sections; it is reset before each of them.
                bool first = true;
                // With OnlyDocs set, no data string is built, and ReceivedData is later passed as
                // DBNull.
                if (!OnlyDocs)
                {
                    // Tables
                    Source.RowFilter = "PacketType='Data'";
                    if (Source.Count > 0)
                    {
                        // Output shape: a packet that starts a table writes "^Table_>" and its
                        // JSON array without the closing ']'. A following packet of the same table
                        // writes "|" and its items without '[' or ']'. A final "^" ends the
                        // string. Example: A:[{"x":1}], A:[{"x":2}], B:[{"y":3}] gives
                        // ^A_>[{"x":1}|{"x":2}^B_>[{"y":3}^.
                        foreach (DataRowView DataRow in Source)
                        {
                            // Packet Separator ^ Changes Table delimeter
                            if (PreviousTable == string.Empty)
                            {
                                // The first data packet always opens a segment, whatever its
                                // table.
                                DataTemp.Append("^" + DataRow["TableName"] + "_>" + DataRow["DataValue"].ToString().TrimEnd(']'));
                                PreviousTable = DataRow["TableName"].ToString();
                            }
                            else if (PreviousTable != DataRow["TableName"].ToString())
                            {
                                // A table change opens a new segment. Rows in the order A, B, A
                                // therefore give three segments, with A appearing twice.
                                DataTemp.Append("^" + DataRow["TableName"] + "_>" + DataRow["DataValue"].ToString().TrimEnd(']'));
                                PreviousTable = DataRow["TableName"].ToString();
                            }
                            else
                            {
                                DataTemp.Append("|" + DataRow["DataValue"].ToString().TrimStart('[').TrimEnd(']'));
                            }
                        }
                        // The closing delimiter is written once, after the last packet, not after
                        // every segment.
                        DataTemp.Append("^");
                    }
                }

                // Documents
                first = true;
                // Reuses the same DataView with a new filter. Unlike data packets, every Doc row
                // is placed under the first row's TableName, and later rows are joined with "|"
                // whatever their table.
                Source.RowFilter = "PacketType='Doc'";
                if (Source.Count > 0)
                {
                    foreach (DataRowView DataRow in Source)
                    {
                        // Packet Separator ^ Changes Table delimeter
                        if (first)
                        {
                            DocumentsTemp.Append("^" + DataRow["TableName"] + "_>" + DataRow["DataValue"].ToString().TrimEnd(']'));
                            first = false;
                        }
                        else
                        {
                            DocumentsTemp.Append("|" + DataRow["DataValue"].ToString().TrimStart('[').TrimEnd(']'));
                        }
                    }
                    // Closes the single document segment; with no Doc rows the string stays empty.
                    DocumentsTemp.Append("^");
                }

                // Images
                first = true;
                // Images follow the document rule: one segment named after the first Img row's
                // table.
                Source.RowFilter = "PacketType='Img'";
                if (Source.Count > 0)
                {
                    foreach (DataRowView DataRow in Source)
                    {
                        // Packet Separator ^ Changes Table delimeter
                        if (first)
                        {
                            ImagesTemp.Append("^" + DataRow["TableName"] + "_>" + DataRow["DataValue"].ToString().TrimEnd(']'));
                            first = false;
                        }
                        else
                        {
                            ImagesTemp.Append("|" + DataRow["DataValue"].ToString().TrimStart('[').TrimEnd(']'));
                        }
                    }
                    // Closes the single image segment; with no Img rows the string stays empty.
                    ImagesTemp.Append("^");
                }

                // Empty packets are passed as null values
                object ReceivedData = DataTemp.ToString() == string.Empty ? DBNull.Value : (object)DataTemp.ToString();
                object ReceivedDocs = DocumentsTemp.ToString() == string.Empty ? DBNull.Value : (object)DocumentsTemp.ToString();
                object ReceivedImages = ImagesTemp.ToString() == string.Empty ? DBNull.Value : (object)ImagesTemp.ToString();

                // Execute process chain
                var args = new Utilities.General.KeyValuePairs[3];
                args[0] = new Utilities.General.KeyValuePairs(Config.ReceivedData, ReceivedData);
                args[1] = new Utilities.General.KeyValuePairs("REceivedDocs", ReceivedDocs);
                args[2] = new Utilities.General.KeyValuePairs("ReceivedImages", ReceivedImages);
                // The action code is both the step the process manager runs and the point from
                // which the next process is looked up later.
                string actionCode = Configuration["eventAfterSync"].ToString();
                {
                    // withBlock is the process manager built for the action code. It is reused for
                    // getNextProcess and the follow-up chain further down.
                    var withBlock = new Processing.ProcessManager(actionCode, Ret.ConfToken);
                    // Runs the chain with a null start and the action code as the end, then runs
                    // the action itself. args is passed by ref to run, so later reads of args see
                    // any change the process made.
                    withBlock.runProcessChainFromUntil(Entity, args, null, actionCode);
                    var ProcessResult = withBlock.run(Entity, ref args, true);
                    // The outcome is recorded on the sync record rather than thrown. A failure
                    // still lets the post-processing below run, but it blocks the document, image
                    // and next-process steps, which all check Ret.Success.
                    if (ProcessResult.Success == true)
                    {
                        Entity[Config.ColumnHasError] = false;
                        Entity["SyncExceptionDescription"] = DBNull.Value;
                    }
                    else
                    {
                        Entity[Config.ColumnHasError] = true;
                        // The failing process's message is stored on the record, and the same
                        // exception becomes Ret.LastException.
                        Entity["SyncExceptionDescription"] = ProcessResult.LastException.Message;
                        Ret.Success = false;
                        Ret.LastException = ProcessResult.LastException;
                    }
                    // Errors from here on become a warning. Ret.Success is left as the main action
                    // set it, so these steps cannot turn a successful sync into a failed one.
                    try
                    {
                        var DatasData = new Data.DataManager(Config.AppID);
                        string NextProcess;
                        // Queries sys.columns to check whether ofapp_oflAppData has a ReceivedDocs
                        // column. Only then are oflDocuments rows from the ExecFlushDocuments view
                        // written to disk.
                        var ReceivedDocsExists = DatasData.DataTable("SELECT name FROM sys.columns WHERE object_id = OBJECT_ID('ofapp_oflAppData') AND name ='ReceivedDocs'", null);
                        if (ReceivedDocsExists.Rows.Count > 0)
                        {
                            var Source1 = new Objects.EntityCollection("oflDocuments", Ret.ConfToken);
                            foreach (DataRow itmRow in Source1.GetDataView("ExecFlushDocuments", 0, 5000, string.Empty, string.Empty, null, null).Rows)
                                SaveDocumentToFile(itmRow[Config.ColumnObjectName].ToString(), itmRow[Config.ColumnB64].ToString(), itmRow[Config.ColumnDocGuid].ToString());
                            // Deletes only after every file has been written. If
                            // SaveDocumentToFile throws, the delete is skipped and the error goes
                            // to the catch as a warning.
                            Source1.DataManager.ExecuteSql("DELETE FROM ofapp_oflDocuments WHERE DocGuid IN (SELECT DocGuid FROM ofapp_oflDocuments WHERE isnull(syncdata,'') <> '')");
                        }

                        // Classic form documents insert/updates/deletes
                        if (Ret.Success == true && DatasData.DataTable("SELECT {SqlFrom(oflDocuments)} WHERE SyncData IS NOT NULL", null).Rows.Count > 0 && !Util.IsBlank(args[1].Value))
                        {
                            // args[1].Value is parsed here as a JSON object string. Parsing or the
                            // JObject cast throws on any other shape, and that ends as a warning.
                            // Only the top-level "oflDocuments" property is used, and the break
                            // stops after it.
                            foreach (Newtonsoft.Json.Linq.JProperty Doc in ((Newtonsoft.Json.Linq.JToken)(Newtonsoft.Json.Linq.JObject)Newtonsoft.Json.JsonConvert.DeserializeObject<object>((string)args[1].Value)).Children())
                            {
                                if (Doc.Name == "oflDocuments")
                                {
                                    foreach (var doc in Newtonsoft.Json.JsonConvert.DeserializeObject<List<MobileDocument>>(Doc.Value.ToString()))
                                    {
                                        string ObjectName = doc.ObjectName;
                                        // The document's ObjectName is looked up as a CategoryId
                                        // in fcrDocumentCategories. A match replaces it with the
                                        // category's object name; otherwise the original value is
                                        // used.
                                        var Value = DatasData.GetValue(string.Format("SELECT ObjectName FROM fcrDocumentCategories WHERE CategoryId = '{0}'", doc.ObjectName.ToString().Replace("'", "''")), null);
                                        if (!Util.IsBlank(Value))
                                        {
                                            ObjectName = Value.ToString();
                                        }

                                        // The flags arrive as strings; "True" or any casing of
                                        // "true" counts as set.
                                        if (doc._isInserted == "True" || doc._isInserted.ToLower() == "true")
                                        {
                                            // Removes a data URI prefix so only raw base64
                                            // remains. Example: "data:image/png;base64,AAAA"
                                            // becomes "AAAA".
                                            doc.B64 = System.Text.RegularExpressions.Regex.Replace(doc.B64, "data:(.*?)base64,", string.Empty);
                                            // Stores the document under the resolved object name
                                            // with operation "I".
                                            UI.DocumentManager.SetDocumentFLX(ObjectName, doc.ObjectId, doc.Name, "I", doc.B64, null, null, null, "True", doc.CategoryId, false, false, Ret.ConfToken, string.Empty, null, null);
                                        }
                                        // Checked separately from the insert flag, so a document
                                        // marked both inserted and deleted is stored and then
                                        // removed.
                                        if (doc._isDeleted == "True" || doc._isDeleted.ToLower() == "true")
                                        {
                                            UI.DocumentManager.RemoveDocument(doc.DocGuid, ObjectName, doc.ObjectId, null, null);
                                        }
                                    }
                                    // Only one oflDocuments property is handled; any later
                                    // properties are ignored.
                                    break;
                                }
                            }
                        }

                        // Execute process application datas
                        if (DatasData.DataTable("SELECT {SqlFrom(oflDataApp)} WHERE SyncData IS NOT NULL", null).Rows.Count > 0)
                        {
                            var source = new Objects.EntityCollection("oflDataApp", Ret.ConfToken);
                            // Same folder, content and file-name columns as the document flush,
                            // read from the ExecFlushDataApp view.
                            foreach (DataRow itmRow in source.GetDataView("ExecFlushDataApp", 0, 5000, string.Empty, string.Empty, null, null).Rows)
                                SaveDocumentToFile(itmRow[Config.ColumnObjectName].ToString(), itmRow[Config.ColumnB64].ToString(), itmRow[Config.ColumnDocGuid].ToString());
                            // Deletes only after all rows were written, using the same non-empty
                            // syncdata rule as for documents.
                            source.DataManager.ExecuteSql("DELETE FROM ofapp_oflDataApp WHERE DocGuid IN (SELECT DocGuid FROM ofapp_oflDataApp WHERE isnull(syncdata,'') <> '')");
                        }

                        // Classic form images insert/updates/deletes
                        if (Ret.Success == true && DatasData.DataTable("SELECT {SqlFrom(oflImages)} WHERE SyncData IS NOT NULL", null).Rows.Count > 0 && !Util.IsBlank(args[2].Value))
                        {
                            // Same parsing rule as for documents: a JSON object whose "oflImages"
                            // property holds the image list.
                            foreach (Newtonsoft.Json.Linq.JProperty Img in ((Newtonsoft.Json.Linq.JToken)(Newtonsoft.Json.Linq.JObject)Newtonsoft.Json.JsonConvert.DeserializeObject<object>((string)args[2].Value)).Children())
                            {
                                if (Img.Name == "oflImages")
                                {
                                    foreach (var img in Newtonsoft.Json.JsonConvert.DeserializeObject<List<MobileImage>>(Img.Value.ToString()))
                                    {
                                        string ObjectName = img.ObjectName;
                                        // Maps the image's ObjectName through fcrImageClasses by
                                        // ImageClassId; it stays unchanged when nothing matches.
                                        var Value = DatasData.GetValue(string.Format("SELECT ObjectName FROM fcrImageClasses WHERE ImageClassId = '{0}'", img.ObjectName.ToString().Replace("'", "''")), null);
                                        if (!Util.IsBlank(Value))
                                        {
                                            ObjectName = Value.ToString();
                                        }
                                        // Same string flag test as for documents.
                                        if (img._isInserted == "True" || img._isInserted.ToLower() == "true")
                                        {
                                            // Removes the data URI prefix, as for documents,
                                            // before storing.
                                            img.B64 = System.Text.RegularExpressions.Regex.Replace(img.B64, "data:(.*?)base64,", string.Empty);
                                            UI.ImageManager.SetImageFLX(ObjectName, img.ObjectId, img.Name, img.B64, false, Ret.ConfToken, img.ImageClassId, img.CreationDate, img.Descrip, null, null);
                                        }
                                        if (img._isDeleted == "True" || img._isDeleted.ToLower() == "true")
                                        {
                                            // Removal is keyed by ImageId and the resolved object
                                            // name.
                                            UI.ImageManager.RemoveImage(img.ImageId, ObjectName, null, null);
                                        }
                                    }
                                    // Stops after the first oflImages property.
                                    break;
                                }
                            }
                        }
                        // The next process is looked up from the action code. It runs only after a
                        // successful action and when one is defined, with no start and no end
                        // bound beyond its name.
                        NextProcess = withBlock.getNextProcess(actionCode);
                        if (Ret.Success == true && !Util.IsBlank(NextProcess))
                        {
                            withBlock.runProcessChainFromUntil(Entity, args, NextProcess, null);
                        }
                    }
                    catch (Exception e)
                    {
                        // The warning text replaces any failure message stored on the record
                        // earlier, so a failed action plus a post-processing error leaves only the
                        // warning in SyncExceptionDescription.
                        Ret.WarningMessage = "Error executing next process: " + e.Message;
                        Entity["SyncExceptionDescription"] = Ret.WarningMessage;
                    }
                }
                // Marks the record processed whether or not the action succeeded. The SQL below
                // selects processed rows with isnull(ProcessedDate,0)=1.
                Entity["ProcessedDate"] = true;
                // FOR XML PATH('') concatenates each matching Data packet's DataValue followed by
                // a comma into one string. Rows are matched on AppName and UserName only, not
                // SyncId. The value is read before Entity.Update below.
                Entity["DataApp"] = Entity.DataManager.GetValue("SELECT '' + CONVERT(NVARCHAR(MAX),(SELECT [DataValue] + ',' FROM ofapp_oflAppData D WHERE (((D.[AppName]=X.AppName) AND (D.[PacketType]='Data')) AND (D.[UserName]=X.UserName)) FOR XML PATH (''))) + '' AS DataValue FROM [ofapp_oflAppData] X WHERE isnull(ProcessedDate,0)=1 GROUP BY X.[AppName],X.syncId,X.[UserName]", null);
                // Saves the error flag, description, processed flag and DataApp. A failed save
                // overrides any earlier success.
                if (!Entity.Update(true, null, null))
                {
                    Ret.LastException = Entity.LastException;
                    Ret.Success = false;
                }
                // May be false even though the record was saved, when the action itself failed.
                return Ret.Success;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return Ret.Success;
            }
        }

        /// <summary>
        /// Generates comprehensive Entity-Database schema for mobile applications
        /// </summary>
        /// <param name="Entity">Mobile application entity</param>
        /// <param name="Ret">Processing result</param>
        /// <returns>Success status</returns>
        public static bool GetAPPDataSchema(OBRIVIA.Objects.EntityObject Entity, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            try
            {
                // The flxget_entityobjects process returns the app's objects under
                // Config.ResultData and its views under "dataviews_list". Both are read below
                // without further checks.
                var intProcess = new Processing.ProcessManager("flxget_entityobjects", Ret.ConfToken);
                // The process gets a single parameter, the app name taken from the entity.
                var source = new Utilities.General.KeyValuePairs[] { new Utilities.General.KeyValuePairs("AppName", Entity["AppName"]) };
                // source is passed by ref, so the process may change the parameter array.
                var intProcessResult = intProcess.run(Entity, ref source, true);

                // Initialize the schema list to hold the objects we find
                var mobileEntitySchemaList = new List<MobileObjectSchema>();

                // Process the main entity objects
                foreach (var item in (List<Utilities.General.BaseCollection>)intProcessResult.Data[Config.ResultData])
                {
                    // One schema entry for each object returned by the process. Its main table and
                    // properties come from the local object configuration, not from the process
                    // result.
                    var mobileEntitySchema = new MobileObjectSchema();
                    // The direct string casts need ObjectName and TableName to be strings; any
                    // other type throws and fails the build.
                    mobileEntitySchema.ObjectName = (string)item["ObjectName"];

                    mobileEntitySchema.Table = new MobileTableSchema();
                    mobileEntitySchema.Table.TableName = (string)item["TableName"];

                    mobileEntitySchema.Table.Properties = new List<MobilePropertySchema>();
                    // Each configured property with definition or key becomes a column. IsPrimary
                    // is true when its name is in KeyFields, and DataType is the enum's name as
                    // text.
                    foreach (var prop in Ret.ConfToken.ObjectsConfiguration[mobileEntitySchema.ObjectName].PropertiesWithDefinitionAndKeys.Values)
                    {
                        var mobPropSchema = new MobilePropertySchema();
                        mobPropSchema.PropertyName = prop.Name;
                        mobPropSchema.IsPrimary = Ret.ConfToken.ObjectsConfiguration[mobileEntitySchema.ObjectName].KeyFields.Contains(prop.Name);
                        mobPropSchema.DataType = prop.DataType.ToString();
                        mobileEntitySchema.Table.Properties.Add(mobPropSchema);
                    }

                    mobileEntitySchema.Views = new List<MobileTableSchema>();
                    // The whole view list is scanned for every object. A view is added only when
                    // its ObjectName matches and the object's configuration lists the view.
                    foreach (var viewNode in (List<Utilities.General.BaseCollection>)intProcessResult.Data["dataviews_list"])
                    {
                        string viewName = (string)viewNode["TableName"];
                        // The "as string" cast turns a non-string ObjectName into null, so that
                        // view never matches.
                        if (mobileEntitySchema.ObjectName == viewNode["ObjectName"] as string && Ret.ConfToken.ObjectsConfiguration[mobileEntitySchema.ObjectName].DataViews.Contains(viewName))
                        {
                            var subTable = new MobileTableSchema();
                            subTable.TableName = viewName;
                            subTable.Properties = new List<MobilePropertySchema>();

                            // A view that is listed but has no configuration entry stops the whole
                            // build, because its primary keys cannot be read.
                            if (((Ret.ConfToken).ObjectsConfiguration[mobileEntitySchema.ObjectName].DataViews)[viewName] is null)
                                throw new Exception("Failed to locate primary key fields for View Origin: " + viewName);

                            // These key names decide which view fields are flagged IsPrimary
                            // below.
                            string[] pKeys = (Ret.ConfToken).ObjectsConfiguration[mobileEntitySchema.ObjectName].DataViews[viewName].PrimaryKeys;

                            // The view schema is read through a collection of the object's parent
                            // entity.
                            var innerEntity = new Objects.EntityCollection(Ret.ConfToken.ObjectsConfiguration[mobileEntitySchema.ObjectName].ParentName, Ret.ConfToken);

                            // Any failure reading the schema, including the null check below, is
                            // rethrown with the view name and the original as inner exception, and
                            // aborts the whole result.
                            try
                            {
                                var rawSchema = innerEntity.GetDataViewSchema(viewName);
                                if (rawSchema == null)
                                    throw new Exception("Empty Data View Schema returned for DataView: " + viewName);

                                // Each view field becomes a column; its type is the FieldType text
                                // as the schema returns it.
                                foreach (var field in rawSchema)
                                {
                                    var viewProp = new MobilePropertySchema();
                                    viewProp.PropertyName = field.FieldName;
                                    // Array Contains is an exact, case-sensitive comparison of
                                    // field names against the key names.
                                    viewProp.IsPrimary = pKeys.Contains(field.FieldName);
                                    viewProp.DataType = field.FieldType;
                                    subTable.Properties.Add(viewProp);
                                }

                                mobileEntitySchema.Views.Add(subTable);
                            }
                            catch (Exception ex)
                            {
                                throw new Exception("Empty Data View Schema returned for DataView: " + viewName, ex);
                            }
                        }
                    }

                    mobileEntitySchemaList.Add(mobileEntitySchema);
                }

                // Save results back to process manager output
                Ret.Data = new Utilities.General.BaseCollection();
                Ret.Data.Add("MobileEntitySchema", mobileEntitySchemaList);

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.LastException = ex;
                Ret.Success = false;
                return false;
            }
        }

        /// <summary>
        /// Sends all push notifications gathered in DB
        /// </summary>
        /// <param name="Ret">Return process helper</param>
        /// <returns>True if it was successful</returns>
        public static bool SendAllPushMessages(ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            try
            {
                // Send message
                IPush PushService = (IPush)ServiceProvider.Provider.GetService(typeof(IPush));
                // A blank app id setting is fatal and fails the call before any message is read.
                string AppId = Config.AppSettings[Constants.AppIdHashSetting].Value;
                if (Util.IsBlank(AppId))
                {
                    throw new LocalizedException("NMConnectionOMsgAppIDEmpty_Err", LocalizedException.SeverityTypes.FatalError);
                }
                // Uses the caller's configuration connection and database type, unlike the sync
                // methods, which use Config.AppID.
                Data.DataManager dataManager = new Data.DataManager(Ret.ConfToken.ConfConnString, Ret.ConfToken.ConfDBType);
                DataTable Results = new DataTable();
                // Fetches every pending message; each row is one message copy for one device.
                dataManager.ExecuteStoredResult("syssp_pushMessage_GetDataToPush", new Utilities.General.BaseCollection(), ref Results);
                // No pending rows means nothing to do, and the call still reports success.
                if (Results.Rows.Count > 0)
                {
                    foreach (DataRow row in Results.Rows)
                    {
                        // Prepare update variables
                        Utilities.General.BaseCollection upVars = new Utilities.General.BaseCollection();

                        // These keys identify which message copy syssp_pushMessage_UpdatePush
                        // should update.
                        upVars.Add("UserName", row["UserName"]);
                        upVars.Add("messageId", row["messageId"]);
                        upVars.Add("copyNumber", row["copyNumber"]);
                        upVars.Add("appToken", row["appToken"]);
                        upVars.Add("userToken", row["userToken"]);

                        // Send message
                        try
                        {
                            string[] devicetoken = { row["deviceToken"].ToString() };
                            bool extraPayload = Convert.IsDBNull(row["ExtraPayload"]) ? false : true;
                            // Sends to a single device token. The platform, id, title, text,
                            // script and sync flag come from the row; the 60 and false arguments
                            // are the same for every message.
                            string response = PushService.sendMessage(devicetoken, row["Platform"].ToString(), row["messageId"].ToString(), row["Title"].ToString(), row["Text"].ToString(), row["JSCode"].ToString(), Util.ConvertToBoolean(row["CausesSync"]), AppId, (long)60, false);
                            // A non-blank response is stored as fcmId; a blank one is stored as
                            // DBNull.
                            if (!Util.IsBlank(response))
                            {
                                upVars.Add("fcmId", response);

                            }
                            else
                            {
                                upVars.Add("fcmId", DBNull.Value);
                            }
                            dataManager.ExecuteStored("syssp_pushMessage_UpdatePush", upVars);
                        }
                        catch (Exception ex)
                        {
                            upVars.Add("fcmId", ex.Message);
                            dataManager.ExecuteStored("syssp_pushMessage_UpdatePush", upVars);
                        }
                    }
                }
                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.LastException = ex;
                Ret.Success = false;
            }
            return Ret.Success;
        }

        /// <summary>
        /// Sends a push notification to the mobile app
        /// </summary>
        /// <param name="token">Endpoint address</param>
        /// <param name="platform">Mobile operative system: ios/android</param>
        /// <param name="id">Message identification that comes from RUP (not important to define)</param>
        /// <param name="title">Title to show in notification</param>
        /// <param name="text">Text that the user wants to show</param>
        /// <param name="jscode">Event that must be in Event Helper of the mobile app. It causes the 
        /// action that must be executed when they received the notification.</param>
        /// <param name="causesSync">True if it's necessary to sync after receive the notification.</param>
        /// <param name="Ret">Return process helper</param>
        /// <returns>True if it was successful</returns>
        public static bool SendPushMessage(string token, string platform, string id, string title, string text, object jscode, bool causesSync, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            try
            {
                // Send message
                string AppId = Config.AppSettings[Constants.AppIdHashSetting].Value;
                // Same app id and service lookup as SendAllPushMessages, but for one device given
                // by the caller, with nothing recorded in the database.
                IPush PushService = (IPush)ServiceProvider.Provider.GetService(typeof(IPush));
                if (Util.IsBlank(AppId))
                {
                    throw new LocalizedException("NMConnectionOMsgAppIDEmpty_Err", LocalizedException.SeverityTypes.FatalError);
                }
                else
                {
                    string[] devicetoken = { token };
                    // jscode is turned into text with ToString, so a null value throws and fails
                    // the call. The service response is not used.
                    string response = PushService.sendMessage(devicetoken, platform, id, title, text, jscode.ToString(), causesSync, AppId, (long)60, false);
                }
                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
            }
            return Ret.Success;
        }

        #endregion

        /// <summary>
        /// Gets a B64 image from the path defined for it
        /// </summary>
        /// <param name="Entity">Entity Object</param>
        /// <param name="Ret">Return process helper</param>
        /// <returns>True if it was successful</returns>
        public static bool GetAPPFileResource(OBRIVIA.Objects.EntityObject Entity, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            // File checks and reads run inside this impersonation, so access depends on the
            // impersonated identity.
            var impersonate = new Security.Impersonate();
            try
            {
                // The FileName property settings of oflAppConfiguration set how a file name is
                // resolved: RootPathType chooses the mapping, and RootPath is used for shared
                // files.
                Objects.Settings.ObjectProperty FileProperty = ((Dictionary<string, Objects.Settings.ObjectProperty>)Ret.ConfToken.ObjectsConfiguration["oflAppConfiguration"].Properties)["FileName"];
                string FilePath = Entity["fileName"].ToString();
                string FileB64 = string.Empty, Result = string.Empty;
                string pathType = FileProperty.RootPathType;

                // Unless the path type is "absolute", the name has to pass IsRelativeFileName.
                // Example: "img/logo.png" passes; "..\\secret.txt" and "C:\\x.png" are rejected
                // with an ArgumentException.
                if ((pathType ?? "") != "absolute" && !IsRelativeFileName(FilePath))
                    throw new ArgumentException("Invalid file name: " + FilePath);

                switch (pathType ?? "")
                {
                    case "document":
                        {
                            // Document paths are resolved through the token's document root
                            // mapping.
                            FilePath = Ret.ConfToken.MapDocumentPath(FilePath);
                            break;
                        }
                    case "file-shared":
                        {
                            // A trailing backslash is ensured, default variables in the root are
                            // expanded, then the name is appended. Example: root "D:\\Files" and
                            // "a.png" give "D:\\Files\\a.png".
                            string RootPath = FileProperty.RootPath;
                            if (!RootPath.EndsWith(@"\"))
                            {
                                RootPath += @"\";
                            }
                            FilePath = Ret.ConfToken.UserSecurity.ParseDefaultVars(RootPath) + FilePath;
                            break;
                        }
                    case "absolute":
                        {
                            // Absolute names are used as given and skip the relative-name check.
                            break;
                        }

                    default:
                        {
                            // Any other or missing path type maps the name through the token's
                            // MapPath.
                            FilePath = Ret.ConfToken.MapPath(FilePath);
                            break;
                        }
                }
                impersonate.startImpersonation(() => { 
                    string mimeType;
                    // The content type is chosen by file extension. An unknown extension leaves
                    // mimeType null, and the fallback text is used.
                    new Microsoft.AspNetCore.StaticFiles.FileExtensionContentTypeProvider().TryGetContentType(FilePath, out mimeType);
                    Result = mimeType ?? "application/octet - stream";

                    // A missing file leaves FileB64 empty; the call still succeeds and returns an
                    // empty "base64" entry.
                    if (System.IO.File.Exists(FilePath))
                    {
                        using (System.IO.FileStream fs = new System.IO.FileStream(FilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                        {
                            var br = new System.IO.BinaryReader(fs);
                            // Whole-file read, as in GetAppConfig; files longer than int.MaxValue
                            // bytes make Convert.ToInt32 throw.
                            FileB64 = Convert.ToBase64String(br.ReadBytes(Convert.ToInt32(fs.Length)));
                            fs.Close();
                        }
                    }

                    return true;
                });

                // If adding the detected type fails, the fallback type is added under the same
                // key.
                try
                {
                    Ret.Data.Add("content", Result);
                }
                catch (Exception)
                {
                    Ret.Data.Add("content", "application/octet - stream");
                }
                // The client receives the content type under "content" and the file bytes as
                // base64 under "base64".
                Ret.Data.Add("base64", FileB64);
                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.LastException = ex;
                Ret.Success = false;
            }
            return Ret.Success;
        }

        /// <summary>
        /// Saves a recognition image for its further training
        /// </summary>
        /// <param name="Entity">Entity Object</param>
        /// <param name="ObjectName">Entity name</param>
        /// <param name="ObjectId">Object identifier</param>
        /// <param name="Name">Image name</param>
        /// <param name="Base64">Image content in B64 string</param>
        /// <param name="ImageClassId">Image class, if necessary</param>
        /// <param name="Ret">Return process helper</param>
        /// <returns>True if it was successful</returns>
        public static bool SetRecognitionImage(OBRIVIA.Objects.EntityObject Entity, string ObjectName, string ObjectId, string Name, string Base64, string ImageClassId, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            try {
                // Hands everything to the image recognition manager; any exception from it becomes
                // a failed result.
                UI.ImageRecognitionManager.SetImage(ObjectName, ObjectId, Name, Base64, false, Ret.ConfToken, ImageClassId);
                Ret.Success = true;
            } catch (Exception ex) {
                Ret.LastException = ex;
                Ret.Success = false;
            }
            return Ret.Success;
        }

        /// <summary>
        /// Saves a device gps location updated
        /// </summary>
        /// <param name="Locations">Location collection</param>
        /// <param name="UserId">USer name</param>
        /// <param name="Ret">Return process helper</param>
        /// <returns>True if it was successful</returns>
        public static bool SendLocationData(object Locations, string UserId, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            try
            {
                // The connected-user list is read from the ICurrent service under
                // "connectedUsers".
                var current = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
                object connectedUsers = current.LGetValue("connectedUsers");
                // && binds tighter than ||. Locations are accepted when the connected list is
                // non-empty and contains "administrator", or when the caller's user name is
                // "application" (any casing), whatever the list holds.
                if (connectedUsers != null && ((List<string>)connectedUsers).Count > 0 && ((List<string>)connectedUsers).Contains("administrator") || Ret.ConfToken.UserSecurity.UserName.ToLower() == "application")
                {
                    // Connects with the caller's own connection entry for Config.AppID.
                    Data.DataManager DataManager = new Data.DataManager(((System.Collections.Generic.Dictionary<string, Data.UserConnection>)Ret.ConfToken.UserSecurity.ConnectionStrings)[Config.AppID]);
                    // Locations is expected to hold a JSON array of location objects; the listed
                    // fields are read by these exact names.
                    var jsonArray1 = Newtonsoft.Json.Linq.JArray.Parse(Locations.ToString());
                    var ListLocs = new List<Location>();
                    foreach (Newtonsoft.Json.Linq.JToken item in jsonArray1)
                    {
                        var loc = new Location();
                        // Replacing commas with dots turns comma-decimal text into dot-decimal
                        // text. Example: "-3,70" becomes "-3.70". The values stay strings.
                        loc.Longitude = item.SelectToken("longitude").ToString().Replace(",", ".");
                        loc.Latitude = item.SelectToken("latitude").ToString().Replace(",", ".");
                        loc.Speed = item.SelectToken("speed").ToString().Replace(",", ".");
                        // Accuracy is converted to int by the JToken conversion; a missing or
                        // non-numeric value throws and fails the whole batch.
                        loc.Accuracy = (int)item.SelectToken("accuracy");
                        loc.Altitude = item.SelectToken("altitude").ToString().Replace(",", ".");
                        // The parsed date is treated as UTC and converted to the server's local
                        // time zone.
                        loc.Date = System.TimeZoneInfo.ConvertTimeFromUtc(DateTime.Parse(item.SelectToken("Date").ToString()), System.TimeZoneInfo.Local);
                        loc.ActivityType = item.SelectToken("activityType").ToString();
                        loc.Battery = item.SelectToken("battery").ToString().Replace(",", ".");
                        // Each location is stamped with the token's UserId rather than the UserId
                        // argument.
                        loc.UserId = Ret.ConfToken.UserSecurity.UserId;
                        ListLocs.Add(loc);
                    }
                    var Values = new Utilities.General.BaseCollection();
                    // The list is converted to a DataTable and sent as the "json" parameter, so
                    // the whole batch is stored in one procedure call.
                    Values.Add("json", Utilities.SQL.SQLUtilities.ArrayToDatatable(ListLocs));
                    // Here ExecuteStored reports failure through its return value, and the stored
                    // exception is rethrown.
                    if (!DataManager.ExecuteStored("syssp_ETLFacility_LSAM", Values))
                        throw DataManager.LastException;
                    Ret.Success = true;
                }
                else
                {
                    // A refused caller gets a failed result with an exception, without anything
                    // being thrown.
                    Ret.LastException = new ArgumentException("UserNotAllowedOperation_Err");
                    Ret.Success = false;
                }
            }
            catch (Exception ex)
            {
                Ret.LastException = ex;
                Ret.Success = false;
            }
            return Ret.Success;
        }

        /// <summary>
        /// Send mobile information
        /// </summary>
        /// <param name="Entity">Entity Object</param>
        /// <param name="Ping">Ping information (MB/s)</param>
        /// <param name="Location">Location</param>
        /// <param name="Ret">Return process helper</param>
        /// <returns>True if it was successful</returns>
        public static bool SendErrorData(OBRIVIA.Objects.EntityObject Entity, string Ping, string Location, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            try
            {
                // Stores the values on the given entity and saves them; the entity's own update
                // error becomes Ret.LastException.
                Entity["Ping"] = Ping;
                Entity["Location"] = Location;
                if (!Entity.Update(true, null, null))
                {
                    Ret.LastException = Entity.LastException;
                    Ret.Success = false;
                }
                else
                {
                    Ret.Success = true;
                }
            }
            catch (Exception ex)
            {
                Ret.LastException = ex;
                Ret.Success = false;
            }
            return Ret.Success;
        }

        #region Documents

        /// <summary>
        /// Rejects a colon (drive letters and schemes), a leading "\\\\" or "//", and any path
        /// segment that trims to "..". Example: "a/../b" is false and "docs/a.pdf" is true. A
        /// single leading slash is allowed.
        /// </summary>
        private static bool IsRelativeFileName(string name)
        {
            if (name.Contains(":") || name.StartsWith(@"\\") || name.StartsWith("//"))
                return false;
            // Splits on both separators, so mixed forms such as "a\\..\\b" and "a/../b" are both
            // rejected.
            return !name.Split('\\', '/').Any(s => s.Trim() == "..");
        }

        /// <summary>
        /// Writes base64 content to a file in the given folder. It is used by SyncData's flush
        /// steps, and any exception goes back to that caller.
        /// </summary>
        private static void SaveDocumentToFile(string Path, string Content, string fileName)
        {
            var impersonate = new Security.Impersonate();
            try
            {
                // The content is decoded before impersonation starts, so invalid base64 throws a
                // FormatException before any folder is created.
                var ResultContent = Convert.FromBase64String(Content);
                impersonate.startImpersonation(() => {
                    // Creates the folder when it is missing; the path is then given a trailing
                    // backslash before the file name is appended.
                    if (!System.IO.Directory.Exists(Path))
                    {
                        System.IO.Directory.CreateDirectory(Path);
                    }
                    if (!Path.EndsWith(@"\"))
                    {
                        Path += @"\";
                    }

                    // FileMode.Create replaces an existing file with the same name.
                    var _FileStream = new System.IO.FileStream(Path + fileName, System.IO.FileMode.Create);
                    _FileStream.Write(ResultContent, 0, ResultContent.Length);
                    _FileStream.Close();
                    _FileStream.Dispose();

                    return true;
                });
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        #endregion

        #region Processor

        /// <summary>
        /// Returns one form action for the Config.JSDefaultScript field. The field is disabled when
        /// the form has no user name; otherwise it is enabled and filled only if it is empty.
        /// </summary>
        public static List<Processing.ProcessManager.FormAction> SetDefaultJSFunction(Processing.ProcessManager.FormSender aSender, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            try
            {
                var ReturnAction = new Processing.ProcessManager.FormAction();
                ReturnAction.PropertyName = Config.JSDefaultScript;
                ReturnAction.changeEnabled = true;
                // Removes every ".app" occurrence from the app name, not just a trailing one;
                // "Sales.app" becomes "Sales".
                string LocalAppName = ((Dictionary<string, object>)aSender.FormValues)[Config.ColumnAppName].ToString().Replace(".app", string.Empty);
                // With no user name the action disables the field and leaves its value unchanged.
                if (Util.IsBlank(((Dictionary<string, object>)aSender.FormValues)["UserName"]))
                {
                    ReturnAction.newEnabled = false;
                }
                else
                {
                    ReturnAction.newEnabled = true;
                    // An existing script is kept. A default is generated only when the field is
                    // blank, so a user's edits are not overwritten.
                    if (Util.IsBlank(((Dictionary<string, object>)aSender.FormValues)[Config.JSDefaultScript]))
                    {
                        ReturnAction.changeValue = true;
                        // With app "Sales" and user "user1", the script sets Sales = $.signalR on
                        // page ready and calls getMessages('Sales', 'Sales.user1','Sales.user1').
                        // On unload it calls stopListenMessages with 'Sales.user1' twice.
                        ReturnAction.newValue =
                            "$(document).ready(function() {"
                            + LocalAppName + " = $.signalR;"
                            + LocalAppName + ".getMessages('"
                            + LocalAppName + "', '"
                            + LocalAppName + "." + ((Dictionary<string, object>)aSender.FormValues)["UserName"]?.ToString() + "','"
                            + LocalAppName + "." + ((Dictionary<string, object>)aSender.FormValues)["UserName"]?.ToString() + "');});"
                            + "$(window).on('unload', function() {$.signalR.stopListenMessages('"
                            + LocalAppName + "." + ((Dictionary<string, object>)aSender.FormValues)["UserName"]?.ToString() + "' , '"
                            + LocalAppName + "." + ((Dictionary<string, object>)aSender.FormValues)["UserName"]?.ToString() + "');"
                            + "});";
                    }
                }
                Ret.Success = true;
                return new List<Processing.ProcessManager.FormAction> { ReturnAction };
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                // Failure returns null rather than an empty list; callers have to check
                // Ret.Success or null.
                return null;
            }
        }

        #endregion

        #region Ahoraindd

        /// <summary>
        /// Loads the ChatGPT-AI-Assistant Config
        /// </summary>
        /// <param name="SettingId">Assistant setting identifier</param>
        /// <param name="Ret">Return process helper</param>
        /// <param name="Defaults">Default values as a key/value string</param>
        /// <returns>True if it was successful</returns>

        public static bool sysOfflineGetChatGPTSetting(string SettingId, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret, string Defaults =null)
        {
            try
            {
                OBRIVIA.Utilities.General.KeyValuePairs[] Params = null;

                // Defaults is optional. When it is given, its key/value text is converted to pairs
                // for the settings loader; otherwise null is passed.
                if (!Utilities.General.Util.IsBlank(Defaults))
                {
                    Params = Utilities.General.Util.StringObjectToKeyValuePairs(Defaults);
                }
                // The loaded settings are returned under "Config".
                Ret.Data.Add("Config", Obrivia.AhoraMindProvider.LoadAssistantSettings(SettingId, null, Params));
                Ret.Success = true;
            }
            catch (Exception e)
            {
                Ret.Success = false;
                Ret.LastException = e;
            }



            return Ret.Success;
        }

        /// <summary>
        /// Chat holds a JSON-serialized assistant definition. The reply from the AI helper is
        /// returned under "Response".
        /// </summary>
        public static bool sysOfflineRequestChatGPT(System.Object Chat, string Messages, string ConversationId, string ConversationType, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            try
            {
                // Chat.ToString() is deserialized; a null Chat or invalid JSON throws and fails
                // the call.
                var assistant = Newtonsoft.Json.JsonConvert.DeserializeObject<AhoraMind.Assistant.ChatGPTAssistant>(Chat.ToString());
                Ret.Data.Add("Response", AI.RequestChatGPT(assistant, Messages, ConversationId, ConversationType, true));

                Ret.Success = true;
            }
            catch (Exception e)
            {
                Ret.Success = false;
                Ret.LastException = e;
            }

            return Ret.Success;

        }


        #endregion

        #region Classes

        /// <summary>
        /// One device location. SendLocationData fills it and passes the list to
        /// SQLUtilities.ArrayToDatatable. The numeric values stay dot-decimal strings, except
        /// Accuracy.
        /// </summary>
        [Serializable]
        public class Location
        {
            /// <summary>
            /// Server local time, converted from the UTC value the device sent.
            /// </summary>
            public DateTime Date { get; set; }
            public string Latitude { get; set; }
            public string Longitude { get; set; }
            public string Altitude { get; set; }
            public int Accuracy { get; set; }
            public string Speed { get; set; }
            public string ActivityType { get; set; }
            public string Battery { get; set; }
            public string UserId { get; set; }
        }

        /// <summary>
        /// One object in the mobile schema: its main table plus the configured data views that
        /// matched in GetAPPDataSchema.
        /// </summary>
        [Serializable]
        public class MobileObjectSchema
        {
            public string ObjectName;
            public MobileTableSchema Table;
            public List<MobileTableSchema> Views;
        }

        /// <summary>
        /// A table or view: its name and its columns.
        /// </summary>
        public class MobileTableSchema
        {
            public string TableName;
            public List<MobilePropertySchema> Properties;
        }

        /// <summary>
        /// DataType is text: the configured data type's name for tables, the schema's FieldType for
        /// views.
        /// </summary>
        public class MobilePropertySchema
        {
            public string PropertyName;
            public string DataType;
            public bool IsPrimary;
        }

        /// <summary>
        /// The JSON shape of an entry in the "oflDocuments" list of ReceivedDocs. SyncData reads
        /// DocGuid, ObjectName, ObjectId, Name, B64, CategoryId, _isInserted and _isDeleted.
        /// </summary>
        [Serializable]
        public class MobileDocument
        {
            public string DocGuid { get; set; }
            public string ObjectName { get; set; }
            public string ObjectId { get; set; }
            public string ObjectGUID { get; set; }
            public string Name { get; set; }
            public string Description { get; set; }
            public string CategoryId { get; set; }
            public string CreationDate { get; set; }
            public string URL { get; set; }
            public string B64 { get; set; }
            /// <summary>
            /// Flags are strings, not booleans; SyncData treats any casing of "true" as set.
            /// </summary>
            public string _isInserted { get; set; }
            public string _isUpdated { get; set; }
            public string _isDeleted { get; set; }
            public string _syncDate { get; set; }
            /// <summary>
            /// Typed as int, so a value that cannot convert to an integer makes deserialization of
            /// the whole list fail.
            /// </summary>
            public int _readyToSend { get; set; }
            public string _lastSendError { get; set; }
            public string _insertDate { get; set; }
            public string _updatedDate { get; set; }
            public string _deletedDate { get; set; }
            public string _rowguid { get; set; }
        }

        /// <summary>
        /// The JSON shape of an entry in the "oflImages" list of ReceivedImages. SyncData reads
        /// ImageId, ObjectName, ObjectId, Name, B64, ImageClassId, CreationDate, Descrip and the
        /// insert/delete flags.
        /// </summary>
        public class MobileImage
        {
            public string ImageId { get; set; }
            public string ObjectName { get; set; }
            public string ObjectId { get; set; }
            public string ObjectGUID { get; set; }
            public string Name { get; set; }
            public string Descrip { get; set; }
            public string ImageClassId { get; set; }
            public string MainImage { get; set; }
            public string OrderNumber { get; set; }
            public string CreationDate { get; set; }
            public string URL { get; set; }
            public string B64 { get; set; }
            /// <summary>
            /// String flags, tested in the same way as on MobileDocument.
            /// </summary>
            public string _isInserted { get; set; }
            public string _isUpdated { get; set; }
            public string _isDeleted { get; set; }
            public string _syncDate { get; set; }
            public int _readyToSend { get; set; }
            public string _lastSendError { get; set; }
            public string _insertDate { get; set; }
            public string _updatedDate { get; set; }
            public string _deletedDate { get; set; }
            public string _rowguid { get; set; }
        }

        #endregion
    }
}
