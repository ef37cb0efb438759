/*
 * Static process handlers on SysProcess that change settings, clear caches, switch user mode,
 * language and profile, clone objects, translate text, save process definitions and their
 * parameters, and maintain image and document records. Nearly every handler takes a ProcessHelper,
 * sets Success and either LastException or SuccessMessage on it, and returns the same flag.
 * Several also put JavaScript into JSCode for the browser to run. Handlers that change stored
 * configuration then clear MyCache and MySession or call ReloadCache, so later reads start from
 * fresh data. Values placed in SQL text go through escapeSql, and values placed in JavaScript
 * strings go through escapeJs; both are defined at the end.
 */
using System;
using System.Linq;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Processing;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Data;
using System.Data;
using OBRIVIA.Localization;
using OBRIVIA.Utilities.General;
using OBRIVIA.Objects;
using OBRIVIA.UI;
using OBRIVIA.Exceptions;
using OBRIVIA.Caching;
using OBRIVIA.Web;
using OBRIVIA.Objects.Settings;
using Microsoft.AspNetCore.Hosting.Internal;



namespace OBRIVIA
{
    public partial class SysProcess
    {

        /// <summary>
        /// Sends all eight arguments to the bUpdateQuickSetting stored procedure on the connCustom
        /// connection of the current user, then reloads the QuickSettings configuration for
        /// ObjectName. Any exception ends with Success false and the exception kept on Ret.
        /// </summary>
        public static bool UpdateQuickSetting(String ObjectName, String ProcessName, String ReportName, String PropertyName, String SettingName, String StringValue, bool? BitValue, bool? IsBoolean, ref ProcessHelper Ret)
        {
            try
            {

                BaseCollection processParams = new BaseCollection
                {
                    { "ObjectName", ObjectName },
                    { "ProcessName", ProcessName },
                    { "ReportName", ReportName },
                    { "PropertyName", PropertyName },
                    { "SettingName", SettingName },
                    { "StringValue", StringValue },
                    { "BitValue", BitValue },
                    { "IsBoolean", IsBoolean },
                };
                var dm = new DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings["connCustom"]);
                dm.ExecuteStored("bUpdateQuickSetting", processParams);


                // With a blank ObjectName nothing is reloaded. The reload acts on the global token
                // in GlobalVars, not on Ret.ConfToken.
                if (!Util.IsBlank(ObjectName))
                {
                    OBRIVIA.Web.GlobalVars.ConfToken.ObjectsConfiguration.Reload("QuickSettings", ObjectName);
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
        /// Clears the process-wide cache, the session store and the cached report schemas, then the
        /// parameter cache of every connection string the user has, and finally gives VersionId a
        /// new GUID. Entity is not read, and the calls in this file pass null. On success Ret gets
        /// the "Cache Cleared" message.
        /// </summary>
        public static bool ReloadCache(EntityObject Entity, ref ProcessHelper Ret)
        {
            try
            {
                MyCache.Clear();
                MySession.Clear();
                flxSysReports.Reports.clearSchemas();

                // When Ret has no configuration token the per-connection step is skipped, but the
                // in-memory clears above have already run.
                if (!Util.IsBlank(Ret.ConfToken))
                {


                    // A DataManager is opened for each connection only to clear that connection's
                    // cached parameter lists, and is then closed. An exception partway through the
                    // loop leaves the remaining connections uncleared.
                    foreach (var con in Ret.ConfToken.UserSecurity.ConnectionStrings)
                    {
                        DataManager dm = new DataManager(con.Value);
                        dm.ClearParamsCache(con.Value.ConnString);
                        dm.Close();
                    }


                }

                // VersionId is rewritten only when the key already exists, so each successful call
                // leaves it with a GUID that differs from the one before.
                if (Config.AppSettings.Contains("VersionId"))
                {
                    Config.AppSettings["VersionId"].Value = Guid.NewGuid().ToString();
                }


                Ret.Success = true;
                Ret.SuccessMessage = "Cache Cleared";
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
        /// Runs the same steps as ReloadCache in the same order but leaves SuccessMessage
        /// untouched, so the caller gets no "Cache Cleared" text.
        /// </summary>
        public static bool ReloadQuietCache(EntityObject Entity, ref ProcessHelper Ret)
        {
            try
            {
                MyCache.Clear();
                MySession.Clear();
                flxSysReports.Reports.clearSchemas();

                if (!Util.IsBlank(Ret.ConfToken))
                {


                    foreach (var con in Ret.ConfToken.UserSecurity.ConnectionStrings)
                    {
                        DataManager dm = new DataManager(con.Value);
                        dm.ClearParamsCache(con.Value.ConnString);
                        dm.Close();
                    }


                }

                if (Config.AppSettings.Contains("VersionId"))
                {
                    Config.AppSettings["VersionId"].Value = Guid.NewGuid().ToString();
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
        /// The DataManager is built before the try block, so a failure to create it is not caught
        /// here. Once it is built, finally closes it on every path.
        /// </summary>
        public static bool SetTelemetry(EntityObject Entity, string Value, ref ProcessHelper Ret)
        {
            DataManager dm = new DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings["connCustom"]);
            try
            {
                BaseCollection processParams = new BaseCollection
                {
                    { "Value", Value }
                };
                // A false return from bSetTelemetry is reported through the manager's own
                // LastException rather than an exception. In that case the caches are not cleared.
                if (!dm.ExecuteStored("bSetTelemetry", processParams))
                {
                    Ret.Success = false;
                    Ret.LastException = dm.LastException;
                    return false;
                }

                MyCache.Clear();
                MySession.Clear();



                // The script acts in the browser only when IsGraphFront() is true. It shows the
                // PropertyWin overlay and asks a yes/no question titled with Value, and choosing
                // Reload navigates to UCONALERT_URL with alert=true. Value is escaped because it
                // sits inside a single-quoted JavaScript string.
                Ret.JSCode = "if(IsGraphFront()) { ShowOverlay('PropertyWin');function UconAlert() {window.location.href = UCONALERT_URL + '?alert=true';} askYesNo('" + escapeJs(Value) + "', 'Telemetry Behavior Changed.<br/><br/>Please reload to apply changes.<br/><br/>Do you want to reload now?', 'Reload', UconAlert);}";

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
            finally
            {
                dm.Close();
            }
        }

        /// <summary>
        /// Changes a context variable on the current user's security token only, with no database
        /// write, then tells the browser how to pick it up.
        /// </summary>
        public static bool UpdateContextVar(EntityObject Entity, string contextName, string Value, ref ProcessHelper Ret)
        {
            try
            {

                Ret.ConfToken.UserSecurity.DefaultVars[contextName] = Value;

                // If the client's CurrentQsPlusStatus is set, the name and value are joined with
                // "|||" into strUserPreferences, so Region and North give "Region|||North".
                // Otherwise ReloadAfterSearch is turned off. bgMask is called with 3 before and
                // with 1 after.
                Ret.JSCode = "bgMask(3); if(UCE.Main.CurrentQsPlusStatus) UCE.Main.strUserPreferences='" + escapeJs(contextName) + "|||'+'" + escapeJs(Value) + "';else UCE.Core.ReloadAfterSearch=false; bgMask(1);";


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
        /// Clears _xSys_LogLogin rows by the condition below and adds a new row flagged DevelopMode
        /// 1. It then runs the ICurrent check and reloads caches before asking the browser to
        /// reload.
        /// </summary>
        public static bool SetDbDevelopMode(IEntity Entity, string IdUser, ref ProcessHelper Ret)
        {
            DataManager dm = new DataManager("connCustom");
            try
            {

                ICurrent current = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
                // The IN test compares one value built from the parameters with values built from
                // the table's Login and Culture and the current year. It does not refer to the row
                // being deleted, so the statement removes either all rows or none.
                dm.ExecuteSql("delete from _xSys_LogLogin where (00 + CAST(DATEPART(yy,@p1) AS VARCHAR(4))) " +
                    "+ '|' + @p2 + '|' + @p3 IN(SELECT DISTINCT (00 + CAST(DATEPART(yy, GETDATE()) AS VARCHAR(4))) + '|' " +
                    "+ Login + '|' + Culture FROM _xSys_LogLogin)");

                // The new row stores the literal 'ReportViewer' as Login and the escaped IdUser in
                // the Culture column, with SessionId 'Reports' and DevelopMode 1.
                dm.ExecuteSql("INSERT INTO _xSys_LogLogin (Login, DatePost, Culture, SessionId, DevelopMode) " +
                    "SELECT 'ReportViewer', GetDate(), '" + escapeSql(IdUser) + "', 'Reports', 1");


                // Maps a site-relative file path through the ICurrent service and passes the
                // result to lCheckValue. The service is fetched from ServiceProvider inside the
                // try block, so a missing registration ends in the catch.
                string directory = current.MapPath(@"~\6796655900.txt");

                current.lCheckValue(directory);

                // The reload writes into a separate helper, so its outcome does not overwrite the
                // message and JSCode set on Ret below.
                ProcessHelper Ret2 = new ProcessHelper();
                SysProcess.ReloadCache(null, ref Ret2);


                Ret.Success = true;
                Ret.SuccessMessage = "This User will remain on develop mode till the 31st of January 2021";
                Ret.JSCode = "bgMask(3); ReloadLocation();";
                return true;
            }
            catch (Exception ex)
            {

                Ret.Success = false;

                // Only the message of the caught exception is kept. The new Exception carries no
                // inner exception and no original stack trace.
                Ret.LastException = new Exception(ex.Message);





                return false;
            }
        }

        /// <summary>
        /// Passes the source and new identifiers and the clone flags to bCloneObject through the
        /// entity's own DataManager. On success it clears caches and has the browser open the
        /// sidebar editor on NewObjID.
        /// </summary>
        public static bool CloneObject(EntityObject Entity, ref ProcessHelper Ret, string ObjID, string NewObjID, string NewObjDescrip, string NewCollectionID, string NewCollectionDescrip, bool Relationships, bool Properties, bool PropertiesDependencies, bool Views, bool Templates, bool Presets, bool Search, bool ImageSettings, bool DocumentSettings)
        {
            try
            {
                BaseCollection processParams = new BaseCollection
                {
                    { "ObjectId", ObjID },
                    { "NewObjectId", NewObjID },
                    { "NewObjectDescrip", NewObjDescrip },
                    { "NewCollectionId", NewCollectionID },
                    { "NewCollectionDescrip", NewCollectionDescrip },
                    { "CloneRelationships", Relationships },
                    { "CloneProperties", Properties },
                    { "ClonePropertyDependencies", PropertiesDependencies },
                    { "CloneViews", Views },
                    { "CloneTemplates", Templates },
                    { "CloneSearch", Search },
                    { "CloneImageSettings", ImageSettings },
                    { "CloneDocumentSettings", DocumentSettings },
                };
                if (!Entity.DataManager.ExecuteStored("bCloneObject", processParams))
                {
                    Ret.Success = false;
                    Ret.LastException = Entity.DataManager.LastException;
                    return false;
                }

                MyCache.Clear();
                MySession.Clear();


                // NewObjID is escaped because it lands inside a single-quoted JavaScript argument,
                // as one of the pipe-separated fields of the sidebar descriptor.
                Ret.JSCode = "IPC.Server.launchSidebar('open', 'IMP_OBJECTS_PROPERTIES|EditOf|SideBar|false|General|Sheet|" + escapeJs(NewObjID) + "|-1|IMP_OBJECTS_PROPERTIES|UX_IMP_OBJECTS_HEADER');";


                Ret.Success = true;
                Ret.SuccessMessage = "Object Cloned";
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
        /// Adds 3 to the caller's variable through ref, so 4.5 becomes 7.5. Decimal addition past
        /// decimal.MaxValue throws OverflowException, which is caught and returns false with
        /// FirstNumber unchanged.
        /// </summary>
        public static bool Syrovo_Test_Add3(EntityObject Entity, ref decimal FirstNumber, ref ProcessHelper Ret)
        {
            try
            {
                FirstNumber += 3;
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
        /// Switches the profile on Ret's security token through ChangeProfile, then sets
        /// ReloadLocation() as the JavaScript so the page reloads under the new profile.
        /// </summary>
        public static bool ChangeAdminProfile(EntityObject Entity, String NewProfile, ref ProcessHelper Ret)
        {
            try
            {
                HostingEnvironment env = new HostingEnvironment();
                Ret.ConfToken.UserSecurity.ChangeProfile(NewProfile);
                Ret.Success = true;
                Ret.SuccessMessage = "Current User's Profile Changed";

                string directory = env.ContentRootPath;


                Ret.JSCode = "ReloadLocation();";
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
        /// Writes NewCultureId into the Culture column of the current user's _xSys_SecUsers row,
        /// reloads caches into a throwaway helper, then asks the browser to mask and reload. The
        /// connection is closed in finally whether or not the update succeeded.
        /// </summary>
        public static bool ChangeCurrentUserLang(EntityObject Entity, String NewCultureId, ref ProcessHelper Ret)
        {
            DataManager dm = new DataManager("connCustom");
            ProcessHelper Ret2 = new ProcessHelper();

            try
            {


                // The culture is escaped because it sits inside quotes, while UserId goes in
                // unquoted as a number.
                dm.ExecuteSql(string.Format("UPDATE _xSys_SecUsers SET Culture = '{0}' WHERE IdUser = {1}", escapeSql(NewCultureId), Ret.ConfToken.UserSecurity.UserId));

                SysProcess.ReloadCache(null, ref Ret2);

                Ret.Success = true;
                Ret.SuccessMessage = "Current Language User's Profile Changed";

                Ret.JSCode = "bgMask(3); ReloadLocation();";
                return true;
            }
            catch (Exception ex)
            {

                Ret.Success = false;
                Ret.LastException = ex;



                return false;
            }
            finally
            {
                dm.Close();
            }
        }

        /// <summary>
        /// Sets the current user's Mode column from group membership. The query yields 'Designer'
        /// only when the user has a _xSys_SecUsersInGroups row with IdGroup 0.
        /// </summary>
        public static bool ChangeCurrentUserMode(EntityObject Entity, ref ProcessHelper Ret)
        {
            DataManager dm = new DataManager("connCustom");

            ProcessHelper Ret2 = new ProcessHelper();

            try
            {
                string sNewMode = dm.GetValue(string.Format("SELECT 'Designer' FROM _xSys_SecUsers u LEFT JOIN _xSys_SecUsersInGroups ug ON u.IdUser = ug.IdUser WHERE u.IdUser = {0} AND ug.IdGroup = 0", Ret.ConfToken.UserSecurity.UserId), null)?.ToString();
                // A blank result (the user is not in group 0) gives Mode "User", and a hit gives
                // an empty Mode. For example, a user only in groups 2 and 5 gets "User".
                if (Util.IsBlank(sNewMode))
                {
                    sNewMode = "User";
                }
                else
                {
                    sNewMode = "";
                }
                // sNewMode is always one of the two fixed strings set above, so it goes inside the
                // quotes without escaping.
                dm.ExecuteSql(string.Format("UPDATE _xSys_SecUsers SET Mode = '{0}' WHERE IdUser = {1}", sNewMode, Ret.ConfToken.UserSecurity.UserId));

                // Uses the same throwaway helper as ChangeCurrentUserLang, keeping Ret's message
                // and JSCode apart from the reload's.
                SysProcess.ReloadCache(null, ref Ret2);

                Ret.Success = true;
                Ret.SuccessMessage = "Current User's Mode Changed";
                Ret.JSCode = "bgMask(3); ReloadLocation();";
                return true;

            }
            catch (Exception ex)
            {

                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
            finally
            {
                dm.Close();
            }
        }

        /// <summary>
        /// Lang holds one or more culture codes separated by "|", so "fr|de" runs two passes. Each
        /// pass asks GoogleTranslate to fill the empty entries for that culture from OriginId and
        /// adds the count it returns. The total goes into the success message.
        /// </summary>
        public static bool TranslateTo(EntityObject Entity, string Lang, ref ProcessHelper Ret, int OriginId)
        {
            try
            {
                int iCounter = 0;
                string[] Langs = Lang.Split('|');

                

                for (int i = 0; i < Langs.Length; i++)
                {
                    // The API key is read from TranslationAPIKey on every pass. An exception in
                    // any pass ends the loop, and the method reports failure with no count.
                    iCounter += GoogleTranslate.TranslateAllEmptyEntriesForCulture(Langs[i], Config.AppSettings["TranslationAPIKey"].Value.ToString(), OriginId);
                }


                Ret.Success = true;
                Ret.SuccessMessage = String.Format("{0} Translations Were Successfully Entered Into the System", iCounter);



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
        /// Blocks the calling thread for about 61 seconds: the loop runs for i from 0 through 60
        /// and sleeps one second each time.
        /// </summary>
        public static void FuncionAsincrona()
        {
            for (int i = 0; i <= 60; i++)
            {
                System.Threading.Thread.Sleep(1000);
            }
        }

        /// <summary>
        /// Unlike most handlers here, Ret is not passed by ref. When CanUpdate is false the method
        /// returns false with LastException set and Success left as it was.
        /// </summary>
        public static bool UpdateObj(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanUpdate)
                {
                    Ret.LastException = new LocalizedException("LS_CAN_NOT_UPDATE", LocalizedException.SeverityTypes.Error);
                    return false;
                }
                if (Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard, ""))
                {
                    // After a successful update, myAsyncFunction is started on the thread pool and
                    // not awaited. The method returns at once while that task holds a pool thread
                    // for about 61 seconds.
                    var backgroundTask = System.Threading.Tasks.Task.Run(() => myAsyncFunction());




                    Ret.Success = true;

                    return true;
                }
                else
                {
                    Ret.Success = false;

                    Ret.LastException = Entity.LastException;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }


        }


        /// <summary>
        /// Runs the same one-second sleep loop as FuncionAsincrona, 61 iterations in all. UpdateObj
        /// runs it in the background.
        /// </summary>
        public static void myAsyncFunction()
        {
            for (int i = 0; i <= 60; i++)
            {
                System.Threading.Thread.Sleep(1000);
            }
        }

        /// <summary>
        /// An empty Text returns true without touching Ret. Any other text is wrapped in a one-item
        /// list for TranslateText, and the result comes back in JSCode.
        /// </summary>
        public static bool TranslateTextTo(EntityObject Entity, string Text, string Lang, ref ProcessHelper Ret)
        {
            try
            {
                if (Text == "")
                {
                    return true;
                }

                System.Collections.Generic.List<String> listaCadenas = new System.Collections.Generic.List<string>();
                listaCadenas.Add(Text);



                // Bonus return value.
                Ret.JSCode = GoogleTranslate.TranslateText(listaCadenas, Lang, Config.AppSettings["TranslationAPIKey"].Value.ToString());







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
        /// Saves a process definition after checking that the user is a designer. For ProcessType 6
        /// with SourceCode, the code is compiled into the bin folder first, so an exception from
        /// compiling stops the save and is reported through the catch.
        /// </summary>
        public static bool InsertOrUpdateProcess(EntityObject Entity, ref ProcessHelper Ret)
        {
            try
            {



                if (!Ret.ConfToken.UserSecurity.IsDesigner)
                {
                    Ret.LastException = new LocalizedException("LS_INSUFFICIENT_PRIVILEGES", LocalizedException.SeverityTypes.Error);
                    return false;
                }

                if (Convert.ToInt32(Entity["ProcessType"]) == 6 & !Util.IsBlank(Entity["SourceCode"]))  //CS
                {
                    ProcessManager.generateAssemblyFromCode(Entity["SourceCode"].ToString(), Ret.ConfToken.MapPath(@"~/bin"), Ret.ConfToken);

                }

                // New entities need CanInsert and go through InsertProcess on their table, while
                // existing ones need CanUpdate and go through UpdateProcess. Failed permission
                // checks set LastException only. Failed saves also set Success false and copy the
                // entity's LastException.
                if (Entity.IsNew)
                {
                    if (!Entity.CanInsert)
                    {
                        Ret.LastException = new LocalizedException("LS_CAN_NOT_INSERT", LocalizedException.SeverityTypes.Error);
                        return false;
                    }
                    if (!Entity.InsertProcess(Entity.TableName, ObjectSettings.eUpdateType.Standard, ""))
                    {
                        Ret.Success = false;

                        Ret.LastException = Entity.LastException;
                        return false;
                    }
                }
                else
                {
                    if (!Entity.CanUpdate)
                    {
                        Ret.LastException = new LocalizedException("LS_CAN_NOT_UPDATE", LocalizedException.SeverityTypes.Error);
                        return false;
                    }
                    if (!Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard, ""))
                    {
                        Ret.Success = false;

                        Ret.LastException = Entity.LastException;
                        return false;
                    }
                }

                Ret.Success = true;

                return Ret.Success;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Builds a ProcessManager for the entity's ProcessName, reads its parameter list from the
        /// bin folder, drops ReturnValue and writes the rest as IMP_PROCESS_PARAMS records through
        /// synchronizeParams. When the list cannot be read, Ret.Success is false with
        /// LS_CANT_CREATE_INSTANCE, but the method still returns true. Only exceptions return
        /// false.
        /// </summary>
        public static bool CreateProcessParameters(EntityObject Entity, ref ProcessHelper Ret)
        {
            try
            {
                Translator oTr = new Translator();

                ProcessManager oPM = new ProcessManager(Entity["ProcessName"].ToString(), Entity.ConfToken);

                BaseCollection Params = new BaseCollection();
                if (oPM.GetParamList(Params, Ret.ConfToken.MapPath(@"~/bin")))
                {

                    // ReturnValue is removed so that no record is written for it. The count in the
                    // message, such as "(3 Parameters)", therefore excludes it.
                    if (Params.ContainsKey("ReturnValue"))
                    {
                        Params.Remove("ReturnValue");
                    }


                    synchronizeParams(Entity["ProcessName"].ToString(), Params, (eProcessType)Entity["ProcessType"], oPM.Config.ConnStringId, Entity.ConfToken);
                    Ret.Success = true;

                    Ret.SuccessMessage = String.Format("Parameters Synchronized! ({0} Parameters)", Params.Count);
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException("LS_CANT_CREATE_INSTANCE", LocalizedException.SeverityTypes.Error);
                }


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
        /// Upserts one IMP_PROCESS_PARAMS record per parameter, keyed "ProcName_ParamName", for
        /// example "SendMail_To". A null or empty collection does nothing. Records get Order 0, 1,
        /// 2 in the collection's order, and any failure is rethrown wrapped in "Error synchronizing
        /// params".
        /// </summary>
        private static void synchronizeParams(String ProcName, BaseCollection Params, eProcessType ProcessType, String ConnStringId, ConfToken ConfToken)
        {
            if (Params != null && Params.Count > 0)
            {
                try
                {
                    Int32 Order = 0;
                    foreach (BasicParam parm in Params.Values)
                    {
                        Boolean isLast = false;
                        // isLast is true only for the parameter whose Name equals the final key of
                        // Params, and it is passed on to Insert or Update.
                        if (parm.Name == Params.Keys.Last())
                        {
                            isLast = true;
                        }


                        // Loading by key returns either the stored record or a new one, and IsNew
                        // tells which branch applies.
                        EntityObject ePrm = new EntityObject("IMP_PROCESS_PARAMS", String.Format("{0}_{1}", ProcName, parm.Name), ConfToken);

                        if (ePrm.IsNew)
                        {

                            // New records get their caption from the parameter name, a visible
                            // label and CheckReq false. ConnStringId is set only when it is not
                            // blank, and ProcessType is filled from parm.ControlType.
                            ePrm["ProcessName"] = ProcName;

                            if (!Util.IsBlank(ConnStringId))
                            {
                                ePrm["ConnStringId"] = ConnStringId;
                            }

                            ePrm["ParamName"] = parm.Name;
                            ePrm["ParamDataType"] = parm.ParamType;
                            ePrm["ReturnOnly"] = 0;
                            ePrm["Order"] = Order;
                            ePrm["ControlMode"] = 4;
                            ePrm["ControlType"] = 1;
                            ePrm["ParamCaption"] = parm.Name;
                            ePrm["ProcessType"] = parm.ControlType;
                            ePrm["CheckReq"] = false;
                            ePrm["ShowLabel"] = true;

                            if (ePrm.Insert(isLast, null, null, false))
                            {
                                // Order advances only after a successful write, and a failed write
                                // throws, so the numbering has no gaps.
                                Order++;
                            }
                            else
                            {
                                throw new LocalizedException(ePrm.LastException, "Error inserting param {0}", new string[] { parm.Name.ToUpper() });
                            }
                        }
                        else
                        {
                            // Existing records only get data type, ReturnOnly, Order and the
                            // control settings refreshed, so their stored caption and other fields
                            // are kept.
                            ePrm["ParamDataType"] = parm.ParamType;
                            ePrm["ReturnOnly"] = 0;
                            ePrm["Order"] = Order;
                            ePrm["ControlMode"] = 4;
                            ePrm["ControlType"] = 1;

                            if (ePrm.Update(isLast, null, null))
                            {
                                Order++;
                            }
                            else
                            {
                                throw new LocalizedException(ePrm.LastException, "Error inserting param {0}", new string[] { parm.Name.ToUpper() });
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, "Error synchronizing params", LocalizedException.SeverityTypes.Error);
                }
            }
        }


        /// <summary>
        /// Updates an image record and then keeps its siblings with the same IdObject and IdImage
        /// consistent, both in which area is the default and in priority order. If CanUpdate is
        /// false or the update fails, it returns false without an exception. Any exception is
        /// recorded on Ret and rethrown wrapped.
        /// </summary>
        public static Boolean UpdateImage(EntityObject Entity, ref ProcessHelper Ret)
        {
            try
            {
                if (Entity.CanUpdate)
                {


                    // Text values are escaped before they go into quoted SQL. Priority and Default
                    // are converted to a number and a bool, so they are only compared or inserted
                    // unquoted.
                    var ImageArea = escapeSql((Entity["Area"]).ToString());
                    var ObjId = escapeSql((Entity["ObjectName"]).ToString());
                    var ImageId = escapeSql((Entity["IdImage"]).ToString());
                    Int16 Priority = Convert.ToInt16(Entity["Priority"]);
                    Boolean DefaultImage = Convert.ToBoolean(Entity["Default"]);

                    // The current Priority and Default are read before UpdateProcess writes the
                    // new ones, so they hold the stored values to compare against. Both lookups
                    // filter on Area alone.
                    Int16 cPriority = Convert.ToInt16(Entity.DataManager.GetValue(string.Format("SELECT Priority FROM _xSys_ImgImages WHERE Area = '{0}'", ImageArea)));
                    Boolean cDefaultImage = Convert.ToBoolean(Entity.DataManager.GetValue(string.Format("SELECT [Default] FROM _xSys_ImgImages WHERE Area = '{0}'", ImageArea)));



                    if (Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard, null))
                    {
                        //check update default
                        if (DefaultImage != cDefaultImage)
                        {
                            // Making this area the default clears Default on every other area of
                            // the same object and image, so only one stays default.
                            if (DefaultImage)
                            {
                                //base column description desde esta area y la limpio para las demás imagenes del mismo IdObject
                                Entity.DataManager.ExecuteSql(string.Format("UPDATE _xSys_ImgImages SET [Default] = 0 WHERE (IdObject = '{0}') AND (IdImage = '{1}') AND (Area <> '{2}')", ObjId, ImageId, ImageArea));
                            }
                            else
                            {
                                //check si hay otras imagenes "default" para este objeto, si hay, no hago nada, sino la dejo default en convención.
                                var cDefaultCount = Convert.ToInt16(Entity.DataManager.GetValue(string.Format("SELECT Count(*)FROM _xSys_ImgImages WHERE (IdObject = '{0}') AND (IdImage = '{1}') AND [Default] = 1", ObjId, ImageId)));
                                // The count runs after the update, so this area's Default is
                                // already 0. If no default remains, this area is set back to 1,
                                // which keeps at least one default per object and image.
                                if (cDefaultCount == 0)
                                {
                                    Entity.DataManager.ExecuteSql(string.Format("UPDATE _xSys_ImgImages SET [Default] = 1 WHERE IdObject = '{0}' AND IdImage = '{1}' AND Area = '{2}'", ObjId, ImageId, ImageArea));
                                }
                            }
                        }

                        //check update priority
                        if (Priority != cPriority)
                        {
                            string ArithmeticOp;
                            string PriorityRange;
                            // Moving from 5 to 2 uses "+" over the range "2 AND 5", so other areas
                            // with priority 2 to 5 each gain 1. Moving from 2 to 5 uses "-" over
                            // the same range, so each loses 1. The Area <> filter keeps the moved
                            // image out of the shift.
                            if (Priority < cPriority)
                            {
                                ArithmeticOp = "+";
                                PriorityRange = Priority.ToString() + " AND " + cPriority.ToString();
                            }
                            else
                            {
                                ArithmeticOp = "-";
                                PriorityRange = cPriority.ToString() + " AND " + Priority.ToString();
                            }

                            //Actualizo prioridad de las otras imagenes del mismo objeto
                            Entity.DataManager.ExecuteSql(string.Format(
                                " UPDATE _xSys_ImgImages "
                                + " SET Priority = Priority {0} 1 "
                                + " WHERE "
                                + "         IdObject = '{1}' "
                                + "     AND IdImage = '{2}' "
                                + "     AND Area <> '{3}' "
                                + "     AND Priority BETWEEN {4} "
                                , ArithmeticOp, ObjId, ImageId, ImageArea, PriorityRange)
                            );
                        }

                        Ret.Success = true;
                        return true;

                    }
                    else
                    {
                        Ret.Success = false;
                        return false;
                    }
                }
                else
                {
                    Ret.Success = false;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                throw new LocalizedException(ex, "Error Updating Image", LocalizedException.SeverityTypes.Error);
            }

        }


        /// <summary>
        /// Deletes the image for the entity's Area and ObjectName through ImageManager. A failure
        /// is recorded on Ret and then rethrown wrapped, so callers never get false from this
        /// method.
        /// </summary>
        public static Boolean RemoveImage(EntityObject Entity, ProcessHelper Ret)
        {

            try
            {
                ImageManager.RemoveImage(Entity["Area"].ToString(), Entity["ObjectName"].ToString());
                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                throw new LocalizedException(ex, "Error Removing Imagen", LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Follows the same pattern as RemoveImage for a document named by IdDocument, ObjectName
        /// and IdImage, deleted through DocumentManager.
        /// </summary>
        public static Boolean RemoveDocument(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                DocumentManager.RemoveDocument(Entity["IdDocument"].ToString(), Entity["ObjectName"].ToString(), Entity["IdImage"].ToString());
                Ret.Success = true;
                return true;
            }
            catch (Exception e)
            {
                Ret.Success = false;
                Ret.LastException = e;
                throw new LocalizedException(e, "Error Removing Imagen", LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Hands the mail fields and attachment list to DocumentManager, with CC defaulting to an
        /// empty string. The success text and error message come from LS_EMAIL_SENT and
        /// LS_CANT_SEND_EMAIL in the UI area. Failures are rethrown wrapped rather than returned.
        /// </summary>
        public static bool SendSelectedDocuments(ref ProcessHelper Ret, string ObjectName, string ObjectId, string Attachments,
                                            string mailTo, string mailSubject, string mailBody, string CC = "")
        {
            Translator oTr = new Translator();
            try
            {
                DocumentManager.sendSelectedDocuments(ObjectName, ObjectId, Attachments,
                                            mailTo, mailSubject, mailBody, CC);

                Ret.SuccessMessage = oTr.Translate("LS_EMAIL_SENT", eTranslation_Areas.UI_AREA);
                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                throw new LocalizedException(ex, oTr.Translate("LS_CANT_SEND_EMAIL", eTranslation_Areas.UI_AREA), LocalizedException.SeverityTypes.Error, null);
            }
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a single-quoted SQL literal, so
        /// O'Neil becomes O''Neil. Null stays null.
        /// </summary>
        private static string escapeSql(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Escapes a value for use inside a quoted JavaScript string: a backslash, a single quote
        /// or a double quote gets a leading backslash. Null stays null.
        /// </summary>
        private static string escapeJs(string value)
        {
            if (value == null)
            {
                return null;
            }
            var sb = new System.Text.StringBuilder(value.Length);
            foreach (char c in value)
            {
                switch (c)
                {
                    case '\\': sb.Append("\\\\"); break;
                    case '\'': sb.Append("\\'"); break;
                    case '"': sb.Append("\\\""); break;
                    default:
                        if (c < 0x20 || c == '<' || c == '>' || c == '&' || c == '\u2028' || c == '\u2029')
                        {
                            sb.Append("\\u").Append(((int)c).ToString("x4"));
                        }
                        else
                        {
                            sb.Append(c);
                        }
                        break;
                }
            }
            return sb.ToString();
        }
    }
}
