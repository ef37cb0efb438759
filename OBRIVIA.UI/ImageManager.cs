/*
 * Stores, lists, reorders, deletes and zips the images attached to a record, keeping each image
 * both as a file on disk and as a database row. Every public entry point first calls GetTableType
 * to read the entity's TypeTable. The value "entity" sends the call to the FLX variant, which
 * works on GENIMAGEFLX, stored procedures and per-entity paths. Any other value sends it to the
 * ENT variant, which works on SEGIMAGE and the single ImgMainPath in SEGENTITY. Writes run
 * optional before- and after-insert or delete process chains. A chain that returns JavaScript
 * stops the call and reports its last process name, which the caller passes back to resume. File
 * work runs inside Impersonate.startImpersonation, and every SQL literal goes through SqlValue.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using OBRIVIA.Utilities.General;
using System.Data;
using OBRIVIA.Data;
using System.Text.RegularExpressions;
using OBRIVIA.Security;
using OBRIVIA.Utilities;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using System.IO;
using OBRIVIA.Processing;
using OBRIVIA.Localization;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Environment;
using OBRIVIA.Web;

namespace OBRIVIA.UI
{
    /// <summary>
    /// Holds only static members. Each operation builds its own EntityObject and DataManager
    /// instances from a ConfToken, so the only state shared between calls is thisLock.
    /// </summary>
    public class ImageManager
    {
        /// <summary>
        /// Shared by all callers in the process. SetImageENT holds it while it reads the next order
        /// number, decides the main flag, writes the file and inserts the row, so two threads in
        /// this process cannot compute the same orderNumber at the same time.
        /// </summary>
        private static Object thisLock = new Object();

        /// <summary>
        /// Result of GetTableType: both values come from the GENENTITY row of the object and are
        /// lower-cased, so comparisons against "entity" ignore the stored case.
        /// </summary>
        [Serializable]
        private class stuObject
        {
            /// <summary>
            /// The lower-cased TypeTable column; the dispatchers compare it with "entity" to choose
            /// between the FLX and ENT variants.
            /// </summary>
            internal String Typetable;
            /// <summary>
            /// The lower-cased TableTy column. The ENT variants pass it on as the objectName /
            /// entityName value stored in SEGIMAGE rows.
            /// </summary>
            public String Entity;
        }

        #region Structure
        /// <summary>
        /// Returned by every operation, and used both as image data and as a status carrier.
        /// Callers must check imageError and permissionError before trusting the data fields, and
        /// must check jsCode before treating a write as finished.
        /// </summary>
        [Serializable]
        public class ImageResult
        {

            /// <summary>
            /// GENIMAGEFLX rows key ImageId as a uniqueidentifier, which is why the FLX queries
            /// wrap it in CONVERT(UNIQUEIDENTIFIER, ...); SEGIMAGE lookups use it as a plain quoted
            /// string.
            /// </summary>
            public string imageId;
            public string objectName;
            public string objectId;
            public string name;
            public string descrip;
            public string classDescrip;
            public string classId;
            /// <summary>
            /// Read from MainImage / mainImage. In the ENT flows it is inserted as 1 or 0, while
            /// the remove and update flows compare and write it as 'Y' and 'N', so its stored form
            /// depends on which method last touched the row.
            /// </summary>
            public Boolean mainImage;
            /// <summary>
            /// Position among an object's images. ENT inserts use MAX+1, and ENT removes and
            /// updates shift the neighbouring rows to keep the sequence packed.
            /// </summary>
            public Int32 orderNumber;
            /// <summary>
            /// A download link from Download.GetLink set to expire one hour after the call, not a
            /// file system path.
            /// </summary>
            public string path;
            /// <summary>
            /// Set when a file or row operation fails or the caller lacks permission. It is also
            /// set to false on the IgnoreIfExists early exit, which returns without inserting
            /// anything.
            /// </summary>
            public Boolean imageError;
            /// <summary>
            /// Set alongside imageError when CanView, CanInsert, CanUpdate or CanDelete checks
            /// fail, and set alone when a process chain reports failure.
            /// </summary>
            public Boolean permissionError;
            /// <summary>
            /// Filled only by the DownloadAllImages variants, with a window.open call that opens
            /// the generated zip link in a new tab.
            /// </summary>
            public string javacode;
            /// <summary>
            /// Name of the last before-process that ran when a chain stopped to return jsCode.
            /// Passing it back as LastProcessName resumes the chain after that process.
            /// </summary>
            public string lastProcessName;
            /// <summary>
            /// Name of the last after-process that ran. A caller passing it back as
            /// LastAfterProcessName skips the before-chain and the file work, and only continues
            /// the after-chain.
            /// </summary>
            public string lastAfterProcessName;
            /// <summary>
            /// JavaScript returned by a process chain. A non-empty value means the operation paused
            /// and may need to be called again with the matching last-process name.
            /// </summary>
            public string jsCode;
        }
        /// <summary>
        /// A row of GENIMAGECLASSFLX as returned by GetClassification: the class id as text and its
        /// description in upper case.
        /// </summary>
        [Serializable]
        public class ClassificationResult
        {

            public string imageClassId;
            public string Descrip;
        }
        #endregion
        #region Methods

        /// <summary>
        /// Obtiene las imágenes del objeto
        /// </summary>
        /// <param name="ObjectId">OjectId</param>
        /// <param name="ImageId">null</param>
        /// <param name="AdditionalWhere">null</param>
        /// <returns>ImageResult[]: objectName objectId path descrip imageID</returns>
        public static ImageResult[] GetImages(string ObjectId, string ObjectName, string ImageId = null, string AdditionalWhere = null, string imageClassId = "")
        {
            // Looks up the routing data before anything else. GetTableType returns null when
            // ObjectName has no GENENTITY row.
            var stu = GetTableType(ObjectName);
            // Callers encode single quotes in AdditionalWhere as pipes. For example, "AND
            // name=|a.jpg|" becomes "AND name='a.jpg'" before it is appended to the WHERE clause.
            if (!Util.IsNull(AdditionalWhere) && AdditionalWhere.Contains("|"))
            {
                AdditionalWhere = AdditionalWhere.Replace("|", "'");
            }
            // Only the exact lower-cased TypeTable value "entity" routes to GENIMAGEFLX; every
            // other value, including an empty one, routes to SEGIMAGE.
            if (stu.Typetable == "entity")
            {
                return GetImagesFLX(ObjectId, ObjectName, ImageId, AdditionalWhere, imageClassId);
            }
            else
            {
                return GetImagesENT(ObjectId, ObjectName, ImageId, AdditionalWhere, imageClassId);
            }
        }

        /// <summary>
        /// Lists SEGIMAGE rows for one record. It checks collection view rights on SEGIMAGE and
        /// view rights on the owning record, then builds an ImageResult with a one-hour link for
        /// each row. Without those rights it returns a single result with both error flags set. Any
        /// exception is logged through Sentinel and rethrown wrapped in a LocalizedException.
        /// </summary>
        private static ImageResult[] GetImagesENT(string ObjectId, string ObjectName, string ImageId = null, string AdditionalWhere = null, string imageClassId = "")
        {
            try
            {
                ImageResult[] theResults = new ImageResult[0];
                EntityObject TheImage = new EntityObject("SEGIMAGE", GlobalVars.ConfToken);
                // Loads the entity's GENENTITY row. TableTy gives the key column of the owning
                // table, and mantenerExtImage is read later for every link.
                EntityObject TheEntity = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(ObjectName) + "'", GlobalVars.ConfToken);
                // Loads the owning record by its key column. Its CanView decides whether the
                // caller may see the images at all.
                EntityObject TheData = new EntityObject(ObjectName, TheEntity["TableTy"].ToString() + "='" + SqlValue(ObjectId) + "'", GlobalVars.ConfToken);
                if (TheImage.CanViewCollection && TheData.CanView)
                {
                    // ENT images all live under the single ImgMainPath of SEGENTITY, and each file
                    // is found by appending the row's name to it.
                    string ImagePath = TheImage.DataManager.GetValue("SELECT ImgMainPath FROM SEGENTITY").ToString();
                    if (string.IsNullOrEmpty(ImagePath))
                    {
                        throw new InvalidOperationException("The image path is not configured.");
                    }
                    // Adds a trailing separator of the style already used: "D:\Images" becomes
                    // "D:\Images\" and "srv/img" becomes "srv/img/". Without it, the appended file
                    // name would be glued onto the folder name.
                    if (!ImagePath.EndsWith("\\") && !ImagePath.EndsWith("/"))
                    {
                        if (ImagePath.Contains("/"))
                        {
                            ImagePath += "/";
                        }
                        else
                        {
                            ImagePath += "\\";
                        }
                    }

                    // The SEGIMAGE rows are keyed by ObjectId plus EntityName, and the stored
                    // EntityName is the TableTy value rather than ObjectName.
                    string Filter = "WHERE ObjectId = '" + SqlValue(ObjectId) + "' AND EntityName = '" + SqlValue(TheEntity["TableTy"]) + "'";
                    // Only one extra condition is applied, in this order: ImageId, then
                    // AdditionalWhere, then imageClassId. When ImageId is given, the other two are
                    // ignored.
                    if (!Util.IsNull(ImageId))
                    {
                        Filter = Filter + " AND ImageId = '" + SqlValue(ImageId) + "'";
                    }
                    else if (!Util.IsNull(AdditionalWhere))
                    {
                        Filter = Filter + " " + AdditionalWhere;
                    }
                    else if (!string.IsNullOrEmpty(imageClassId))
                    {
                        // ISNULL maps rows without a class to '0', so passing imageClassId "0"
                        // selects unclassified images.
                        Filter = Filter + " AND ISNULL(ImageClassId, '0')='" + SqlValue(imageClassId) + "'";
                    }


                    EntityCollection collection = new EntityCollection("SEGIMAGECollection", Filter, GlobalVars.ConfToken);

                    int Pointer = 0;
                    // The rows come from the TableData of the default edit-list template,
                    // requested with the arguments 0 and 100.
                    foreach (BaseCollection register in collection.GetDefaultEditListTemplate(0, 100).TableData)
                    {
                        ImageResult innerResults = new ImageResult();

                        innerResults.imageId = register["imageId"].ToString();
                        innerResults.objectName = register["objectName"].ToString();
                        innerResults.objectId = register["objectId"].ToString();
                        innerResults.name = register["name"].ToString();
                        innerResults.descrip = register["descrip"].ToString();
                        innerResults.classId = register["imageClassId"].ToString();
                        // One extra query per row fetches the class description. The class id is
                        // inserted unquoted, so it must be numeric for this query to run.
                        innerResults.classDescrip = Convert.ToString(TheImage.DataManager.GetValue(string.Format("SELECT ImageClassDescrip FROM SEGIMAGECLASS WHERE ImageClassId={0}", register["imageClassId"].ToString())));
                        innerResults.mainImage = Convert.ToBoolean(register["mainImage"].ToString());
                        // Convert.ToInt16 limits the order number to the short range, even though
                        // the field is Int32.
                        innerResults.orderNumber = Convert.ToInt16(register["orderNumber"].ToString());
                        // DeleteAfterDownload is false, so the link serves the stored image and
                        // leaves it in place.
                        Download download = new Download() { Path = ImagePath + register["name"].ToString(), DeleteAfterDownload = false };
                        download.ExpiredDate = DateTime.Now.AddHours(1);

                        // When mantenerExtImage is true, the link gets the stored file name
                        // through download.Name. Otherwise the name is left empty.
                        if (Convert.ToBoolean(TheEntity["mantenerExtImage"]))
                        {
                            download.Name = register["name"].ToString();
                        }
                        else
                        {
                            download.Name = string.Empty;
                        }

                        innerResults.path = download.GetLink();
                        // Grows the array by one on each row: a new array of Pointer+1 slots is
                        // allocated and the previous Pointer entries are copied in. After three
                        // rows the array has length 3 with the rows in read order.
                        ImageResult[] temp = theResults; theResults = new ImageResult[Pointer + 1]; if (temp != null) { Array.Copy(temp, theResults, Math.Min(Pointer + 1, temp.Length)); };
                        theResults.SetValue(innerResults, Pointer);
                        Pointer++;
                    }

                    return theResults;
                }
                else
                {
                    // The permission failure is reported inside the normal return shape, as a
                    // one-element array, so callers must test permissionError on element 0 and
                    // cannot rely on an empty array.
                    ImageResult innerResults = new ImageResult()
                    {
                        permissionError = true,
                        imageError = true
                    };
                    ImageResult[] temp = theResults;
                    theResults = new ImageResult[1];
                    if (temp != null)
                    { Array.Copy(temp, theResults, Math.Min(1, temp.Length)); };
                    theResults.SetValue(innerResults, 0);
                    return theResults;
                }


            }
            catch (Exception Ex)
            {
                // Logs as GetImages with the current user before wrapping. The error severity is
                // passed to the LocalizedException, not a message key.
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", ObjectName, ObjectId, "GetImages", "GetImages", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new Exceptions.LocalizedException(Ex, Exceptions.LocalizedException.SeverityTypes.Error);
            }


        }

        /// <summary>
        /// The FLX counterpart of GetImagesENT. Rows come from GENIMAGEFLX filtered by objectId and
        /// objectName. Each row carries its own ImagePath, which is mapped through MapImagePath
        /// instead of being joined to a shared root, and the link name can have the file's
        /// extension added.
        /// </summary>
        private static ImageResult[] GetImagesFLX(String ObjectId, string ObjectName, string ImageId = null, string AdditionalWhere = null, string imageClassId = "")
        {
            try
            {
                ImageResult[] theResults = new ImageResult[0];
                // Unlike the ENT branch, the view rights come from GENIMAGEFLX, while the
                // owning-record check works the same way.
                EntityObject TheImage = new EntityObject("GENIMAGEFLX", GlobalVars.ConfToken);
                EntityObject TheEntity = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(ObjectName) + "'", GlobalVars.ConfToken);
                EntityObject TheData = new EntityObject(ObjectName, TheEntity["TableTy"].ToString() + "='" + SqlValue(ObjectId) + "'", GlobalVars.ConfToken);

                if (TheImage.CanViewCollection && TheData.CanView)
                {
                    // Here objectName holds the ObjectName argument itself, not the TableTy value
                    // used by SEGIMAGE.
                    string Filter = "WHERE objectId = '" + SqlValue(ObjectId) + "' AND objectName = '" + SqlValue(ObjectName) + "'";
                    if (!Util.IsNull(ImageId))
                    {
                        Filter = Filter + " AND ImageId = '" + SqlValue(ImageId) + "'";
                    }
                    else if (!Util.IsNull(AdditionalWhere))
                    {
                        Filter = Filter + " " + AdditionalWhere;
                    }
                    else if (!string.IsNullOrEmpty(imageClassId))
                    {
                        Filter = Filter + " AND ISNULL(ImageClassId, '0')='" + SqlValue(imageClassId) + "'";
                    }


                    EntityCollection collection = new EntityCollection("GENIMAGEFLXCollection", Filter, GlobalVars.ConfToken);

                    int Pointer = 0;

                    foreach (BaseCollection register in collection.GetDefaultEditListTemplate(0, 100).TableData)
                    {
                        ImageResult innerResults = new ImageResult();

                        innerResults.imageId = register["ImageId"].ToString();
                        innerResults.objectName = register["ObjectName"].ToString();
                        innerResults.objectId = register["ObjectId"].ToString();
                        innerResults.name = register["Name"].ToString();
                        innerResults.descrip = register["descrip"].ToString();
                        innerResults.classId = Convert.ToString(register["ImageClassId"]);
                        // GENIMAGEFLX class ids are GUIDs, so the id is quoted and converted. A
                        // row with no class produces CONVERT of an empty string.
                        innerResults.classDescrip = Convert.ToString(collection.DataManager.GetValue(string.Format("SELECT Descrip FROM GENIMAGECLASSFLX WHERE ImageClassId=CONVERT(uniqueidentifier,'{0}')", Convert.ToString(register["ImageClassId"]))));
                        innerResults.mainImage = Convert.ToBoolean(register["MainImage"]);
                        innerResults.orderNumber = Convert.ToInt16(register["OrderNumber"]);
                        Download download = new Download()
                        {
                            Path = GlobalVars.ConfToken.MapImagePath(register["ImagePath"].ToString()),
                            DeleteAfterDownload = false
                        };
                        download.ExpiredDate = DateTime.Now.AddHours(1);

                        if (Convert.ToBoolean(TheEntity["mantenerExtImage"]))
                        {
                            string IncludeExt = string.Empty;

                            // Makes sure the link name carries the file's real extension. With
                            // Name "photo" and ImagePath "\img\photo.png" the link name becomes
                            // "photo.png", while a Name of "photo.PNG" is kept as is because the
                            // check ignores case.
                            if (register["Name"].ToString().EndsWith(register["ImagePath"].ToString().Substring(register["ImagePath"].ToString().LastIndexOf(".")), StringComparison.OrdinalIgnoreCase))
                            {
                                IncludeExt = register["Name"].ToString();
                            }
                            else
                            {
                                IncludeExt = register["Name"].ToString() + register["ImagePath"].ToString().Substring(register["ImagePath"].ToString().LastIndexOf("."));
                            }

                            download.Name = IncludeExt;
                        }
                        else
                        {
                            download.Name = string.Empty;
                        }

                        innerResults.path = download.GetLink();
                        ImageResult[] temp = theResults; theResults = new ImageResult[Pointer + 1]; if (temp != null) { Array.Copy(temp, theResults, Math.Min(Pointer + 1, temp.Length)); };
                        theResults.SetValue(innerResults, Pointer);
                        Pointer++;
                    }

                    return theResults;
                }
                else
                {
                    ImageResult innerResults = new ImageResult()
                    {
                        permissionError = true,
                        imageError = true
                    };
                    ImageResult[] temp = theResults;
                    theResults = new ImageResult[1];
                    if (temp != null)
                    { Array.Copy(temp, theResults, Math.Min(1, temp.Length)); };
                    theResults.SetValue(innerResults, 0);
                    return theResults;
                }


            }
            catch (Exception Ex)
            {
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", ObjectName, ObjectId, "GetImages", "GetImages", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                // The FLX read wraps errors with the message key ImageManager.Error.Get, not with
                // a severity.
                throw new Exceptions.LocalizedException(Ex, "ImageManager.Error.Get");
            }


        }

        /// <summary>
        /// Guarda una imagen del objeto
        /// </summary>
        /// <param name="ObjectName">ObjectName requerido</param>
        /// <param name="ObjectId">ObjectId requerido</param>
        /// <param name="Name">Nombre de la Imagen requerido</param>
        /// <param name="Base64">Formato Base64 de la Imagen requerido</param>
        /// <param name="IgnoreIfExists">Ignorar si el archivo existe (Default false)</param>
        /// <returns>ImageResult</returns>
        public static ImageResult SetImage(string ObjectName, string ObjectId, string Name, string Base64, bool IgnoreIfExists = false, ConfToken ConfToken = null, string imageClassId = "", string creationDate = "", string LastProcessName = null, string LastAfterProcessName = null)
        {
            // Routes by TypeTable as GetImages does. When no ConfToken is supplied,
            // GlobalVars.ConfToken is used.
            var stu = GetTableType(ObjectName);
            if (stu.Typetable == "entity")
            {
                // The FLX path always receives a null Descrip, which SetImageFLX turns into an
                // empty string.
                return SetImageFLX(ObjectName, ObjectId, Name, Base64, IgnoreIfExists, ConfToken ?? GlobalVars.ConfToken, imageClassId, creationDate, null, LastProcessName, LastAfterProcessName);
            }
            else
            {
                // The ENT path also receives stu.Entity, the lower-cased TableTy, which becomes
                // the objectName of the new SEGIMAGE row.
                return SetImageENT(ObjectName, stu.Entity, ObjectId, Name, Base64, IgnoreIfExists, ConfToken ?? GlobalVars.ConfToken, imageClassId, LastProcessName, LastAfterProcessName);
            }

        }
        /// <summary>
        /// Saves one base64 image for a record in the GENIMAGEFLX store, with everything running
        /// inside startImpersonation. The steps are: the before-insert chain, the permission
        /// checks, extension and size validation, building the target folder, choosing a free file
        /// name, writing the file, inserting the row through the InsertFLeXYImage procedure, and
        /// the after-insert chain. If the insert fails, the file is deleted. When
        /// LastAfterProcessName is given, only the after chain runs.
        /// </summary>
        public static ImageResult SetImageFLX(string ObjectName, string ObjectId, string Name, string Base64, bool IgnoreIfExists = false, ConfToken ConfToken = null, string imageClassId = "", string creationDate = "", string Descrip = "", string LastProcessName = null, string LastAfterProcessName = null)
        {
            string TheName = Name;

            string TheBase64 = Base64;

            string Extension = "";
            string AlterName;
            Impersonate TheImpersonate = new Impersonate();
            EntityObject TheEntityFLX, TheEntity, TheData;

            ImageResult Errors = new ImageResult();
            // Matches every character other than word characters and - @ . $ ( ). These are
            // removed from the base file name, so "my photo!.PNG" becomes the base "myphoto" with
            // extension ".png".
            Regex regex = new Regex("[^\\w\\-\\@\\.\\$\\(\\)]");
            int Pointer = 0;
            byte[] data;
            string strId, strPath;
            BaseCollection theRow = new BaseCollection();
            DataTable retValue = new DataTable();
            // The delegate captures all the locals above and assigns the entity objects itself.
            // Every database and file step therefore happens under the impersonation started
            // below.
            Func<object> call = delegate ()
            {
                TheEntityFLX = new EntityObject("GENIMAGEFLX", ConfToken);
                TheEntity = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(ObjectName) + "'", ConfToken);
                TheData = new EntityObject(ObjectName, TheEntity["TableTy"].ToString() + "='" + SqlValue(ObjectId) + "'", ConfToken);
                // The GENIMAGEFLX configuration supplies the BeforeInsert, AfterInsert,
                // InsertProcessName and InsertType settings that drive the process chains.
                ObjectSettings tmp = TheEntityFLX.Configuration;

                #region Permisos Insert
                // The before chain is skipped when resuming an after chain. A call carrying
                // LastAfterProcessName has already passed this stage and written its file.
                if (Util.IsBlank(LastAfterProcessName))
                {
                    // Runs when a BeforeInsert process exists and the insert type is Standard or
                    // ERPStoredProcedure, or whenever an InsertProcessName is set, whatever the
                    // type.
                    if ((!Util.IsBlank(tmp.BeforeInsert) & (tmp.InsertType == ObjectSettings.eUpdateType.Standard | tmp.InsertType == ObjectSettings.eUpdateType.ERPStoredProcedure)) || !Util.IsBlank(tmp.InsertProcessName))
                    {
                        ProcessManager.ProcessHelper tmpHelper;
                        ProcessManager pm;
                        // Without an InsertProcessName the BeforeInsert chain runs and is given
                        // LastProcessName. With one, the chain runs from the process after
                        // LastProcessName up to the insert process itself.
                        if (Util.IsBlank(tmp.InsertProcessName))
                        {
                            // The process manager is built with Web.GlobalVars.ConfToken, not with
                            // the ConfToken passed to this method.
                            pm = new ProcessManager(tmp.BeforeInsert, Web.GlobalVars.ConfToken);
                            tmpHelper = pm.runProcessChain(TheEntityFLX, null, LastProcessName, true);
                        }
                        else
                        {
                            pm = new ProcessManager(tmp.InsertProcessName, Web.GlobalVars.ConfToken);
                            tmpHelper = pm.runProcessChainFromUntil(TheEntityFLX, null, pm.getNextProcess(LastProcessName), tmp.InsertProcessName);
                        }

                        // A failed chain stops the save before any file is written, and is
                        // reported as a permission error.
                        if (!tmpHelper.Success)
                        {
                            Errors.permissionError = true;
                            return Errors;
                        }

                        // JavaScript from a chain pauses the save. The caller gets jsCode and
                        // lastProcessName and can call again with that name to continue.
                        if (!Util.IsBlank(tmpHelper.JSCode))
                        {
                            Errors.lastProcessName = tmpHelper.LastProcessName;
                            Errors.jsCode = tmpHelper.JSCode;
                            return Errors;
                        }

                    }

                }
                #endregion

                // Requires insert rights on GENIMAGEFLX and view rights on the owning record.
                // Otherwise both flags are set and nothing is written or run.
                if (TheEntityFLX.CanInsert && TheData.CanView)
                {

                    #region Prep-Image
                    if (Util.IsBlank(LastAfterProcessName))
                    {
                        // imgext is a pipe-separated list such as ".jpg|.png"; it is lower-cased
                        // so it can be compared with the lower-cased extension. A single "*"
                        // allows every extension.
                        string ImageExtensions = Convert.ToString(TheEntityFLX.DataManager.GetValue(string.Format("SELECT imgext FROM GENENTITY WHERE EntityName = '{0}'", SqlValue(ObjectName))));
                        string[] allowedExtensions = ImageExtensions.ToLower().Split(new char[] { '|' });
                        // A name without a dot defaults the extension to ".jpg" and keeps the name
                        // unchanged, without the character filter. A blank name becomes
                        // "Image.JPG", to which ".jpg" is still appended later.
                        if (TheName.LastIndexOf(".") == -1)
                        {
                            Extension = ".jpg";
                            if (Util.IsBlank(TheName))
                            {
                                TheName = "Image.JPG";

                            }
                            AlterName = TheName;
                        }
                        else
                        {
                            Extension = TheName.Substring(TheName.LastIndexOf(".")).ToLower();
                            TheName = regex.Replace(TheName.Substring(0, TheName.LastIndexOf(".")), "");
                            AlterName = TheName;
                        }

                        if (allowedExtensions.Contains(Extension) || ImageExtensions == "*")
                        {
                            // Estimates the decoded size as three quarters of the base64 length,
                            // in MB. For example, 2,796,204 characters give 2,097,153 bytes, about
                            // 2.000001 MB, which exceeds a limit of 2 and throws before any
                            // decoding.
                            if (!Util.IsBlank(TheEntity["limImagesSize"]) && (TheBase64.Length * 3d / 4d / 1048576d) > int.Parse(TheEntity["limImagesSize"].ToString()))
                            {
                                throw new Exception(new Localization.Translator().Translate("ImageManager.SizeExceded", Localization.eTranslation_Areas.UIJavaScript) + ". " + TheEntity["limImagesSize"].ToString() + " MB");
                            }
                            // Decoding happens only after the size check. Malformed base64 throws
                            // a FormatException, which the outer catch logs.
                            data = Convert.FromBase64String(TheBase64);
                            // FLX entities have their own ImgMainPath in GENENTITY. An empty value
                            // makes the save fail with imageError and no exception.
                            strId = Convert.ToString(TheEntityFLX.DataManager.GetValue(string.Format("SELECT ImgMainPath FROM GENENTITY WHERE EntityName='{0}'", SqlValue(ObjectName))));

                            if (strId.Length > 0)
                            {
                                // Adds a trailing separator matching the path's style, so the
                                // later file name and ObjectId segments join correctly.
                                if (!strId.EndsWith("\\") && !strId.EndsWith("/"))
                                {
                                    if (strId.Contains("/"))
                                    {
                                        strId = strId + "/";
                                    }
                                    else
                                    {
                                        strId = strId + "\\";
                                    }
                                }

                                // Gives the path a leading root: "Images\" becomes "\Images\" and
                                // "srv/img/" becomes "//srv/img/". Paths already starting with a
                                // backslash or "//" are left alone.
                                if (!strId.StartsWith("\\") && !strId.StartsWith("//"))
                                {
                                    if (strId.Contains("/"))
                                    {
                                        strId = "//" + strId;
                                    }
                                    else
                                    {
                                        strId = "\\" + strId;
                                    }
                                }


                                // With limImageDir set, each record gets its own subfolder named
                                // after ObjectId. Ids containing a slash or backslash, or equal to
                                // "." or "..", are refused with imageError before any folder is
                                // created.
                                if (Convert.ToBoolean(TheEntity["limImageDir"]))
                                {
                                    if (!Util.IsNull(ObjectId) && (ObjectId.IndexOfAny(new[] { '/', '\\' }) != -1 || ObjectId == "." || ObjectId == ".."))
                                    {
                                        Errors.imageError = true;
                                        return Errors;
                                    }
                                    if (strId.Contains("/"))
                                    {
                                        strId = strId + ObjectId + "/";
                                    }
                                    else
                                    {
                                        strId = strId + ObjectId + "\\";
                                    }
                                }

                                // The folder text goes through the owning record's ParseString
                                // (with false). Its result is the path that is mapped, created and
                                // stored.
                                strId = TheData.ParseString(strId, false);

                                // Folders are created on demand, so the first image of a record
                                // also creates its folder.
                                if (!Directory.Exists(ConfToken.MapImagePath(strId)))
                                {
                                    Directory.CreateDirectory(ConfToken.MapImagePath(strId));
                                }

                                // Finds a free file name by adding a counter: if "photo.jpg" and
                                // "photo_1.jpg" exist, the file is saved as "photo_2.jpg". With
                                // IgnoreIfExists, the first collision returns without writing or
                                // inserting, and imageError is false.
                                while (System.IO.File.Exists(ConfToken.MapImagePath(strId + AlterName + Extension)))
                                {
                                    if (IgnoreIfExists)
                                    {
                                        Errors.imageError = false;
                                        return Errors;
                                    }
                                    Pointer++;
                                    AlterName = TheName + "_" + Pointer.ToString();
                                }

                                // RotateAndDeleteExif is best effort. If it throws, the decoded
                                // bytes are saved unchanged.
                                try
                                {
                                    data = Util.RotateAndDeleteExif(data, Extension);
                                }
                                catch { }

                                strPath = strId + AlterName + Extension;
                                // The row stores the unmapped strPath, while the disk write uses
                                // its mapped form. Readers must map ImagePath again, as
                                // GetImagesFLX does.
                                System.IO.File.WriteAllBytes(ConfToken.MapImagePath(strPath), data);

                                if (System.IO.File.Exists(ConfToken.MapImagePath(strPath)))
                                {
                                    // Class fallback: the caller's id first, then the entity's
                                    // ImageDefaultClass, then the literal "4".
                                    if (string.IsNullOrEmpty(imageClassId))
                                    {
                                        imageClassId = TheEntity["ImageDefaultClass"].ToString();
                                        if (string.IsNullOrEmpty(imageClassId))
                                        {
                                            imageClassId = "4";
                                        }
                                    }

                                    if (Util.IsBlank(creationDate))
                                    {
                                        // A missing creation date defaults to the server's current
                                        // time, formatted by DateTime.ToString in the current
                                        // culture.
                                        creationDate = DateTime.Now.ToString();
                                    }

                                    if (Util.IsBlank(Descrip))
                                        Descrip = "";

                                    theRow.Add("ObjectName", ObjectName);
                                    theRow.Add("ObjectId", ObjectId);
                                    theRow.Add("Name", AlterName);
                                    theRow.Add("descrip", Descrip);
                                    theRow.Add("ImagePath", strPath);
                                    theRow.Add("ImageClassId", imageClassId);
                                    theRow.Add("CreationDate", creationDate);

                                    // Inserts through the InsertFLeXYImage stored procedure. The
                                    // rows it returns fill the result, and if more than one comes
                                    // back, the last one wins.
                                    if (TheEntityFLX.DataManager.ExecuteStoredResult("InsertFLeXYImage", theRow, ref retValue))
                                    {
                                        foreach (DataRow dr in retValue.Rows)
                                        {
                                            Errors.imageId = dr["ImageId"].ToString();
                                            Errors.objectName = dr["ObjectName"].ToString();
                                            Errors.objectId = dr["ObjectId"].ToString();
                                            Errors.name = dr["Name"].ToString();
                                            Errors.descrip = dr["descrip"].ToString();
                                            Errors.classId = Convert.ToString(dr["ImageClassId"]);
                                            Errors.classDescrip = Convert.ToString(TheEntityFLX.DataManager.GetValue(string.Format("SELECT Descrip FROM GENIMAGECLASSFLX WHERE ImageClassId=CONVERT(uniqueidentifier,'{0}')", Convert.ToString(dr["ImageClassId"]))));
                                            Errors.mainImage = Convert.ToBoolean(dr["MainImage"]);
                                            Errors.orderNumber = Convert.ToInt16(dr["OrderNumber"]);
                                            Download download = new Download()
                                            {
                                                Path = ConfToken.MapImagePath(dr["ImagePath"].ToString()),
                                                DeleteAfterDownload = false
                                            };
                                            download.ExpiredDate = DateTime.Now.AddHours(1);
                                            Errors.path = download.GetLink();
                                            Errors.imageError = false;
                                        }
                                    }
                                    else
                                    {
                                        // A failed insert removes the file just written, so no
                                        // file is left on disk without a row.
                                        if (System.IO.File.Exists(ConfToken.MapImagePath(strPath)))
                                        {
                                            System.IO.File.Delete(ConfToken.MapImagePath(strPath));
                                        }
                                        Errors.imageError = true;
                                    }
                                }
                                else
                                {
                                    Errors.imageError = true;
                                }
                            }
                            else
                            {
                                Errors.imageError = true;
                            }

                        }
                        else
                        {
                            throw new Exceptions.LocalizedException("ImageManager.NotAuthorizedExtension", Exceptions.LocalizedException.SeverityTypes.Error);
                        }
                    }
                    #endregion

                    #region Permisos After Insert
                    // The after chain runs whenever the configuration asks for it: after a fresh
                    // save, and also when resuming with LastAfterProcessName, where the save
                    // region above was skipped.
                    if ((!Util.IsBlank(tmp.AfterInsert) & (tmp.InsertType == ObjectSettings.eUpdateType.Standard | tmp.InsertType == ObjectSettings.eUpdateType.ERPStoredProcedure)) || !Util.IsBlank(tmp.InsertProcessName))
                    {
                        ProcessManager.ProcessHelper tmpHelper;
                        ProcessManager pm;
                        if (Util.IsBlank(tmp.InsertProcessName))
                        {
                            pm = new ProcessManager(tmp.AfterInsert, Web.GlobalVars.ConfToken);
                            tmpHelper = pm.runProcessChain(TheEntityFLX, null, LastAfterProcessName, true);
                        }
                        else
                        {
                            pm = new ProcessManager(tmp.InsertProcessName, Web.GlobalVars.ConfToken);
                            // With an InsertProcessName, the after part starts at the process
                            // following the insert process, or following LastAfterProcessName when
                            // resuming. If there is no next process, a successful empty helper
                            // takes its place.
                            string next = null;
                            if (Util.IsBlank(LastAfterProcessName))
                            {
                                next = pm.getNextProcess(tmp.InsertProcessName);
                            }
                            else
                            {
                                next = pm.getNextProcess(LastAfterProcessName);
                            }
                            if (!Util.IsBlank(next))
                            {
                                tmpHelper = pm.runProcessChainFromUntil(TheEntityFLX, null, next);
                            }
                            else
                            {
                                tmpHelper = new ProcessManager.ProcessHelper();
                                tmpHelper.Success = true;
                            }
                        }

                        // Unlike the before chain, a failed after chain does not undo the saved
                        // file or row. It only flags permissionError on the result.
                        if (!tmpHelper.Success)
                        {
                            Errors.permissionError = true;
                        }
                        else if (!Util.IsBlank(tmpHelper.JSCode))
                        {
                            Errors.lastAfterProcessName = tmpHelper.LastProcessName;
                            Errors.jsCode = tmpHelper.JSCode;
                        }
                    }
                    #endregion
                }
                else
                {
                    Errors.imageError = true;
                    Errors.permissionError = true;
                }
                return Errors;
            };

            try
            {
                // Runs the whole save under impersonation and casts the delegate's return value
                // back to ImageResult.
                return (ImageResult)TheImpersonate.startImpersonation(call);
            }
            catch (Exception Ex)
            {
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", ObjectName, ObjectId, "SetImage", "SetImage", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw Ex;
            }
        }

        /// <summary>
        /// Saves one base64 image into the SEGIMAGE store. Validation and the before chain run
        /// first. Then, under thisLock and an open transaction, it computes the order number and
        /// main flag, writes the file through an impersonated delegate, inserts the row, and
        /// commits. The finally block rolls back any transaction still open, whether an exception
        /// was thrown or the insert failed.
        /// </summary>
        private static ImageResult SetImageENT(string ObjectName, string Entity, string ObjectId, string Name, string Base64, bool IgnoreIfExists = false, ConfToken ConfToken = null, string imageClassId = "", string LastProcessName = null, string LastAfterProcessName = null)
        {
            bool IgnoreIfExists2 = IgnoreIfExists;

            string TheName = Name;

            Impersonate TheImpersonate = new Impersonate();
            string Extension = "";
            string AlterName = "";
            string strId = "";
            byte[] data = null;
            int Pointer = 0;
            // Holds SEGIMAGE's DataManager so the finally block can roll back a transaction that
            // is still open.
            DataManager ImageManager = null;
            EntityObject TheEntity, TheFormData, TheData;
            Regex regex = new Regex("[^\\w\\-\\@\\.\\$\\(\\)]");
            ImageResult Errors = new ImageResult();

            // Only the file write is impersonated here. The delegate relies on strId, AlterName,
            // Extension and data being set before it is called, and it leaves strId holding the
            // full path of the written file.
            Func<object> call = delegate ()
            {
                if (!Directory.Exists(strId))
                {
                    Directory.CreateDirectory(strId);
                }

                // Adds "_1", "_2" and so on to the base name until the file name is free. With
                // IgnoreIfExists the delegate returns Errors instead of true, but the method goes
                // on to insert the row.
                while (System.IO.File.Exists(strId + AlterName + Extension))
                {
                    if (IgnoreIfExists2)
                    {
                        Errors.imageError = false;
                        return Errors;
                    }
                    Pointer++;
                    AlterName = TheName + "_" + Pointer.ToString();
                }

                strId = strId + AlterName + Extension;
                try
                {
                    data = Util.RotateAndDeleteExif(data, Extension);
                }
                catch { }
                System.IO.File.WriteAllBytes(strId, data);
                return true;
            };

            try
            {
                TheEntity = new EntityObject("SEGIMAGE", ConfToken);
                TheFormData = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(ObjectName) + "'", ConfToken);
                TheData = new EntityObject(ObjectName, TheFormData["TableTy"].ToString() + "='" + SqlValue(ObjectId) + "'", ConfToken);
                ImageManager = TheEntity.DataManager;
                ObjectSettings tmp = TheEntity.Configuration;

                #region Permisos Insert
                // The before chain is skipped when resuming an after chain, using the same rules
                // as SetImageFLX.
                if (Util.IsBlank(LastAfterProcessName))
                {
                    if ((!Util.IsBlank(tmp.BeforeInsert) & (tmp.InsertType == ObjectSettings.eUpdateType.Standard | tmp.InsertType == ObjectSettings.eUpdateType.ERPStoredProcedure)) || !Util.IsBlank(tmp.InsertProcessName))
                    {
                        ProcessManager.ProcessHelper tmpHelper;
                        ProcessManager pm;
                        if (Util.IsBlank(tmp.InsertProcessName))
                        {
                            pm = new ProcessManager(tmp.BeforeInsert, Web.GlobalVars.ConfToken);
                            tmpHelper = pm.runProcessChain(TheEntity, null, LastProcessName, true);
                        }
                        else
                        {
                            pm = new ProcessManager(tmp.InsertProcessName, Web.GlobalVars.ConfToken);
                            tmpHelper = pm.runProcessChainFromUntil(TheEntity, null, pm.getNextProcess(LastProcessName), tmp.InsertProcessName);
                        }

                        if (!tmpHelper.Success)
                        {
                            Errors.permissionError = true;
                            return Errors;
                        }

                        if (!Util.IsBlank(tmpHelper.JSCode))
                        {
                            Errors.lastProcessName = tmpHelper.LastProcessName;
                            Errors.jsCode = tmpHelper.JSCode;
                            return Errors;
                        }

                    }

                }
                #endregion

                if (TheEntity.CanInsert && TheData.CanView)
                {
                    #region ProcessLogic
                    // When resuming with LastAfterProcessName, the whole save is skipped and only
                    // the after chain below runs.
                    if (Util.IsBlank(LastAfterProcessName))
                    {
                        string imgext = Convert.ToString(TheFormData.DataManager.GetValue(string.Format("SELECT imgext FROM GENENTITY WHERE EntityName = '{0}'", SqlValue(ObjectName))));
                        string[] imgexts = imgext.ToLower().Split(new char[] { '|' });
                        if (TheName.LastIndexOf(".") == -1)
                        {
                            Extension = ".jpg";
                            if (Util.IsBlank(TheName))
                            {
                                TheName = "Image.JPG";

                            }
                            AlterName = TheName;
                        }
                        else
                        {
                            Extension = TheName.Substring(TheName.LastIndexOf(".")).ToLower();
                            TheName = regex.Replace(TheName.Substring(0, TheName.LastIndexOf(".")), "");
                            AlterName = TheName;
                        }

                        if (imgexts.Contains(Extension) || imgext == "*")
                        {
                            // The same three-quarters estimate as in SetImageFLX: the base64
                            // length times 3/4, divided by 1,048,576, is compared with
                            // limImagesSize in MB.
                            if (!Util.IsBlank(TheFormData["limImagesSize"]) && (Base64.Length * 3d / 4d / 1048576d) > int.Parse(TheFormData["limImagesSize"].ToString()))
                            {
                                throw new Exception(new Localization.Translator().Translate("ImageManager.SizeExceded", Localization.eTranslation_Areas.UIJavaScript) + ". " + TheFormData["limImagesSize"].ToString() + " MB");
                            }
                            Pointer = 0;
                            data = Convert.FromBase64String(Base64);

                            // Serializes numbering and insertion in this process. Without it, two
                            // concurrent saves could both read the same MAX(orderNumber) and both
                            // claim to be the first main image.
                            lock (thisLock)
                            {
                                ImageManager.BeginTrans();
                                // The next position is one past the highest: existing positions 1,
                                // 2, 3 give 4, and an object with no images gets 1.
                                int orderNumber = int.Parse(ImageManager.GetValue("SELECT ISNULL(MAX(orderNumber), 0) + 1 FROM SEGIMAGE WHERE objectId = '" + SqlValue(ObjectId) + "' AND objectName = '" + SqlValue(Entity) + "'").ToString());
                                // Counts the main images already present, so the first image saved
                                // for an object becomes its main image.
                                int mainImages = int.Parse(ImageManager.GetValue("SELECT COUNT(1) FROM SEGIMAGE WHERE objectId = '" + SqlValue(ObjectId) + "' AND objectName = '" + SqlValue(Entity) + "' AND mainImage = 1").ToString());
                                strId = ImageManager.GetValue("SELECT ImgMainPath FROM SEGENTITY").ToString();
                                if (string.IsNullOrEmpty(strId))
                                {
                                    throw new InvalidOperationException("The image path is not configured.");
                                }

                                // Class fallback: the caller's id, then ImageDefaultClass, then
                                // "4". It must parse as an int for the insert below.
                                if (string.IsNullOrEmpty(imageClassId))
                                {
                                    imageClassId = TheFormData["ImageDefaultClass"].ToString();
                                    if (string.IsNullOrEmpty(imageClassId))
                                    {
                                        imageClassId = "4";
                                    }
                                }

                                try
                                {
                                    if (!strId.EndsWith("\\") && !strId.EndsWith("/"))
                                    {
                                        if (strId.Contains("/"))
                                        {
                                            strId = strId + "/";
                                        }
                                        else
                                        {
                                            strId = strId + "\\";
                                        }
                                    }
                                    // Runs the folder creation, name choice and file write. Any
                                    // failure inside is rethrown as "could not be saved", and the
                                    // finally block then rolls the transaction back.
                                    TheImpersonate.startImpersonation(call);
                                }
                                catch (Exception Ex)
                                {
                                    throw new InvalidOperationException("The image file could not be saved.", Ex);
                                }

                                TheEntity["objectName"] = Entity;
                                TheEntity["name"] = AlterName + Extension;
                                TheEntity["objectId"] = ObjectId;
                                TheEntity["orderNumber"] = orderNumber;
                                TheEntity["descrip"] = "";
                                // SEGIMAGE stores the class as an integer, so a non-numeric
                                // imageClassId makes int.Parse throw here.
                                TheEntity["imageClassId"] = int.Parse(imageClassId);
                                if (mainImages == 0)
                                {
                                    TheEntity["mainImage"] = 1;
                                }
                                else
                                {
                                    TheEntity["mainImage"] = 0;
                                }

                                // The transaction is committed only after a successful insert.
                                // Every other path out of the lock leaves it to the rollback in
                                // finally.
                                if (TheEntity.Insert(true, null, null, true))
                                {
                                    if (ImageManager.InTrans)
                                    {
                                        ImageManager.CommitTrans();
                                    }
                                    // strId now holds the full path of the written file, so the
                                    // link points straight at it.
                                    Download download = new Download()
                                    {
                                        Path = strId,
                                        DeleteAfterDownload = false,
                                        ExpiredDate = DateTime.Now.AddHours(1)
                                    };
                                    Errors.path = download.GetLink();
                                    Errors.name = AlterName + Extension;
                                    Errors.imageId = TheEntity["imageId"].ToString();
                                    Errors.objectName = Entity;
                                    Errors.objectId = ObjectId;
                                    Errors.descrip = "";
                                    Errors.classId = TheEntity["imageClassId"].ToString();
                                    // Reads the class description inside the lock, after the
                                    // commit, with the numeric id unquoted.
                                    Errors.classDescrip = Convert.ToString(ImageManager.GetValue(string.Format("SELECT ImageClassDescrip FROM SEGIMAGECLASS WHERE ImageClassId={0}", TheEntity["imageClassId"].ToString())));
                                    Errors.mainImage = Convert.ToBoolean(TheEntity["mainImage"]);
                                    Errors.orderNumber = orderNumber;
                                }
                                else
                                {
                                    if (System.IO.File.Exists(strId + AlterName + Extension))
                                    {
                                        System.IO.File.Delete(strId + AlterName + Extension);
                                    }
                                    Errors.imageError = true;
                                    return Errors;
                                }
                            }
                        }
                        else
                        {
                            throw new Exceptions.LocalizedException("ImageManager.NotAuthorizedExtension", Exceptions.LocalizedException.SeverityTypes.Error);
                        }
                    }
                    #endregion

                    #region Permisos After Insert
                    // Runs the after chain, using the same rules and resume logic as SetImageFLX,
                    // including on a resumed call where the save was skipped.
                    if ((!Util.IsBlank(tmp.AfterInsert) & (tmp.InsertType == ObjectSettings.eUpdateType.Standard | tmp.InsertType == ObjectSettings.eUpdateType.ERPStoredProcedure)) || !Util.IsBlank(tmp.InsertProcessName))
                    {
                        ProcessManager.ProcessHelper tmpHelper;
                        ProcessManager pm;
                        if (Util.IsBlank(tmp.InsertProcessName))
                        {
                            pm = new ProcessManager(tmp.AfterInsert, Web.GlobalVars.ConfToken);
                            tmpHelper = pm.runProcessChain(TheEntity, null, LastAfterProcessName, true);
                        }
                        else
                        {
                            pm = new ProcessManager(tmp.InsertProcessName, Web.GlobalVars.ConfToken);
                            string next = null;
                            if (Util.IsBlank(LastAfterProcessName))
                            {
                                next = pm.getNextProcess(tmp.InsertProcessName);
                            }
                            else
                            {
                                next = pm.getNextProcess(LastAfterProcessName);
                            }
                            if (!Util.IsBlank(next))
                            {
                                tmpHelper = pm.runProcessChainFromUntil(TheEntity, null, next);
                            }
                            else
                            {
                                tmpHelper = new ProcessManager.ProcessHelper();
                                tmpHelper.Success = true;
                            }
                        }

                        if (!tmpHelper.Success)
                        {
                            Errors.permissionError = true;
                        }
                        else if (!Util.IsBlank(tmpHelper.JSCode))
                        {
                            Errors.lastAfterProcessName = tmpHelper.LastProcessName;
                            Errors.jsCode = tmpHelper.JSCode;
                        }
                    }
                    #endregion
                }
                else
                {
                    Errors.imageError = true;
                    Errors.permissionError = true;
                }
                return Errors;
            }
            catch (Exception Ex)
            {
                // Logs with the user of the ConfToken passed in, not GlobalVars, and wraps the
                // error with the Error severity.
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", ObjectName, ObjectId, "SetImage", "SetImage", ConfToken.UserSecurity.UserName, ConfToken.UserSecurity.UserId);
                throw new Exceptions.LocalizedException(Ex, Exceptions.LocalizedException.SeverityTypes.Error);
            }

            finally
            {
                // The rollback runs only if a transaction is still open. After a commit InTrans is
                // false, so a saved image is not undone here.
                if (ImageManager != null)
                {
                    if (ImageManager.InTrans)
                    {
                        ImageManager.RollbackTrans();
                    }

                }
            }
        }

        /// <summary>
        /// Routes by TypeTable. The FLX branch needs only the image id, because the row records its
        /// own object name.
        /// </summary>
        public static ImageResult RemoveImage(String ImageId, string ObjectName, string LastProcessName = null, string LastAfterProcessName = null)
        {
            var stu = GetTableType(ObjectName);
            if (stu.Typetable == "entity")
            {
                return RemoveImageFLX(ImageId, LastProcessName, LastAfterProcessName);
            }

            return RemoveImageENT(ImageId, ObjectName, LastProcessName, LastAfterProcessName);
        }

        /// <summary>
        /// Deletes one GENIMAGEFLX image under impersonation. It runs the delete chain up to
        /// DeleteProcessName, checks CanDelete, and deletes the row through the
        /// GetRecordToDeleteSeg procedure. The file is removed only when no other row still points
        /// at it, and then the rest of the delete chain runs.
        /// </summary>
        private static ImageResult RemoveImageFLX(String ImageId, string LastProcessName = null, string LastAfterProcessName = null)
        {
            string Imageid = ImageId;


            Impersonate TheImpersonate = new Impersonate();

            Func<object> call = delegate ()
            {
                ImageResult Errors = new ImageResult();
                // Loads the image by GUID. Its ObjectName then selects the GENENTITY row, so the
                // caller's object name is not needed here.
                EntityObject GENImage = new EntityObject("GENIMAGEFLX", string.Format("WHERE ImageId = CONVERT(UNIQUEIDENTIFIER,'{0}')", SqlValue(Imageid)), GlobalVars.ConfToken);
                EntityObject TheData = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(GENImage["ObjectName"]) + "'", GlobalVars.ConfToken);

                ObjectSettings tmp = GENImage.Configuration;
                #region Procesos
                // Before-delete processing runs only on a first call; a call resuming with
                // LastAfterProcessName goes straight to the remainder of the chain.
                if (Util.IsBlank(LastAfterProcessName))
                {
                    if (!Util.IsBlank(tmp.DeleteProcessName))
                    {
                        ProcessManager.ProcessHelper tmpHelper;
                        ProcessManager pm = new ProcessManager(tmp.DeleteProcessName, Web.GlobalVars.ConfToken);

                        // Runs from the process after LastProcessName up to the delete process
                        // itself. A failure returns permissionError; JavaScript returns jsCode and
                        // lastProcessName so the call can be resumed.
                        tmpHelper = pm.runProcessChainFromUntil(GENImage, null, pm.getNextProcess(LastProcessName), tmp.DeleteProcessName);

                        if (!tmpHelper.Success)
                        {
                            Errors.permissionError = true;
                            return Errors;
                        }

                        if (!Util.IsBlank(tmpHelper.JSCode))
                        {
                            Errors.lastProcessName = tmpHelper.LastProcessName;
                            Errors.jsCode = tmpHelper.JSCode;
                            return Errors;
                        }
                    }
                }
                #endregion

                if (GENImage.CanDelete)
                {
                    #region Logica
                    string path;
                    if (Util.IsBlank(LastAfterProcessName))
                    {
                        path = GENImage["ImagePath"].ToString();
                        BaseCollection theRow = new BaseCollection();
                        // Guid.Parse throws on a malformed id. The exception is logged and
                        // rethrown as ImageManager.error.remove.
                        theRow.Add("ImageId", Guid.Parse(Imageid));
                        DataTable retVal = new DataTable();
                        if (GENImage.DataManager.ExecuteStoredResult("GetRecordToDeleteSeg", theRow, ref retVal))
                        {
                            foreach (DataRow dr in retVal.Rows)
                            {
                                Errors.imageId = dr["ImageId"].ToString();
                                Errors.imageError = false;
                            }

                            // Several rows may share one ImagePath, so the file is deleted only
                            // when the count of rows using it has dropped to 0 and the file still
                            // exists.
                            if ((Int32)(GENImage.DataManager.GetValue("SELECT COUNT(1) FROM GENImageFLX WHERE imagePath = '" + SqlValue(path) + "'")) == 0 && System.IO.File.Exists(GlobalVars.ConfToken.MapImagePath(path)))
                            {
                                System.IO.File.Delete(GlobalVars.ConfToken.MapImagePath(path));
                            }
                        }
                        else
                        {
                            Errors.imageError = true;
                            return Errors;
                        }
                    }
                    #endregion

                    #region Procesos
                    // Continues with the process after the delete process, or after
                    // LastAfterProcessName when resuming. A missing next process counts as
                    // success.
                    if (!Util.IsBlank(tmp.DeleteProcessName))
                    {
                        ProcessManager.ProcessHelper tmpHelper;
                        ProcessManager pm = new ProcessManager(tmp.DeleteProcessName, Web.GlobalVars.ConfToken);
                        string next = null;
                        if (Util.IsBlank(LastAfterProcessName))
                        {
                            next = pm.getNextProcess(tmp.DeleteProcessName);
                        }
                        else
                        {
                            next = pm.getNextProcess(LastAfterProcessName);
                        }
                        if (!Util.IsBlank(next))
                        {
                            tmpHelper = pm.runProcessChainFromUntil(GENImage, null, next);
                        }
                        else
                        {
                            tmpHelper = new ProcessManager.ProcessHelper();
                            tmpHelper.Success = true;
                        }

                        if (!tmpHelper.Success)
                        {
                            Errors.permissionError = true;
                        }
                        else if (!Util.IsBlank(tmpHelper.JSCode))
                        {
                            Errors.lastAfterProcessName = tmpHelper.LastProcessName;
                            Errors.jsCode = tmpHelper.JSCode;
                        }
                    }
                    #endregion

                    return Errors;
                }
                else
                {
                    Errors.imageError = true;
                    Errors.permissionError = true;
                    return Errors;
                }

            };


            try
            {
                // The delegate's ImageResult is cast back, and any exception thrown inside is
                // logged against GENIMAGEFLX and the image id.
                return (ImageResult)TheImpersonate.startImpersonation(call);
            }
            catch (Exception Ex)
            {
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", "GENIMAGEFLX", Imageid, "RemoveImage", "RemoveImage", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new Exceptions.LocalizedException(Ex, "ImageManager.error.remove");
            }
        }

        /// <summary>
        /// Deletes one SEGIMAGE image under impersonation. If it was the main image, it is unmarked
        /// and the main flag moves to another image. The row is deleted through SEGImage.Delete,
        /// which runs its own chains with the last-process names. The later order numbers are moved
        /// up by one, and then the file under ImgMainPath is removed.
        /// </summary>
        private static ImageResult RemoveImageENT(String ImageId, string ObjectName, string LastProcessName = null, string LastAfterProcessName = null)
        {
            string TheImageId = ImageId;


            Impersonate TheImpersonate = new Impersonate();
            DataManager TheDataManager = null;

            Func<object> call = delegate ()
            {
                ImageResult Errors = new ImageResult();
                EntityObject SEGImage = new EntityObject("SEGIMAGE", string.Format("WHERE ImageId = '{0}'", SqlValue(TheImageId)), GlobalVars.ConfToken);
                EntityObject TheData = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(ObjectName) + "'", GlobalVars.ConfToken);
                // The DataManager is captured for the follow-up SQL that promotes a new main image
                // and renumbers the rest.
                TheDataManager = SEGImage.DataManager;

                if (SEGImage.CanDelete)
                {
                    string imagePath = TheDataManager.GetValue("SELECT ImgMainPath FROM SEGENTITY").ToString();
                    if (string.IsNullOrEmpty(imagePath))
                    {
                        throw new InvalidOperationException("The image path is not configured.");
                    }
                    if (!imagePath.EndsWith("\\") && !imagePath.EndsWith("/"))
                    {
                        if (imagePath.Contains("/"))
                        {
                            imagePath += "/";
                        }
                        else
                        {
                            imagePath += "\\";
                        }
                    }

                    string objName = SEGImage["objectName"].ToString();
                    string objId = SEGImage["objectId"].ToString();
                    string orderNumber = SEGImage["orderNumber"].ToString();
                    string name = SEGImage["name"].ToString();

                    // A main image is unmarked before deletion, then the image with the lowest
                    // orderNumber above 1 becomes main. That promotion runs only if the unmarking
                    // update succeeds.
                    if (SEGImage["mainImage"].ToString() == "Y")
                    {
                        SEGImage["mainImage"] = 0;
                        if (SEGImage.Update())
                        {
                            TheDataManager.ExecuteSql("UPDATE SEGIMAGE SET mainImage=1 WHERE objectName='" + SqlValue(objName) + "' AND objectId='" + SqlValue(objId) + "' AND orderNumber=(SELECT MIN(orderNumber) FROM SEGIMAGE WHERE objectName='" + SqlValue(objName) + "' AND objectId='" + SqlValue(objId) + "' AND orderNumber>1)");
                        }
                    }

                    // Delete receives both last-process names, so the entity's own delete chains
                    // can pause with JavaScript and be resumed through this method.
                    if (SEGImage.Delete(true, LastProcessName, LastAfterProcessName))
                    {
                        if (!Util.IsBlank(SEGImage.LastReturnvalues.JSCode) && !Util.IsBlank(SEGImage.LastReturnvalues.LastProcessName))
                        {
                            Errors.lastProcessName = SEGImage.LastReturnvalues.LastProcessName;
                            Errors.jsCode = SEGImage.LastReturnvalues.JSCode;
                        }

                        // Closes the gap left by the deleted image: removing position 2 from 1, 2,
                        // 3, 4 turns 3 and 4 into 2 and 3.
                        TheDataManager.ExecuteSql("UPDATE SEGIMAGE SET orderNumber=orderNumber-1 WHERE objectName='" + SqlValue(objName) + "' AND objectId='" + SqlValue(objId) + "' AND orderNumber>" + orderNumber);

                        // The file is found as ImgMainPath plus the stored name and is deleted
                        // only after the row delete has succeeded.
                        if (System.IO.File.Exists(imagePath + name))
                        {
                            System.IO.File.Delete(imagePath + name);
                        }
                        // If JavaScript came back, lastAfterProcessName is taken from the entity's
                        // return values alongside jsCode.
                        if (!Util.IsBlank(SEGImage.LastReturnvalues.JSCode))
                        {
                            Errors.lastAfterProcessName = SEGImage.LastReturnvalues.LastAfterProcessName;
                            Errors.jsCode = SEGImage.LastReturnvalues.JSCode;
                        }
                        return Errors;
                    }
                    else
                    {
                        Errors.imageError = true;
                        return Errors;
                    }

                }
                else
                {
                    Errors.imageError = true;
                    Errors.permissionError = true;
                    return Errors;
                }

            };


            try
            {
                return (ImageResult)TheImpersonate.startImpersonation(call);
            }
            catch (Exception Ex)
            {
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", "SEGIMAGE", TheImageId, "RemoveImage", "RemoveImage", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new Exceptions.LocalizedException(Ex, Exceptions.LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Routes by TypeTable to change an image's main flag and position. The ENT branch also
        /// needs ObjectName to find the owning record.
        /// </summary>
        public static ImageResult UpdateImage(String ImageId, Boolean MainImage, Int32 OrderNumber, String ObjectName)
        {
            var stu = GetTableType(ObjectName);
            if (stu.Typetable == "entity")
            {
                return UpdateImageFLX(ImageId, MainImage, OrderNumber);
            }

            return UpdateImageENT(ImageId, MainImage, OrderNumber, ObjectName);
        }

        /// <summary>
        /// Writes MainImage and OrderNumber straight onto the GENIMAGEFLX row, without adjusting
        /// other images. On success it reports, in imageId, the id of whichever image of the object
        /// currently has MainImage '1'.
        /// </summary>
        private static ImageResult UpdateImageFLX(String ImageId, Boolean MainImage, Int32 OrderNumber)
        {
            try
            {
                EntityObject GENImage, TheEntityFLX, TheEntity;

                ImageResult Errors = new ImageResult();
                GENImage = new EntityObject("GENIMAGEFLX", string.Format("WHERE ImageId = CONVERT(UNIQUEIDENTIFIER,'{0}')", SqlValue(ImageId)), GlobalVars.ConfToken);
                TheEntity = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(GENImage["ObjectName"]) + "'", GlobalVars.ConfToken);
                // The owning record is found through the image's own ObjectName and ObjectId, and
                // its CanView is required along with CanUpdate on the image.
                TheEntityFLX = new EntityObject(GENImage["ObjectName"].ToString(), TheEntity["TableTy"].ToString() + "='" + SqlValue(GENImage["ObjectId"]) + "'", GlobalVars.ConfToken);

                if (GENImage.CanUpdate && TheEntityFLX.CanView)
                {
                    string ObjName = GENImage["ObjectName"].ToString();
                    string ObjId = GENImage["ObjectId"].ToString();

                    GENImage["MainImage"] = MainImage;
                    GENImage["OrderNumber"] = OrderNumber;

                    if (GENImage.Update())
                    {
                        // Only imageId is filled in the success result. When more than one image
                        // is marked main, GetValue decides which id is returned.
                        Errors.imageId = Convert.ToString(GENImage.DataManager.GetValue(string.Format("SELECT ImageId FROM GENIMAGEFLX WHERE ObjectName='{0}' AND ObjectId='{1}' AND MainImage = '1'", SqlValue(ObjName), SqlValue(ObjId))));
                        return Errors;
                    }
                    else
                    {
                        Errors.imageError = true;
                        return Errors;
                    }
                }
                else
                {
                    Errors.imageError = true;
                    Errors.permissionError = true;
                    return Errors;
                }
            }
            catch (Exception Ex)
            {
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", "GENIMAGEFLX", ImageId, "UpdateImage", "UpdateImage", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new Exceptions.LocalizedException(Ex, "ImageManager.Error.update");
            }
        }

        /// <summary>
        /// Changes an SEGIMAGE image's main flag and position, then repairs the other images of the
        /// object. Only one image keeps the 'Y' flag when one is set, and positions between the old
        /// and new slots shift by one. The result carries the id of the image that is main
        /// afterwards.
        /// </summary>
        private static ImageResult UpdateImageENT(String ImageId, Boolean MainImage, Int32 OrderNumber, string ObjectName)
        {
            string Imageid = ImageId;
            Boolean Boolvalue = MainImage;
            Int32 Number = OrderNumber;

            try
            {
                EntityObject GENImage, Update, TheEntity;

                ImageResult Errors = new ImageResult();
                GENImage = new EntityObject("SEGIMAGE", string.Format("WHERE ImageId = '{0}'", SqlValue(Imageid)), GlobalVars.ConfToken);
                TheEntity = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(ObjectName) + "'", GlobalVars.ConfToken);
                Update = new EntityObject(ObjectName, TheEntity["TableTy"].ToString() + "='" + SqlValue(GENImage["objectId"]) + "'", GlobalVars.ConfToken);
                // The incoming order number is raised by one before use, so a caller passing 2
                // stores position 3.
                Number++;

                if (GENImage.CanUpdate && Update.CanView)
                {
                    string ObjName = GENImage["objectName"].ToString();
                    string ObjId = GENImage["objectId"].ToString();
                    bool PriorMain = Convert.ToBoolean(GENImage["mainImage"].ToString());
                    // The previous values are read before the update. They decide whether the main
                    // flag and the other positions need adjusting afterwards.
                    Int32 PriorOrder = Convert.ToInt16(GENImage["orderNumber"].ToString());

                    GENImage["mainImage"] = Boolvalue;
                    GENImage["orderNumber"] = Number;

                    if (GENImage.Update())
                    {
                        if (Boolvalue != PriorMain)
                        {
                            // Making this image main sets every other image of the object to 'N'.
                            // Removing its main flag, when no 'Y' remains, sets every other image
                            // of the object to 'Y'.
                            if (Boolvalue == true)
                            {
                                GENImage.DataManager.ExecuteSql(string.Format("UPDATE SEGIMAGE SET MainImage='N' WHERE ObjectName='{0}' AND ObjectId='{1}' AND imageId<>CONVERT(UNIQUEIDENTIFIER,'{2}')", SqlValue(ObjName), SqlValue(ObjId), SqlValue(Imageid)));
                            }
                            else
                            {
                                if (Convert.ToInt16(GENImage.DataManager.GetValue(string.Format("SELECT COUNT(*) FROM SEGIMAGE WHERE ObjectName='{0}' AND ObjectId='{1}' AND MainImage='Y'", SqlValue(ObjName), SqlValue(ObjId)))) == 0)
                                {
                                    GENImage.DataManager.ExecuteSql(string.Format("UPDATE SEGIMAGE SET MainImage='Y' WHERE ObjectName='{0}' AND ObjectId='{1}' AND imageId<>CONVERT(UNIQUEIDENTIFIER,'{2}')", SqlValue(ObjName), SqlValue(ObjId), SqlValue(Imageid)));
                                }
                            }
                        }

                        if (Number != PriorOrder)
                        {
                            string operation;
                            string wherecond;
                            // Moving from 5 to 2 adds 1 to the others in 2..5, so 2, 3, 4 become
                            // 3, 4, 5. Moving from 2 to 5 subtracts 1 from the others in 2..5, so
                            // 3, 4, 5 become 2, 3, 4. The moved image is excluded by its id.
                            if (Number < PriorOrder)
                            {
                                operation = "+1";
                                wherecond = Number.ToString() + " AND " + PriorOrder.ToString();
                            }
                            else
                            {
                                operation = "-1";
                                wherecond = PriorOrder.ToString() + " AND " + Number.ToString();
                            }

                            GENImage.DataManager.ExecuteSql(string.Format("UPDATE SEGIMAGE SET OrderNumber=OrderNumber{0} WHERE ObjectName='{1}' AND ObjectId='{2}' AND imageId<>CONVERT(UNIQUEIDENTIFIER,'{3}') AND OrderNumber BETWEEN {4}", operation, SqlValue(ObjName), SqlValue(ObjId), SqlValue(Imageid), wherecond));
                        }

                        // Reports, in imageId, the image flagged 'Y' after all adjustments, which
                        // may differ from the one that was updated.
                        Errors.imageId = Convert.ToString(GENImage.DataManager.GetValue(string.Format("SELECT ImageId FROM SEGIMAGE WHERE ObjectName='{0}' AND ObjectId='{1}' AND MainImage = 'Y'", SqlValue(ObjName), SqlValue(ObjId))));
                        return Errors;
                    }
                    else
                    {
                        Errors.imageError = true;
                        return Errors;
                    }
                }
                else
                {
                    Errors.imageError = true;
                    Errors.permissionError = true;
                    return Errors;
                }
            }
            catch (Exception Ex)
            {
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", "SEGIMAGE", Imageid, "UpdateImage", "UpdateImage", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new Exceptions.LocalizedException(Ex, "ImageManager.Error.update");
            }
        }

        /// <summary>
        /// Returns every GENIMAGECLASSFLX class with its description in upper case. Errors are
        /// rethrown as ImageManager.Error.getclsf without a Sentinel log entry.
        /// </summary>
        public static ClassificationResult[] GetClassification()
        {
            try
            {
                DataManager DataManager = new DataManager(GlobalVars.ConfToken);
                ClassificationResult[] classification = new ClassificationResult[0];
                Int32 Pointer = 0;

                foreach (DataRow register in DataManager.DataTable("SELECT ImageClassId, UPPER(Descrip) AS Descrip FROM GENIMAGECLASSFLX").Rows)
                {
                    ClassificationResult innerclassification = new ClassificationResult();
                    innerclassification.imageClassId = Convert.ToString(register["ImageClassId"]);
                    // The query aliases the column as Descrip and the code reads "descrip".
                    // DataRow column lookup falls back to a case-insensitive match, so both refer
                    // to the same column.
                    innerclassification.Descrip = register["descrip"].ToString();

                    // Grows the array by one on each row, like GetImagesENT, so the classes keep
                    // the order the query returns them in.
                    ClassificationResult[] temp = classification; classification = new ClassificationResult[Pointer + 1]; if (temp != null) { Array.Copy(temp, classification, Math.Min(Pointer + 1, temp.Length)); };
                    classification.SetValue(innerclassification, Pointer);
                    Pointer++;
                }

                return classification;
            }
            catch (Exception ex)
            {
                throw new Exceptions.LocalizedException(ex, "ImageManager.Error.getclsf");
            }
        }

        /// <summary>
        /// Routes by TypeTable after turning pipes in AdditionalWhere into single quotes, using the
        /// same encoding as GetImages.
        /// </summary>
        public static ImageResult RemoveAllImages(string ObjectName, String ObjectId, string AdditionalWhere = null, string imageClassId = "")
        {
            var stu = GetTableType(ObjectName);
            if (!Util.IsNull(AdditionalWhere) && AdditionalWhere.Contains("|"))
            {
                AdditionalWhere = AdditionalWhere.Replace("|", "'");
            }
            if (stu.Typetable == "entity")
            {
                return RemoveAllImagesFLX(ObjectName, ObjectId, AdditionalWhere, imageClassId);
            }

            return RemoveAllImagesENT(ObjectName, stu.Entity, ObjectId, AdditionalWhere, imageClassId);
        }

        /// <summary>
        /// Deletes every SEGIMAGE row of a record that matches the filter, and each file under
        /// ImgMainPath, one image at a time. It stops at the first image that cannot be deleted or
        /// is not permitted. Images deleted before that point stay deleted.
        /// </summary>
        private static ImageResult RemoveAllImagesENT(string ObjectName, string Entity, String ObjectId, string AdditionalWhere = null, string imageClassId = "")
        {
            ImageResult Errors = new ImageResult();
            Impersonate TheImpersonate = new Impersonate();
            DataManager TheDataManager = null;
            Func<object> call = delegate ()
            {
                // Unlike GetImagesENT there is no ImageId option: AdditionalWhere takes
                // precedence, and imageClassId is applied only when it is absent.
                string Filter = "WHERE entityName = '" + SqlValue(Entity) + "' AND objectId= '" + SqlValue(ObjectId) + "'";
                if (!Util.IsNull(AdditionalWhere))
                {
                    Filter = Filter + " " + AdditionalWhere;
                }
                else if (!string.IsNullOrEmpty(imageClassId))
                {
                    Filter = Filter + " AND ISNULL(imageClassId, '0')='" + SqlValue(imageClassId) + "'";
                }

                EntityCollection SEGImage = new EntityCollection("SEGIMAGECollection", Filter, GlobalVars.ConfToken);

                EntityObject tmp = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(ObjectName) + "'", GlobalVars.ConfToken);
                EntityObject TheData = new EntityObject(ObjectName, tmp["TableTy"].ToString() + "='" + SqlValue(ObjectId) + "'", GlobalVars.ConfToken);

                TheDataManager = SEGImage.DataManager;
                string path = TheDataManager.GetValue("SELECT ImgMainPath FROM SEGENTITY").ToString();
                if (string.IsNullOrEmpty(path))
                {
                    throw new InvalidOperationException("The image path is not configured.");
                }

                if (!path.EndsWith("\\") && !path.EndsWith("/"))
                {
                    if (path.Contains("/"))
                    {
                        path = path + "/";
                    }
                    else
                    {
                        path = path + "\\";
                    }
                }

                foreach (EntityObject register in SEGImage)
                {
                    string ImageName = register["name"].ToString();
                    if (register.CanDelete && TheData.CanView)
                    {
                        // A main image is unmarked and saved before it is deleted, the same step
                        // RemoveImageENT takes. No other image is promoted here.
                        if (register["mainImage"].ToString() == "Y")
                        {
                            register["mainImage"] = 0;
                            register.Update();
                        }

                        // The file is removed only after its row was deleted, so a refused delete
                        // leaves both in place.
                        if (register.Delete())
                        {
                            if (System.IO.File.Exists(path + ImageName))
                            {
                                System.IO.File.Delete(path + ImageName);
                            }
                        }
                        else
                        {
                            Errors.imageError = true;
                            return Errors;
                        }
                    }
                    else
                    {
                        Errors.imageError = true;
                        Errors.permissionError = true;
                        return Errors;
                    }
                }

                // Reached only when every matching image was deleted. An empty match also returns
                // with imageError false.
                Errors.imageError = false;
                return Errors;
            };


            try
            {

                return (ImageResult)TheImpersonate.startImpersonation(call);
            }
            catch (Exception Ex)
            {
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", ObjectName, ObjectId, "RemoveAllImages", "RemoveAllImages", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new Exceptions.LocalizedException(Ex, Exceptions.LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Deletes every matching GENIMAGEFLX row through the GetRecordToDeleteSeg procedure. Each
        /// file goes only once no remaining row references its ImagePath. It stops at the first
        /// refused delete or missing permission, and earlier deletions are kept.
        /// </summary>
        private static ImageResult RemoveAllImagesFLX(string ObjectName, String ObjectId, string AdditionalWhere = null, string imageClassId = "")
        {
            ImageResult Errors = new ImageResult();
            Impersonate TheImpersonate = new Impersonate();
            Func<object> call = delegate ()
            {
                string Filter = "WHERE objectId = '" + SqlValue(ObjectId) + "' AND objectName = '" + SqlValue(ObjectName) + "'";
                if (!Util.IsNull(AdditionalWhere))
                {
                    Filter = Filter + " " + AdditionalWhere;
                }
                else if (!string.IsNullOrEmpty(imageClassId))
                {
                    Filter = Filter + " AND ISNULL(ImageClassId, '0')='" + SqlValue(imageClassId) + "'";
                }

                EntityCollection GENImage = new EntityCollection("GENIMAGEFLXCollection", Filter, GlobalVars.ConfToken);
                EntityObject entity = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(ObjectName) + "'", GlobalVars.ConfToken);
                EntityObject TheTableTy = new EntityObject(ObjectName, entity["TableTy"].ToString() + "='" + SqlValue(ObjectId) + "'", GlobalVars.ConfToken);

                foreach (EntityObject value in GENImage)
                {
                    if (value.CanDelete && TheTableTy.CanView)
                    {
                        string path = value["ImagePath"].ToString();
                        BaseCollection theRow = new BaseCollection();
                        // Guid.Parse expects the id stored in the row to be in GUID form. A
                        // malformed id throws and is logged as RemoveAllImages.
                        theRow.Add("ImageId", Guid.Parse(value["ImageId"].ToString()));

                        if (value.DataManager.ExecuteStored("GetRecordToDeleteSeg", theRow))
                        {
                            // Shared files survive until the last row that points at them is gone,
                            // using the same reference count as RemoveImageFLX.
                            if ((Int32)(value.DataManager.GetValue("SELECT COUNT(1) FROM GENImageFLX WHERE imagePath = '" + SqlValue(path) + "'")) == 0 && System.IO.File.Exists(GlobalVars.ConfToken.MapImagePath(path)))
                            {
                                System.IO.File.Delete(GlobalVars.ConfToken.MapImagePath(path));
                            }
                        }
                        else
                        {
                            Errors.imageError = true;
                            return Errors;
                        }
                    }
                    else
                    {
                        Errors.imageError = true;
                        Errors.permissionError = true;
                        return Errors;
                    }
                }

                Errors.imageError = false;
                return Errors;


            };


            try
            {

                return (ImageResult)TheImpersonate.startImpersonation(call);
            }
            catch (Exception Ex)
            {
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", ObjectName, ObjectId, "RemoveAllImages", "RemoveAllImages", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new Exceptions.LocalizedException(Ex, "ImageManager.Error.removeall");
            }
        }

        /// <summary>
        /// Routes by TypeTable after decoding pipes in AdditionalWhere. Both variants pack the
        /// matching images into a zip and return JavaScript that opens its download link.
        /// </summary>
        public static ImageResult DownloadAllImages(string ObjectName, String ObjectId, string AdditionalWhere = null, string imageClassId = "")
        {
            var stu = GetTableType(ObjectName);
            if (!Util.IsNull(AdditionalWhere) && AdditionalWhere.Contains("|"))
            {
                AdditionalWhere = AdditionalWhere.Replace("|", "'");
            }
            if (stu.Typetable == "entity")
            {
                return DownloadAllImagesFLX(ObjectName, ObjectId, AdditionalWhere, imageClassId);
            }

            return DownloadAllImagesENT(ObjectName, stu.Entity, ObjectId, AdditionalWhere, imageClassId);
        }

        /// <summary>
        /// Builds a zip of an object's SEGIMAGE files in memory, writes it to App_Data/SYSImages,
        /// and returns a window.open call for a one-time download link. Missing files are skipped.
        /// A single image without view rights aborts the export before anything is written.
        /// </summary>
        private static ImageResult DownloadAllImagesENT(string ObjectName, string Entity, String ObjectId, string AdditionalWhere = null, string imageClassId = "")
        {
            ImageResult Errors = new ImageResult();
            Impersonate TheImpersonate = new Impersonate();
            DataManager TheDataManager = null;
            Func<object> call = delegate ()
            {
                string Filter = "WHERE entityName = '" + SqlValue(Entity) + "' AND objectId= '" + SqlValue(ObjectId) + "'";
                if (!Util.IsNull(AdditionalWhere))
                {
                    Filter = Filter + " " + AdditionalWhere;
                }
                else if (!string.IsNullOrEmpty(imageClassId))
                {
                    Filter = Filter + " AND ISNULL(imageClassId, '0')='" + SqlValue(imageClassId) + "'";
                }

                EntityCollection SEGImage = new EntityCollection("SEGIMAGECollection", Filter, GlobalVars.ConfToken);
                EntityObject entity = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(ObjectName) + "'", GlobalVars.ConfToken);
                EntityObject TheTableTy = new EntityObject(ObjectName, entity["TableTy"].ToString() + "='" + SqlValue(ObjectId) + "'", GlobalVars.ConfToken);

                string ImagePath = GlobalVars.ConfToken.MapPath("~/App_Data/SYSImages/");
                // The name combines yyMMdd, the 12-hour hhmm in parentheses and a 32-character
                // GUID, so exports made in the same minute get different files.
                string ZipFile = "ExportImages_" + DateTime.Now.ToString("yyMMdd") + "_" + DateTime.Now.ToString("(hhmm)") + "_" + Guid.NewGuid().ToString("N") + ".zip";

                TheDataManager = SEGImage.DataManager;
                string ImageConfPath = TheDataManager.GetValue("SELECT ImgMainPath FROM SEGENTITY").ToString();
                if (string.IsNullOrEmpty(ImageConfPath))
                {
                    throw new InvalidOperationException("The image path is not configured.");
                }
                if (!ImageConfPath.EndsWith("\\") && !ImageConfPath.EndsWith("/"))
                {
                    if (ImageConfPath.Contains("/"))
                    {
                        ImageConfPath += "/";
                    }
                    else
                    {
                        ImageConfPath += "\\";
                    }
                }

                using (var memoryStream = new MemoryStream())
                {
                    // leaveOpen is true so the MemoryStream stays usable after the archive is
                    // disposed. Disposing it writes the zip's central directory, which has to
                    // happen before the bytes are copied out.
                    using (var archive = new System.IO.Compression.ZipArchive(memoryStream, System.IO.Compression.ZipArchiveMode.Create, true))
                    {
                        foreach (EntityObject value in SEGImage)
                        {
                            if (value.CanView && TheTableTy.CanView)
                            {
                                string ImageFile = ImageConfPath + value["name"].ToString();
                                // Images whose file is missing are skipped. Entries are named by
                                // file name only, without folders.
                                if (System.IO.File.Exists(ImageFile))
                                {
                                    System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, ImageFile, Path.GetFileName(ImageFile));
                                }
                            }
                            else
                            {
                                Errors.imageError = true;
                                Errors.permissionError = true;
                                // Returning from inside the using blocks disposes both streams, so
                                // no zip file is created.
                                return Errors;
                            }
                        }
                    }

                    if (!Directory.Exists(ImagePath))
                    {
                        Directory.CreateDirectory(ImagePath);
                    }

                    if (System.IO.File.Exists(ImagePath + ZipFile))
                    {
                        System.IO.File.Delete(ImagePath + ZipFile);
                    }

                    using (var fileStream = new FileStream(ImagePath + ZipFile, FileMode.Create))
                    {
                        // Rewinds to the start before copying, because the stream position sits at
                        // the end after the archive was written.
                        memoryStream.Seek(0, SeekOrigin.Begin);
                        memoryStream.CopyTo(fileStream);
                    }
                }


                // DeleteAfterDownload is true, so the exported zip is meant for a single download,
                // unlike the image links.
                Download download = new Download()
                {
                    Path = ImagePath + ZipFile,
                    DeleteAfterDownload = true
                };

                // The link goes through ResolveUrl so the generated window.open call gets a URL
                // the browser can open.
                Errors.javacode = string.Format("window.open('{0}','_blank');", SEGImage.ConfToken.ResolveUrl(download.GetLink()));
                Errors.imageError = false;
                return Errors;


            };


            try
            {

                return (ImageResult)TheImpersonate.startImpersonation(call);
            }
            catch (Exception Ex)
            {
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", ObjectName, ObjectId, "DownloadAllImages", "DownloadAllImages", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new Exceptions.LocalizedException(Ex, Exceptions.LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Does the same as DownloadAllImagesENT for GENIMAGEFLX. Each file is located by mapping
        /// its row's own ImagePath, not by joining its name to a shared ImgMainPath.
        /// </summary>
        private static ImageResult DownloadAllImagesFLX(string ObjectName, String ObjectId, string AdditionalWhere = null, string imageClassId = "")
        {
            ImageResult Errors = new ImageResult();
            Impersonate TheImpersonate = new Impersonate();
            Func<object> call = delegate ()
            {
                string Filter = "WHERE objectId = '" + SqlValue(ObjectId) + "' AND objectName = '" + SqlValue(ObjectName) + "'";
                if (!Util.IsNull(AdditionalWhere))
                {
                    Filter = Filter + " " + AdditionalWhere;
                }
                else if (!string.IsNullOrEmpty(imageClassId))
                {
                    Filter = Filter + " AND ISNULL(ImageClassId, '0')='" + SqlValue(imageClassId) + "'";
                }

                EntityCollection GENImage = new EntityCollection("GENIMAGEFLXCollection", Filter, GlobalVars.ConfToken);
                EntityObject entity = new EntityObject("GENENTITY", "WHERE EntityName = '" + SqlValue(ObjectName) + "'", GlobalVars.ConfToken);
                EntityObject TheTableTy = new EntityObject(ObjectName, entity["TableTy"].ToString() + "='" + SqlValue(ObjectId) + "'", GlobalVars.ConfToken);

                string ImagePath = GlobalVars.ConfToken.MapPath("~/App_Data/SYSImages/");
                string ZipFile = "ExportImages_" + DateTime.Now.ToString("yyMMdd") + "_" + DateTime.Now.ToString("(hhmm)") + "_" + Guid.NewGuid().ToString("N") + ".zip";

                using (var memoryStream = new MemoryStream())
                {
                    using (var archive = new System.IO.Compression.ZipArchive(memoryStream, System.IO.Compression.ZipArchiveMode.Create, true))
                    {
                        foreach (EntityObject value in GENImage)
                        {
                            if (value.CanView && TheTableTy.CanView)
                            {
                                // Each row's relative ImagePath is mapped to a physical path, so
                                // files kept in per-record folders are all found.
                                string ImageFile = GlobalVars.ConfToken.MapImagePath(value["ImagePath"].ToString());
                                if (System.IO.File.Exists(ImageFile))
                                {
                                    System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, ImageFile, Path.GetFileName(ImageFile));
                                }
                            }
                            else
                            {
                                Errors.imageError = true;
                                Errors.permissionError = true;
                                return Errors;
                            }
                        }

                    }

                    if (!Directory.Exists(ImagePath))
                    {
                        Directory.CreateDirectory(ImagePath);
                    }

                    if (System.IO.File.Exists(ImagePath + ZipFile))
                    {
                        System.IO.File.Delete(ImagePath + ZipFile);
                    }

                    using (var fileStream = new FileStream(ImagePath + ZipFile, FileMode.Create))
                    {
                        memoryStream.Seek(0, SeekOrigin.Begin);
                        memoryStream.CopyTo(fileStream);
                    }
                }


                Download download = new Download()
                {
                    Path = ImagePath + ZipFile,
                    DeleteAfterDownload = true
                };

                // Returns the zip link the same way as the ENT export, and leaves the other result
                // fields empty.
                Errors.javacode = string.Format("window.open('{0}','_blank');", GENImage.ConfToken.ResolveUrl(download.GetLink()));
                Errors.imageError = false;
                return Errors;


            };


            try
            {

                return (ImageResult)TheImpersonate.startImpersonation(call);
            }
            catch (Exception Ex)
            {
                Sentinel.logControllerErrors(Ex, Sentinel.eErrorSeverity.Critical, "ImageManager.cs", ObjectName, ObjectId, "DownloadAllImages", "DownloadAllImages", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new Exceptions.LocalizedException(Ex, "ImageManager.Error.download");
            }
        }

        /// <summary>
        /// Reads TypeTable and TableTy for ObjectName from GENENTITY, both lower-cased, using the
        /// first row if several match. It returns null when no row exists, and wraps query errors
        /// as ImageManager.Error.tabletype.
        /// </summary>
        private static stuObject GetTableType(string ObjectName)
        {
            try
            {
                var  TheDataManager = new OBRIVIA.Data.DataManager(Web.GlobalVars.ConfToken);

                // The NOLOCK hint reads the configuration row without waiting on locks held by
                // other transactions.
                DataTable dt = TheDataManager.DataTable("SELECT TypeTable, TableTy FROM GENENTITY (NOLOCK) WHERE EntityName = '" + SqlValue(ObjectName) + "'");
                if (dt.Rows.Count > 0)
                {
                    return new stuObject() { Typetable = dt.Rows[0]["TypeTable"].ToString().ToLower(), Entity = dt.Rows[0]["TableTy"].ToString().ToLower() };
                }
                else
                {
                    return null;
                }

            }
            catch (Exception ex)
            {
                throw new Exceptions.LocalizedException(ex, "ImageManager.Error.tabletype");
            }

        }

        /// <summary>
        /// Prepares a value for a quoted SQL literal by doubling single quotes, so "O'Neil" becomes
        /// "O''Neil". Null becomes an empty string, because Convert.ToString of a null object
        /// returns an empty string.
        /// </summary>
        private static string SqlValue(object value)
        {
            return Convert.ToString(value).Replace("'", "''");
        }
        #endregion
    }
}
