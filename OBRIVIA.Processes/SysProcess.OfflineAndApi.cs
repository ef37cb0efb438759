/*
 * Server-side process actions for offline setup, Web API switching, a SignalR test push and Power
 * BI embedding. Each public method writes its outcome into the ref ProcessHelper (Success,
 * LastException, Data, JSCode or messages) and returns the same flag; most of them catch
 * exceptions and report them through Ret instead of throwing. OfflineCloneObject runs the
 * OfflineClone stored procedure. WebApiIsEnabled reads the APP_WEB_API_ENABLED parameter and
 * probes a Ping route, while EnableWebApi writes that parameter and can cycle web.config.
 * EnableOfflineRequirements inserts a fixed set of parameter and lookup rows, and
 * GetPowerBISettings reads report settings through the private GetSettings before asking
 * EmbedService for an embed token.
 */
using OBRIVIA.Caching;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.PowerBI.Services;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;
using System;
using System.Collections.Generic;
using System.Data;
using System.Net;
using System.IO;
using static OBRIVIA.Exceptions.LocalizedException;

namespace OBRIVIA
{
    /// <summary>
    /// Defines the <see cref="SysProcess" />
    /// </summary>
    public partial class SysProcess
    {
        /// <summary>
        /// OfflineCloneObject
        /// </summary>
        /// <param name="Entity">The Entity<see cref="EntityObject"/></param>
        /// <param name="AppName">The AppName<see cref="string"/></param>
        /// <param name="ObjectName">The ObjectName<see cref="string"/></param>
        /// <param name="Properties">The Properties<see cref="string"/></param>
        /// <param name="NewObjectName">The NewObjectName<see cref="string"/></param>
        /// <param name="NewCollectionName">The NewCollectionName<see cref="string"/></param>
        /// <param name="Ret">The Ret<see cref="ProcessHelper"/></param>
        /// <returns>The <see cref="bool"/></returns>
        public static bool OfflineCloneObject(EntityObject Entity, string AppName, string ObjectName, string Properties, string NewObjectName, string NewCollectionName, ref ProcessHelper Ret)
        {
            // Created before the try so the finally can close it on every path, including the
            // return inside the try and the catch.
            DataManager aDM = new DataManager();

            try
            {
                // The five string arguments are handed to ExecuteStoredResult together with the
                // OfflineClone procedure name.
                BaseCollection aProc = new BaseCollection
                {
                    { "AppName", AppName },
                    { "ObjectName", ObjectName },
                    { "Properties", Properties },
                    { "NewObjectName", NewObjectName },
                    { "NewCollectionName", NewCollectionName }
                };

                DataSet aResult = new DataSet();
                // ExecuteStoredResult reports success through its return value and fills aResult
                // by ref; when it returns false, the else branch builds the error.
                if (aDM.ExecuteStoredResult("OfflineClone", aProc, ref aResult))
                {
                    if (aResult.Tables.Count > 0)
                    {
                        // Every table with rows is checked, but only its first row. Within a table
                        // JSCode wins over JS, and a later table with a non-blank value overwrites
                        // one found earlier. For example, a table giving JSCode 'a' followed by
                        // one giving JS 'b' leaves Ret.JSCode = 'b'. If no table has either value,
                        // JSCode keeps whatever it held before.
                        foreach (DataTable aTable in aResult.Tables)
                        {
                            if (aTable.Rows.Count > 0)
                            {
                                if (aTable.Columns.Contains("JSCode") && !Util.IsBlank(aTable.Rows[0]["JSCode"]))
                                {
                                    Ret.JSCode = aTable.Rows[0]["JSCode"].ToString();
                                }
                                else if (aTable.Columns.Contains("JS") && !Util.IsBlank(aTable.Rows[0]["JS"]))
                                {
                                    Ret.JSCode = aTable.Rows[0]["JS"].ToString();
                                }
                            }
                        }
                    }

                    // Both caches are cleared only when the procedure succeeded; on failure they
                    // are left untouched.
                    MyCache.Clear();
                    MySession.Clear();

                    Ret.Success = true;
                }
                else
                {
                    // When DataManager recorded no exception, a generic ErrOfflineClone error is
                    // created so this failure path always sets LastException.
                    if (Util.IsBlank(aDM.LastException))
                    {
                        Ret.Success = false;
                        Ret.LastException = new LocalizedException("ErrOfflineClone", SeverityTypes.Error);
                    }
                    else
                    {
                        Ret.Success = false;
                        Ret.LastException = aDM.LastException;
                    }
                }
                // Returns the flag just set, so the return value matches Ret.Success on both
                // branches.
                return Ret.Success;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
            finally
            {
                // Runs after the return statements too, so the DataManager is closed whether the
                // call succeeded, failed or threw.
                aDM.Close();
            }
        }


        /// <summary>
        /// Sends a Push/Notify event carrying FullMessage 'Test' and master identity 'TestMaster'
        /// through the SignalR provider. A blank Username broadcasts to every user; otherwise its
        /// ToString is used as the target user. There is no try/catch, so an exception from
        /// resolving or using the provider reaches the caller instead of Ret. Success is set only
        /// after the event is fired.
        /// </summary>
        public static bool TestSignalRProcess(EntityObject Entity, object Username, ref ProcessHelper Ret)
        {
            EventHelper aEvent = new EventHelper(eEventClass.Push, eEventType.Notify);
            // Resolved from the global ServiceProvider on each call and cast to ISignalRProvider.
            ISignalRProvider aWebSocket = (ISignalRProvider)ServiceProvider.Provider.GetService(typeof(ISignalRProvider));

            aEvent.sender = new Dictionary<string, object>() { { "FullMessage", "Test" } };
            aEvent.masterIdentity = "TestMaster";

            if (Util.IsBlank(Username))
            {
                aWebSocket.FireGenericAllUserEvent(aEvent);
            }
            else
            {
                aWebSocket.FireGenericUserEvent(aEvent, Username.ToString());
            }

            Ret.Success = true;
            return true;
        }

        /// <summary>
        /// WebApiIsEnabled
        /// </summary>
        /// <param name="Entity">The Entity<see cref="EntityObject"/></param>
        /// <param name="Ret">The Ret<see cref="ProcessHelper"/></param>
        /// <returns>The <see cref="bool"/></returns>
        public static bool WebApiIsEnabled(EntityObject Entity, ref ProcessHelper Ret)
        {
            // The stored Value of APP_WEB_API_ENABLED is read first. When it converts to false no
            // HTTP probe is made and Enable is false; when it is true, the Ping request decides
            // the result.
            if (Util.ConvertToBoolean(new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_WEB_API_ENABLED", Ret.ConfToken)["Value"]))
            {
                try
                {
                    // Pings the API endpoint. A successful response means the API is enabled.
                    WebRequest.Create(new Uri(Ret.ConfToken.ResolveUrlFullPath(@"~/WebApiObj/Ping"))).GetResponse();
                    // A response that does not throw means the route answered, so Enable is true.
                    Ret.Data = new BaseCollection() { { "Enable", true } };
                }
                catch (WebException ex)
                {
                    // Only a 404 means the API route is absent. Any other HTTP error still means
                    // the route answered, so the API counts as enabled. An exception without a
                    // response, such as a failed connection, counts as not enabled.
                    if (ex.Response != null && ((HttpWebResponse)ex.Response).StatusCode != HttpStatusCode.NotFound)
                    {
                        Ret.Data = new BaseCollection() { { "Enable", true } };
                    }
                    else
                    {
                        Ret.Data = new BaseCollection() { { "Enable", false } };
                    }
                }
            }
            else
            {
                // With the setting off, Enable is false and no request is sent.
                Ret.Data = new BaseCollection() { { "Enable", false } };
            }

            // Success is true on every path that reaches here. The answer lives only in
            // Ret.Data["Enable"], so callers must read that key rather than the return value.
            Ret.Success = true;
            return true;
        }

        /// <summary>
        /// EnableWebApi
        /// </summary>
        /// <param name="Entity">The Entity<see cref="EntityObject"/></param>
        /// <param name="Enable">The Enable<see cref="bool"/></param>
        /// <param name="RefreshApplication">The RefreshApplication<see cref="bool"/></param>
        /// <param name="Ret">The Ret<see cref="ProcessHelper"/></param>
        /// <returns>The <see cref="bool"/></returns>
        public static bool EnableWebApi(EntityObject Entity, bool Enable, bool RefreshApplication, ref ProcessHelper Ret)
        {
            // Writes the requested value into APP_WEB_API_ENABLED and, when RefreshApplication is
            // set, makes the site reload. A failed Update throws a localized error whose key is
            // built from Enable; for instance Enable=true builds ErrWebApiDisableCouldNot. The
            // outer catch turns that error into Success false.
            try
            {
                EntityObject aSysConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_WEB_API_ENABLED", Ret.ConfToken)
                {
                    ["Value"] = Enable
                };
                if (aSysConfig.Update(true))
                {
                    // The refresh runs only after the parameter was saved.
                    if (RefreshApplication)
                    {
                        try
                        {
                            // Renames web.config to web.config.bak, changing the configuration
                            // file that ASP.NET watches, which makes the application restart.
                            File.Move(Ret.ConfToken.MapPath(@"~/web.config"), Ret.ConfToken.MapPath(@"~/web.config.bak"));
                            try
                            {
                                // A request is sent while web.config is absent; any exception from
                                // it is swallowed, so its outcome does not affect the method.
                                WebRequest.Create(Ret.ConfToken.ResolveUrlFullPath(@"~/Login/?RETURLADD=Home/Home")).GetResponse();
                            }
                            catch (Exception)
                            {

                            }
                            // The original file name is restored before the final request, which
                            // loads the application again with its configuration in place.
                            File.Move(Ret.ConfToken.MapPath(@"~/web.config.bak"), Ret.ConfToken.MapPath(@"~/web.config"));
                            WebRequest.Create(Ret.ConfToken.ResolveUrlFullPath(@"~/Login/?RETURLADD=Home/Home")).GetResponse();
                        }
                        catch (Exception ex)
                        {
                            // A failure in either move or in the final request only sets warning
                            // Err03934. The parameter change is already saved, and the method
                            // still reports success.
                            Ret.WarningMessage = "Err03934";
                        }
                    }
                }
                else
                {
                    throw new LocalizedException("ErrWebApi" + (Enable ? "Disable" : "Enable").ToString() + "CouldNot", SeverityTypes.Error);
                }

                // JSCode is cleared, and the success message key is built from Enable in the same
                // way as the error key.
                Ret.JSCode = "";
                Ret.SuccessMessage = (Enable ? "Enable" : "Disable").ToString() + "CouldNot";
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
        /// EnableOfflineRequirements
        /// </summary>
        /// <param name="Entity">The Entity<see cref="EntityObject"/></param>
        /// <param name="Ret">The Ret<see cref="ProcessHelper"/></param>
        /// <returns>The <see cref="bool"/></returns>
        public static bool EnableOfflineRequirements(EntityObject Entity, ref ProcessHelper Ret)
        {
            // Inserts a fixed list of SYSTEM_PARAMETER_VALUES rows plus PWA offline object, tile
            // size and background rows, each through Insert(true). A failed insert only sets
            // bError, so every row is still attempted. After the last one, a single
            // ErrOfflineRequirementsCouldNot error is thrown if any insert failed, without saying
            // which.
            try
            {
                bool bError = false;

                EntityObject aConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_ENABLE_PWAMOBILE", Ret.ConfToken)
                {
                    ["CHAR_VALUE"] = "false",
                    ["Active"] = true
                };
                // Each parameter row is built from a table name and a code, with its value in
                // CHAR_VALUE and Active set to true.
                if(!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_ENABLE_PWADESKTOP", Ret.ConfToken)
                {
                    ["CHAR_VALUE"] = "false",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_OFFLINE_WIDGETS_PATH", Ret.ConfToken)
                {
                    ["CHAR_VALUE"] = "~/bin/app_specific/widgets/",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                // Unlike the parameter rows, this row goes to PWA_OFFLINE_OBJECT and sets
                // ObjectName and an Offline flag instead of CHAR_VALUE.
                aConfig = new EntityObject("PWA_OFFLINE_OBJECT", "OFFLINE_OBJECT", Ret.ConfToken)
                {
                    ["ObjectName"] = "sysOfflineObject",
                    ["Active"] = true,
                    ["Offline"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_OFFLINE_DATA_PATH", Ret.ConfToken)
                {
                    ["CHAR_VALUE"] = "~/app_data/offline_cache/",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_OFFLINE_WIDGET_EVENTS_PATH", Ret.ConfToken)
                {
                    ["CHAR_VALUE"] = "~/bin/app_specific/widget_events/",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_DEBUG_LEVEL", Ret.ConfToken)
                {
                    ["CHAR_VALUE"] = "DebugOff",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_WEB_API_ENABLED", Ret.ConfToken)
                {
                    ["CHAR_VALUE"] = "false",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_WEB_API_AUTH_ADDRESS", Ret.ConfToken)
                {
                    ["CHAR_VALUE"] = "~/Home/Login/",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_OFFLINE_DEBUG_PATH", Ret.ConfToken)
                {
                    ["CHAR_VALUE"] = "~/bin/app_specific/logs/offline",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_WEB_API_LOGIN_ADDRESS", Ret.ConfToken)
                {
                    ["CHAR_VALUE"] = "~/LoginApi/Login/Login/",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("SYSTEM_PARAMETER_VALUES", "APP_OFFLINE_LOGS_ENABLED", Ret.ConfToken)
                {
                    ["CHAR_VALUE"] = "false",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                // Tile size rows use WIDTH and Enabled rather than CHAR_VALUE and Active.
                aConfig = new EntityObject("PWA_TILE_SIZE", "SM", Ret.ConfToken)
                {
                    ["WIDTH"] = "70",
                    ["Enabled"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                // Background rows store a HEX_VALUE and a display ObjectName; the code is the
                // second constructor argument.
                aConfig = new EntityObject("PWA_BACKGROUND", "YELLOW", Ret.ConfToken)
                {
                    ["HEX_VALUE"] = "#ffc40d",
                    ["ObjectName"] = "Yellow",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("PWA_BACKGROUND", "AMBER", Ret.ConfToken)
                {
                    ["HEX_VALUE"] = "#fa6800",
                    ["ObjectName"] = "Amber",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("PWA_BACKGROUND", "RED", Ret.ConfToken)
                {
                    ["HEX_VALUE"] = "#a20025",
                    ["ObjectName"] = "Red",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("PWA_BACKGROUND", "MAGENTA", Ret.ConfToken)
                {
                    ["HEX_VALUE"] = "#ee1111",
                    ["ObjectName"] = "Red",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("PWA_BACKGROUND", "PINK", Ret.ConfToken)
                {
                    ["HEX_VALUE"] = "#da1469",
                    ["ObjectName"] = "Pink",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("PWA_BACKGROUND", "PURPLE", Ret.ConfToken)
                {
                    ["HEX_VALUE"] = "#aa00ff",
                    ["ObjectName"] = "Purple",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("PWA_BACKGROUND", "BLUE", Ret.ConfToken)
                {
                    ["HEX_VALUE"] = "#0050ef",
                    ["ObjectName"] = "Blue",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                aConfig = new EntityObject("PWA_BACKGROUND", "BLUE_CYAN", Ret.ConfToken)
                {
                    ["HEX_VALUE"] = "#00aff0",
                    ["ObjectName"] = "Blue",
                    ["Active"] = true
                };
                if (!aConfig.Insert(true))
                {
                    bError = true;
                }
                // Reached only after all inserts have been attempted; rows that did insert before
                // a failure are not removed here.
                if (bError)
                {
                    throw new LocalizedException("ErrOfflineRequirementsCouldNot", SeverityTypes.Error);
                }

                // The success message key is set only when every insert returned true.
                Ret.SuccessMessage = "OfflineRequirementsCouldBe";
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
        /// GetPowerBISettings
        /// </summary>
        /// <param name="Entity">The Entity<see cref="EntityObject"/></param>
        /// <param name="ReportName">The ReportName<see cref="string"/></param>
        /// <param name="Ret">The Ret<see cref="ProcessHelper"/></param>
        /// <returns>The <see cref="bool"/></returns>
        public static bool GetPowerBISettings(EntityObject Entity, string ReportName, ref ProcessHelper Ret)
        {
            try
            {
                // The three values start empty and GetSettings fills them by ref; clientId or
                // username stays empty when the report row has no select command for it.
                var clientId = string.Empty;
                var username = string.Empty;
                var password = string.Empty;

                // GetSettings throws a LocalizedException on any failure, and the catch below
                // wraps it again as ErrPowerBI.
                GetSettings(ReportName, Ret.ConfToken, ref password, ref clientId, ref username);

                EmbedService aEmbedService = new EmbedService();
                BaseCollection aParams = new BaseCollection();

                // EmbedReport fills aParams; only accessToken, embedUrl and reportId are copied
                // into Ret.Data.
                if (aEmbedService.EmbedReport(password, aParams, clientId, username))
                {
                    Ret.Data = new BaseCollection
                    {
                        { "accessToken", aParams["accessToken"] },
                        { "embedUrl", aParams["embedUrl"] },
                        { "reportId", aParams["reportId"] }
                    };

                    Ret.Success = true;
                    return true;
                }

                // On a false result, the error text from EmbedService.EmbedConfig is wrapped in an
                // ArgumentException.
                Ret.LastException = new ArgumentException(aEmbedService.EmbedConfig.ErrorMessage);
                Ret.Success = false;
                return false;
            }
            catch (Exception ex)
            {
                // Every exception, including the one thrown by GetSettings, is wrapped in a
                // LocalizedException with the ErrPowerBI key.
                Ret.LastException = new LocalizedException(ex, "ErrPowerBI", SeverityTypes.Error);
                Ret.Success = false;
                return false;
            }
        }

        /// <summary>
        /// GetSettings
        /// </summary>
        /// <param name="ReportName">The ReportName<see cref="string"/></param>
        /// <param name="aConfToken">The aConfToken<see cref="ConfToken"/></param>
        /// <param name="passwordToUse">The passwordToUse<see cref="string"/></param>
        /// <param name="clientIdToUse">The clientIdToUse<see cref="string"/></param>
        /// <param name="usernameToUse">The usernameToUse<see cref="string"/></param>
        private static void GetSettings(string ReportName, ConfToken aConfToken, ref string passwordToUse, ref string clientIdToUse, ref string usernameToUse)
        {
            // Created before the try so the finally can close it whether or not the lookups throw.
            DataManager aDM = new DataManager();
            try
            {
                // Loads the GEN_POWERBI_REPORT_LINK row through a Name condition string. Single
                // quotes in ReportName are doubled, so A'B becomes 'A''B'.
                EntityObject aDoc = new EntityObject("GEN_POWERBI_REPORT_LINK", "Name = '" + ReportName?.Replace("'", "''") + "'", aConfToken);
                // The row's RecId becomes the first value handed back, which the caller passes as
                // EmbedReport's first argument.
                passwordToUse = aDoc["RecId"].ToString();

                // Each optional select command is run through ParseDefaultVars and then
                // DataManager.GetValue, and the value's ToString becomes the result. A blank
                // command leaves the caller's value unchanged.
                if (!Util.IsBlank(aDoc["ClientIdSelectCmd"].ToString()))
                {
                    clientIdToUse = aDM.GetValue(aConfToken.UserSecurity.ParseDefaultVars(aDoc["ClientIdSelectCmd"].ToString())).ToString();
                }

                if (!Util.IsBlank(aDoc["UsernameSelectCmd"].ToString()))
                {
                    usernameToUse = aDM.GetValue(aConfToken.UserSecurity.ParseDefaultVars(aDoc["UsernameSelectCmd"].ToString())).ToString();
                }

            }
            catch (Exception ex)
            {
                // Any failure, such as a missing column or a null value reaching ToString, is
                // replaced by ErrParsingPowerBISettings, and the original exception is not passed
                // on.
                throw new LocalizedException("ErrParsingPowerBISettings", SeverityTypes.Error);
            }
            finally
            {
                // Closes the DataManager on both the normal and the throwing path.
                aDM.Close();
            }
        }
    }
}
