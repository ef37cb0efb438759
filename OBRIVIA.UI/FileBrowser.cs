#region Using directives
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;

using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using OBRIVIA.Security;
using OBRIVIA.Utilities;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;
#endregion

namespace OBRIVIA.UI
{
    #region Public Class FileBrowser

    /// <summary>
    /// Class that includes the methods to use the File Browser package of the framework.
    /// </summary>
    public class FileBrowser
    {
        #region Public Methods

        /// <summary>
        /// Method used to obtain all the files and folders within a specific path.
        /// </summary>
        /// <param name="ObjectName">Name of the main object that contains the module defintion that stores the path and other settings.</param>
        /// <param name="ObjectWhere">Where statement to obtain the values from the object.</param>
        /// <param name="ModuleName">Name of the module that contains the settings to use to return the result.</param>
        /// <param name="ActionType">Type of action that the file browser is executing. This can be Get, Add, Remove or Zip.</param>
        /// <param name="SelectedEntries">Entries that are currently selected in the file browser.</param>
        /// <param name="NewFolderName">Name of the folder to create if the File Browser is on Add Mode.</param>
        /// <param name="Path">Starting path of the File Browser.</param>
        /// <returns>List of entries that the File Browser must show, based on the inputs received.</returns>
        public static List<DirEntriesResult> GetData(string ObjectName, string ObjectWhere, string ModuleName, string ActionType, List<string> SelectedEntries, string NewFolderName, string Path = "")
        {
            try
            {
                CheckPath(Path);
                // * Get Dir Path *
                string vDirPath = GetDirPath(ObjectName, ObjectWhere, ModuleName);

                if (!Directory.Exists(vDirPath))
                {
                    Directory.CreateDirectory(vDirPath);
                }
                if (ActionType == Resources.UI_Literals.Get)
                {
                    return GetDirectory(ObjectName, ObjectWhere, ModuleName, Path);
                }
                else if (ActionType == Resources.UI_Literals.Remove)
                {
                    RemoveItems(vDirPath, SelectedEntries);
                    return GetDirectory(ObjectName, ObjectWhere, ModuleName, Path);
                }
                else if (ActionType == Resources.UI_Literals.Add)
                {
                    AddLocation(vDirPath + Resources.UI_Literals.SlashBar + Path, NewFolderName);
                    return GetDirectory(ObjectName, ObjectWhere, ModuleName, Path);
                }
                else if (ActionType == Resources.UI_Literals.Zip)
                {
                    ZipItems(vDirPath, Path, SelectedEntries);
                    return GetDirectory(ObjectName, ObjectWhere, ModuleName, Path);
                }
                else
                {
                    throw new LocalizedException(Resources.Messages.m219407_InvalidPathText, LocalizedException.SeverityTypes.Error);
                }
            }
            catch (Exception vErr)
            {
                LocalizedException.ThrowLocalizedException(vErr, LocalizedException.SeverityTypes.Error);
            }
            return null;
        }

        /// <summary>
        /// Method used to control the (Add, Update, Remove, Delete) of documents into the specified path.
        /// </summary>
        /// <param name="ObjectName">Name of the main object that contains the module defintion that stores the path and other settings.</param>
        /// <param name="ObjectWhere">Where statement to obtain the values from the object.</param>
        /// <param name="ModuleName">Name of the module that contains the settings to use to return the result.</param>
        /// <param name="DocumentName">Name of the document that is going to be managed.</param>
        /// <param name="DocumentType">Integer value that represents the Type of the document that is going to be managed.</param>
        /// <param name="Base64">Base64 string of the file that is going to be managed.</param>
        /// <param name="DocAction">Type of action that is going to be executed. This can be Add, Remove, Update or Delete.</param>
        /// <param name="PartialUpload">Determines if there are Partial Uploads taking place with this request.</param>
        /// <param name="CurrentPath">Current path where the file is going to be managed.</param>
        /// <returns>OBRIVIA.UI.DocumentResult object that contains the management of the document.</returns>
        public static DocumentResult SetDocument(string ObjectName, string ObjectWhere, string ModuleName, string DocumentName, string DocumentType, string Base64, string DocAction, bool PartialUpload, string CurrentPath)
        {
            try
            {
                DocumentResult outResult = new DocumentResult();
                Byte[] outDecodedData = null;

                string dirPath = GetDirPath(ObjectName, ObjectWhere, ModuleName);

                if (DocumentType == Resources.UI_Literals.Default || DocumentType == Resources.UI_Literals.DataString)
                {
                    outDecodedData = System.Convert.FromBase64String(Base64);
                    System.IO.File.WriteAllBytes(GetFilePath(dirPath, CurrentPath + DocumentName), outDecodedData);
                    return outResult;
                }
                else
                {
                    return outResult;
                }
            }
            catch (Exception vErr)
            {
                throw new LocalizedException(vErr, Resources.Messages.m219403_ValidateDocument, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Method used to append a chunk of data to a document in the specified path.
        /// </summary>
        /// <param name="ObjectName">Name of the main object that contains the module defintion that stores the path and other settings.</param>
        /// <param name="ObjectWhere">Where statement to obtain the values from the object.</param>
        /// <param name="ModuleName">Name of the module that contains the settings to use to return the result.</param>
        /// <param name="DocumentName">Name of the document that is going to be managed.</param>
        /// <param name="CurrentPath">Current path where the file is going to be managed.</param>
        /// <param name="Base64">Base64 string of the file that is going to be managed.</param>
        /// <param name="LastAppend">Boolean value that determines if it's the last append of the specified document.</param>
        /// <returns>Boolean value indicating if the 'Append' was successful or not.</returns>
        public static bool AppendToDocument(string ObjectName, string ObjectWhere, string ModuleName, string DocumentName, string CurrentPath, string Base64, bool LastAppend)
        {
            // * Create Viarables *
            Impersonate vImpersonate = new Impersonate();

            try
            {
                return (bool)(vImpersonate.startImpersonation(() =>
                {
                    String dirPath = GetDirPath(ObjectName, ObjectWhere, ModuleName);
                    String totalPath = GetFilePath(dirPath, CurrentPath + DocumentName);
                    Byte[] vDecodedData = System.Convert.FromBase64String(Base64);
                    FileStream vOutFile = new FileStream(totalPath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
                    vOutFile.Write(vDecodedData, 0, vDecodedData.Length);
                    vOutFile.Close();
                    return true;
                }));
            }
            catch (Exception vErr)
            {
                throw new LocalizedException(vErr, Resources.Messages.m219408_ErrorAppendingDocument + vErr.Message, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Method used to remove the current document from the specified entity.
        /// </summary>
        /// <param name="ObjectName">Name of the main object that contains the module defintion that stores the path and other settings.</param>
        /// <param name="ObjectWhere">Where statement to obtain the values from the object.</param>
        /// <param name="ModuleName">Name of the module that contains the settings to use to return the result.</param>
        /// <returns>OBRIVIA.UI.DocumentResult object that contains the result of the action.</returns>
        public static DocumentResult RemoveDocument(string ObjectName, string ObjectWhere, string ModuleName)
        {
            Impersonate vImpersonate = new Impersonate();

            try
            {
                DocumentResult outResult = new DocumentResult();

                return (DocumentResult)(vImpersonate.startImpersonation(() =>
                {
                    String vDirPath = GetDirPath(ObjectName, ObjectWhere, ModuleName);

                    if (System.IO.File.Exists(vDirPath))
                    {
                        System.IO.File.Delete(vDirPath);
                    }

                    return outResult;
                }));
            }
            catch (Exception vErr)
            {
                throw new LocalizedException(vErr, Resources.Messages.m219404_ErrorRemovingDocument, LocalizedException.SeverityTypes.Error);
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Method used to obtain the directory path based on the object and module defined by the user.
        /// </summary>
        /// <param name="ObjectName">Name of the object that defines the main entity of the file.</param>
        /// <param name="ObjectWhere">Where clause that defines the main record of the file.</param>
        /// <param name="ModuleName">Name of the module that defines the configuration of the folder.</param>
        /// <returns>String that represents the directory path of the file.</returns>
        private static String GetDirPath(String ObjectName, String ObjectWhere, String ModuleName)
        {
            // * Get New Dir Path *
            ModuleDefinition vModuleConfig = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName);
            if (vModuleConfig.Path.StartsWith(Resources.UI_Literals.VarSymbol) && !vModuleConfig.Path.Contains(Resources.UI_Literals.DotDot))
            {
                // First Parse '#' variables
                string vSecurityParsedPath = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(vModuleConfig.Path);
                // Parse Entity variables
                if (vSecurityParsedPath.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                {
                    string vObjectName = ObjectName;
                    if (!Util.IsBlank(ObjectName) && GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        vObjectName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                    }

                    if (ObjectWhere == null)
                    {
                        ObjectWhere = String.Empty;
                    }
                    string vModuleObject = vModuleConfig.ObjectName;
                    string vModuleObjWhere = vModuleConfig.ObjectFilter;
                    if (vModuleObject.ToLower() == Resources.UI_Literals.ObjectMarker)
                    {
                        vModuleObject = vObjectName;
                    }
                    if (vModuleObjWhere.ToLower() == Resources.UI_Literals.ObjectWhereMarker)
                    {
                        vModuleObjWhere = ObjectWhere;
                    }

                    if (vModuleObject.Contains(Resources.Queries.Generic_DataBase_SearchVariables) || vModuleObjWhere.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                    {
                        if (!Util.IsBlank(vObjectName))
                        {
                            EntityObject vEntityObject = new EntityObject(vObjectName, ObjectWhere, GlobalVars.ConfToken);
                            if (vModuleObject.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                            {
                                vModuleObject = vEntityObject.ParseString(vModuleObject, false);
                            }
                            if (vModuleObjWhere.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                            {
                                vModuleObjWhere = vEntityObject.ParseString(vModuleObjWhere, false);
                            }
                        }
                        else
                        {
                            if (vModuleObject.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                            {
                                vModuleObject = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(vModuleObject);
                            }
                            if (vModuleObjWhere.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                            {
                                vModuleObjWhere = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(vModuleObjWhere);
                            }
                        }
                    }

                    // Parse final path with object & variables
                    vSecurityParsedPath = new EntityObject(vModuleObject, vModuleObjWhere, GlobalVars.ConfToken).ParseString(vSecurityParsedPath, false);
                }
                // Parse Global Docs
                string outDirPath = GlobalVars.ConfToken.MapDocumentPath(vSecurityParsedPath);
                return outDirPath;
            }
            else
            {
                throw new LocalizedException(Resources.Messages.m219404_ValidDocument, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Method used to obtain all the files and directories within a specific path.
        /// </summary>
        /// <param name="dirPath">Path to search the files and directories.</param>
        /// <param name="vResultList">List of materialized result to return.</param>
        private static void GetData(string dirPath, List<DirEntriesResult> vResultList)
        {
            string[] vFilesArray = Directory.GetFiles(dirPath);
            string[] vFoldersArray = Directory.GetDirectories(dirPath);

            foreach (string file in vFilesArray)
            {
                GetFile(file, vResultList);
            }

            foreach (string directory in vFoldersArray)
            {
                GetFolder(directory, 0, vResultList);
            }
        }

        private static void GetFolder(string vDirectory, int vType, List<DirEntriesResult> vResultList)
        {
            DirEntriesResult vMatRes = new DirEntriesResult();
            vMatRes.Name = System.IO.Path.GetFileName(vDirectory);
            vMatRes.Type = vType;
            Download vDownload = new Download();
            vDownload.Path = GlobalVars.ConfToken.MapDocumentPath(vDirectory);
            if (vMatRes.Name == Resources.UI_Literals.ZipFileName)
            {
                vDownload.DeleteAfterDownload = true;
                vDownload.ExpiredDate = DateTime.Now.AddSeconds(30);
            }
            else
            {
                vDownload.DeleteAfterDownload = false;
                vDownload.ExpiredDate = DateTime.Now.AddHours(8);
            }
            // If is Directory
            if (vType == 0)
            {
                vMatRes.Url = String.Empty;
            }
            // If is File
            else if (vType == 1)
            {
                vMatRes.Url = vDownload.GetLink(false, null);
            }

            vResultList.Add(vMatRes);

        }

        private static void GetFile(string file, List<DirEntriesResult> vResultList)
        {
            GetFolder(file, 1, vResultList);
        }

        private static void ZipItems(string vDirPath, string vCurrentPath, List<string> vSelectedItems)
        {
            CheckPath(vSelectedItems);
            String tempDirectoryPath = vDirPath + vCurrentPath + Resources.UI_Literals.TempName;
            String zipFilePath = vDirPath + vCurrentPath + Resources.UI_Literals.ZipFileName;
            if (Directory.Exists(tempDirectoryPath))
                Directory.Delete(tempDirectoryPath, true);
            if (System.IO.File.Exists(zipFilePath))
                System.IO.File.Delete(zipFilePath);
            Directory.CreateDirectory(tempDirectoryPath);
            foreach (string vPath in vSelectedItems)
            {
                string vCompleteRoot = vDirPath + vPath;
                if (System.IO.File.Exists(vCompleteRoot))
                {
                    string[] vSplitPath = vPath.Split('/');
                    string vFileName = Resources.UI_Literals.SlashBar + vSplitPath[vSplitPath.Length - 1];
                    string vFileCopyPath = vDirPath + vCurrentPath + Resources.UI_Literals.TempName + vFileName;
                    System.IO.File.Copy(vCompleteRoot, vFileCopyPath);
                }
                else if (Directory.Exists(vCompleteRoot))
                {
                    string[] vSplitPath = vPath.Split('/');
                    string vDirName = Resources.UI_Literals.SlashBar + vSplitPath[vSplitPath.Length - 1];
                    string vDirCopyPath = vDirPath + vCurrentPath + Resources.UI_Literals.TempName + vDirName;
                    Util.DirCopy(new DirectoryInfo(vCompleteRoot), new DirectoryInfo(vDirCopyPath));
                }
            }

            ZipFile.CreateFromDirectory(tempDirectoryPath, zipFilePath);
            if (Directory.Exists(tempDirectoryPath))
                Directory.Delete(tempDirectoryPath, true);
        }

        private static void RemoveItems(string vDirPath, List<string> vSelectedItems)
        {
            CheckPath(vSelectedItems);
            foreach (string vPath in vSelectedItems)
            {
                string vCompleteRootPath = vDirPath + vPath;
                if (System.IO.File.Exists(vCompleteRootPath))
                    System.IO.File.Delete(vCompleteRootPath);
                else if (Directory.Exists(vCompleteRootPath))
                    Directory.Delete(vCompleteRootPath, true);
            }
        }

        private static void AddLocation(string vDirPath, string vNewFolderName)
        {
            if (vNewFolderName.Contains(Resources.UI_Literals.DotDot))
            {
                throw new LocalizedException(Resources.Messages.m219407_InvalidPathText, LocalizedException.SeverityTypes.Error);
            }
            try
            {
                string vNewFolderPath = vDirPath + Resources.UI_Literals.PathSeparator + vNewFolderName;
                if (Directory.Exists(vNewFolderPath))
                {
                    throw new LocalizedException(Resources.Messages.m219406_LocationCreated, LocalizedException.SeverityTypes.Error);
                }

                Directory.CreateDirectory(vNewFolderPath);
            }
            catch (Exception vErr)
            {
                throw new LocalizedException(vErr, Resources.Messages.m219406_LocationCreated, LocalizedException.SeverityTypes.Error);
            }
        }

        private static string GetFilePath(string vDirPath, string vRelativePath)
        {
            string vBasePath = System.IO.Path.GetFullPath(vDirPath).TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
            string vFullPath = System.IO.Path.GetFullPath(vDirPath + vRelativePath);
            if (!vFullPath.StartsWith(vBasePath, StringComparison.Ordinal))
            {
                throw new LocalizedException(Resources.Messages.m219407_InvalidPathText, LocalizedException.SeverityTypes.Error);
            }
            return vFullPath;
        }

        private static void CheckPath(string vPath)
        {
            if (vPath.Contains(Resources.UI_Literals.DotDot))
            {
                throw new LocalizedException(Resources.Messages.m219407_InvalidPathText, LocalizedException.SeverityTypes.Error);
            }
        }

        private static void CheckPath(List<String> vSelectedItems)
        {
            int vErrCounter = 0;
            foreach (string vFileDirName in vSelectedItems)
            {
                if (vFileDirName.Contains(Resources.UI_Literals.DotDot))
                {
                    vErrCounter++;
                }
            }
            if (vErrCounter > 0)
            {
                throw new LocalizedException(Resources.Messages.m219407_InvalidPathText, LocalizedException.SeverityTypes.Error);
            }
        }

        private static List<DirEntriesResult> GetDirectory(string ObjectName, string ObjectWhere, string ModuleName, string Path = "")
        {
            try
            {
                List<DirEntriesResult> outResult = new List<DirEntriesResult>();

                string dirPath = GetDirPath(ObjectName, ObjectWhere, ModuleName);

                string[] fileArray = new string[] { dirPath + Path };
                for (int i = 0; i < fileArray.Length; i++)
                {
                    string file = fileArray[i];
                    if (System.IO.File.Exists(file))
                        GetFile(file, outResult);
                    else if (Directory.Exists(file))
                        GetData(file, outResult);

                }

                return outResult;
            }
            catch (Exception vErr)
            {
                LocalizedException.ThrowLocalizedException(vErr, LocalizedException.SeverityTypes.Error);
            }
            return null;
        }
        #endregion

        #region Public Classes

        /// <summary>
        /// Object used to contain the results of a specific Directory Entry. (File or Folder)
        /// </summary>
        [Serializable]
        public class DirEntriesResult
        {
            /// <summary>
            /// Name of the folder or file.
            /// </summary>
            public String Name;

            /// <summary>
            /// Downloadable link for the object, if it's a folder, the link will be empty.
            /// </summary>
            public String Url;

            /// <summary>
            /// Represents the type of object wer're dealing with, 0 for Directory, 1 for File
            /// </summary>
            public int Type;
        }

        /// <summary>
        /// Class that contains all the values of a DocumentResult.
        /// </summary>
        [Serializable]
        public class DocumentResult
        {
            /// <summary>
            /// Document's record GUID. Data Type: String.
            /// </summary>
            public String docGuid;

            /// <summary>
            /// Document's record creation date. Data Type: DateTime.
            /// </summary>
            public DateTime creationDate;

            /// <summary>
            /// Document's category. Data Type: String.
            /// </summary>
            public String category;

            /// <summary>
            /// Document's categoryId. Data Tyoe: String.
            /// </summary>
            public String categoryId;

            /// <summary>
            /// Document's Description. Data Type: String.
            /// </summary>
            public String description;

            /// <summary>
            /// Document's Download Link. Data Type: String.
            /// </summary>
            public String downloadLink;

            /// <summary>
            /// Document's Name. Data Type: String.
            /// </summary>
            public String name;

            /// <summary>
            /// Document's path. Data Type: String.
            /// </summary>
            public String path;

            /// <summary>
            /// Document's Origin. Data Type: String.
            /// </summary>
            public String origin;

            /// <summary>
            /// Document's Extension. Data Type: String.
            /// </summary>
            public String extension = String.Empty;

            /// <summary>
            /// Document's Icon Class. Data Type: String.
            /// </summary>
            public String iconClass;

            /// <summary>
            /// Document's Type:  Data Type: String.
            /// </summary>
            public String documentType;

            /// <summary>
            /// If there's a document error. Data Type: Boolean.
            /// </summary>
            public bool documentError;

            /// <summary>
            /// If there's a permission error. Data Type: Boolean.
            /// </summary>
            public bool permissionError;

            /// <summary>
            /// If there's a progress going on. Data Type: Boolean.
            /// </summary>
            public bool inProgress;
        }
        #endregion
    }
    #endregion
}
