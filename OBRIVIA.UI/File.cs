/*
 * Checks an uploaded file's name against the extensions configured for a property and against a
 * fixed block list, then stores the Base64 content through Utils.RoothPath under impersonation.
 * Edit.GetPropConfig supplies the property settings, and a DataManager query reads the allowed
 * extensions by ExtensionId. Any failure, including the validation exceptions thrown here, comes
 * back wrapped in a LocalizedException, and the DataManager is closed in every case.
 */
#region Using directives
using System;
using System.Data.Common;
using System.Linq;

using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Security;
using OBRIVIA.Utilities;
using OBRIVIA.Utilities.General;
#endregion


namespace OBRIVIA.UI
{
    public class File
    {
        /// <summary>
        /// This list is checked after the allowed list, so these extensions are rejected even when
        /// the property allows all extensions.
        /// </summary>
        private static readonly string[] BlockedExtensions = new string[]
        {
            ".aspx", ".ashx", ".asmx", ".ascx", ".asax", ".asa", ".asp", ".axd", ".svc", ".soap", ".rem",
            ".xamlx", ".master", ".config", ".cshtml", ".vbhtml", ".shtml", ".shtm", ".stm", ".cer",
            ".cs", ".vb", ".php", ".phtml", ".jsp", ".pl", ".py", ".cgi",
            ".exe", ".dll", ".bat", ".cmd"
        };

        #region Public methods
        public static FileResult SaveFile(string Mode, string ObjectName, string PropertyName, string Base64, string Name, KeyValuePairs[] FormValues)
        {
            ObjectProperty vPropertyConfig = null;
            DataManager vDataMngr = null;
            FileResult outResult = new FileResult();
            Impersonate vImpersonate = new Impersonate();

            try
            {
                vPropertyConfig = Edit.GetPropConfig(Mode, ObjectName, PropertyName);
                vDataMngr = new DataManager(GlobalsUI.ExtConfToken.Connection());
                string vExtension = Convert.ToString(vDataMngr.GetValue(String.Format(Resources.QueriesCommon.ExtensionGet_1, vPropertyConfig.ExtensionId)));
                // The allowed list is pipe-separated and compared in lower case; entries need
                // their leading dot, since currentExtension includes it.
                string[] extensionList = vExtension.ToLower().Split('|');
                // A name without a dot gives an empty extension, and "a.v2.PDF" gives ".pdf".
                string currentExtension = Name.Contains(".") ? Name.Substring(Name.LastIndexOf(".")).ToLower() : String.Empty;
                if (extensionList.Contains(currentExtension) | vExtension == Resources.UI_Literals.All)
                {
                    // Text after ':' and trailing dots or spaces are cut first, so "x.aspx:y.pdf"
                    // passes the allowed-list check as ".pdf" but is blocked here as ".aspx".
                    string vCheckName = Name.Split(':')[0].TrimEnd('.', ' ').ToLower();
                    string vCheckExtension = vCheckName.Contains(".") ? vCheckName.Substring(vCheckName.LastIndexOf(".")) : String.Empty;
                    if (BlockedExtensions.Contains(vCheckExtension))
                    {
                        throw new LocalizedException(Resources.Messages.m219401_ValidExtension, LocalizedException.SeverityTypes.Error);
                    }
                    return (FileResult)(vImpersonate.startImpersonation(() =>
                    {
                        // A null or empty RootPath returns fileError set and path left null,
                        // rather than throwing.
                        if (vPropertyConfig.RootPath != null)
                        {
                            if (vPropertyConfig.RootPath.Length > 0)
                            {
                                outResult.path = Utils.RoothPath(vPropertyConfig.RootPath, vPropertyConfig.RootPathType, Base64, Name, FormValues);
                            }
                            else { outResult.fileError = true; }
                        }
                        else { outResult.fileError = true; }

                        return outResult;
                    }));
                }
                else
                {
                    throw new LocalizedException(Resources.Messages.m219402_ValidFileExtension, LocalizedException.SeverityTypes.Error);
                }
            }
            catch (Exception vErr)
            {
                throw new LocalizedException(vErr, LocalizedException.SeverityTypes.Error);
            }
            finally
            {
                // The DataManager is still null if GetPropConfig or its constructor failed.
                if (vDataMngr != null)
                {
                    vDataMngr.Close();
                }
            }
        }
        #endregion

        #region Public classes
        /// <summary>
        /// path is only set when a root path is configured.
        /// </summary>
        public class FileResult
        {
            public string path;
            public bool fileError;
        }
        #endregion
    }
}
