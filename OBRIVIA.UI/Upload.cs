/*
 * Uploads a Base64-encoded file to the server and reads upload settings for a module page.
 * UploadFile reads a pipe-separated list of allowed extensions from the configuration database and
 * checks the file name against it. It refuses any name ending in .exe or .dll, then hands the
 * content to Utils.RoothPath inside an impersonation block, which yields the stored path. When
 * ObjectName is given, the list and root path type come from that property's rules; otherwise the
 * list depends on whether the user is an administrator, and the standard module root type is used.
 * GetConfig copies CSS, script and path from the module information.
 */
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Interfaces;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Security;
using OBRIVIA.Web;
using System;
using System.Linq;
using OBRIVIA.Utilities.Cryptography;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.UI
{
    /// <summary>
    /// Static entry points for file upload from the UI; neither method keeps state between calls.
    /// </summary>
    public class Upload
    {
        /// <summary>
        /// Upload Configuration Result
        /// </summary>
        public class UploadConfig
        {
            /// <summary>
            /// The script and CSS text are copied unchanged from the module information found by
            /// GetConfig.
            /// </summary>
            public string cssText;
            public string scriptText;
            public string path;
        }

        /// <summary>
        /// Upload File Result
        /// </summary>
        public class UploadResult
        {
            /// <summary>
            /// On success path holds what Utils.RoothPath returned; when the target Path is empty,
            /// path stays null and uploadError is set instead.
            /// </summary>
            public string path;
            public bool uploadError;
        }

        /// <summary>
        /// Upload File to Server
        /// </summary>
        public static UploadResult UploadFile(string Base64, string Name, string Path, string Mode, string ObjectName, string PropertyName,
            KeyValuePairs[] FormValues)
        {
            // Declared outside the try so the finally block can close it; it stays null if
            // GetPropConfig throws before the connection is opened.
            DataManager d = null;
            try
            {
                bool AllowedExtension;
                if (ObjectName != null)
                {
                    // The property rules supply both the ExtensionId used to pick the allowed list
                    // and the RootPathType passed on to the storage call.
                    var objPropertyRules = Edit.GetPropConfig(Mode, ObjectName, PropertyName);
                    d = new DataManager(GlobalVars.ConfToken.ConfConnString, false);
                    var ExtensionsList = Convert.ToString(d.GetValue(string.Format(Objects.BaseValues.SqlStatements.selExtentions, objPropertyRules.ExtensionId)));
                    var splitExtensionsList = ExtensionsList.ToLower().Split('|');
                    // The extension keeps its dot and starts at the last one, so "Report.Tar.GZ"
                    // gives ".gz"; a name without a dot gives an empty extension.
                    string fileExtension = Name.Contains(".") ? Name.Substring(Name.LastIndexOf(".")).ToLower() : String.Empty;
                    // Both sides are lowercased, so list entries must carry the leading dot to
                    // match. The list may also equal Values.strE as a whole, which admits any
                    // extension. The single | evaluates both operands.
                    if (splitExtensionsList.Contains(fileExtension) | ExtensionsList == Objects.BaseValues.Values.strE)
                        AllowedExtension = true;
                    else
                        AllowedExtension = false;

                    if (AllowedExtension)
                    {
                        // This check runs after the list test, so .exe and .dll are refused even
                        // when the configured list would allow them.
                        if (Name.ToLower().EndsWith(".exe") || Name.ToLower().EndsWith(".dll"))
                            throw new LocalizedException(Objects.BaseValues.LabelValues.lblServerRejectsFileException,
                                LocalizedException.SeverityTypes.Critical);
                        var uploadResult = new UploadResult();
                        // The delegate runs under the impersonated identity, and its object result
                        // is cast back to UploadResult.
                        return (UploadResult)new Impersonate().startImpersonation(delegate
                        {
                            if (Path.Length != 0)
                            {
                                uploadResult.path = Utils.RoothPath(Path, objPropertyRules.RootPathType, Base64, Name, FormValues);
                                return uploadResult;
                            }

                            uploadResult.uploadError = true;
                            return uploadResult;
                        });
                    }

                    // Reached only when the extension failed the list test.
                    throw new LocalizedException(Objects.BaseValues.LabelValues.lblExtensionNotAllowed,
                        LocalizedException.SeverityTypes.Critical);
                }
                else
                {
                    d = new DataManager(GlobalVars.ConfToken.ConfConnString, false);
                    string ExtensionsList;
                    // Administrators and other users get their allowed list from different
                    // queries.
                    if (GlobalVars.ConfToken.UserSecurity.IsAdministrator)
                        ExtensionsList = Convert.ToString(d.GetValue(string.Format(Objects.BaseValues.SqlStatements.selectUpotoadExtensions)));
                    else
                        ExtensionsList = Convert.ToString(d.GetValue(string.Format(Objects.BaseValues.SqlStatements.selectUploadExtensionsSecurityInd)));
                    var splitExtensionsList = ExtensionsList.ToLower().Split('|');
                    string fileExtension = Name.Contains(".") ? Name.Substring(Name.LastIndexOf(".")).ToLower() : String.Empty;
                    if (splitExtensionsList.Contains(fileExtension) | ExtensionsList == Objects.BaseValues.Values.strE)
                        AllowedExtension = true;
                    else
                        AllowedExtension = false;

                    if (AllowedExtension)
                    {
                        if (Name.ToLower().EndsWith(".exe") || Name.ToLower().EndsWith(".dll"))
                            throw new LocalizedException(Objects.BaseValues.LabelValues.lblServerRejectsFileException,
                                LocalizedException.SeverityTypes.Critical);
                        var uploadResult = new UploadResult();
                        return (UploadResult)new Impersonate().startImpersonation(delegate
                        {
                            if (Path.Length != 0)
                            {
                                // Without a property there are no rules, so the standard module
                                // type is used as the root path type.
                                uploadResult.path = Utils.RoothPath(Path, Modules.u.ModuleStandard.ToString(), Base64, Name, FormValues);
                                return uploadResult;
                            }

                            uploadResult.uploadError = true;
                            return uploadResult;
                        });
                    }

                    throw new LocalizedException(Objects.BaseValues.LabelValues.lblExtensionNotAllowed,
                    LocalizedException.SeverityTypes.Critical);
                }
            }
            catch (Exception ex)
            {
                // Every failure in the try, including the method's own localized exceptions, is
                // rewrapped here as Critical.
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Critical);
            }
            finally
            {
                if (d != null)
                    d.Close();
            }
        }

        /// <summary>
        /// Gets Upload Configuration
        /// </summary>
        public static UploadConfig GetConfig(string ObjectName, string ObjectWhere, string ModuleName, string PageName)
        {
            try
            {
                // ObjectName and ObjectWhere are passed by ref, but any value GetModuleInfo writes
                // back is not used here.
                var moduleInfo = Utils.GetModuleInfo(ref ObjectName, ref ObjectWhere, ModuleName, PageName);
                var config = new UploadConfig();
                config.cssText = moduleInfo.CssText;
                config.scriptText = moduleInfo.ScriptText;
                config.path = moduleInfo.Path;
                return config;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Critical);
            }
        }
    }
}
