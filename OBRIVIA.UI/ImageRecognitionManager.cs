using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Linq;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using OBRIVIA.Utilities;
using System.IO;
using System.IO.Compression;
using OBRIVIA.Localization;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;
using OBRIVIA.Objects;

namespace OBRIVIA.UI
{
    public class ImageRecognitionManager
    {
        private static object lockObject = new object();

        /// <summary>
        /// Doubles single quotes so a value can sit inside the single-quoted literals of the filter
        /// strings built below, for example O'Brien becomes O''Brien; null passes through as null.
        /// </summary>
        private static string EscapeQuotes(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        // Devuelve las imágenes de un objeto si se pide y existen.
        public static ImageResult[] GetImages(string ObjectId, string ObjectName, string ImageId = null, string AdditionalWhere = null, string imageClassId = "")
        {
            // AdditionalWhere is appended to the filter as raw text, so a "?" stands in for a
            // quote; for example "and IMG_Name=?a?" becomes "and IMG_Name='a'" before delegation.
            if (!Util.IsNull(AdditionalWhere) && AdditionalWhere.Contains("?"))
                AdditionalWhere = AdditionalWhere.Replace("?", "'");

            return getImageS(ObjectId, ObjectName, ImageId, AdditionalWhere, imageClassId);
        }

        /// <summary>
        /// Permission lookups come first: the owner-type row gives the DSYS_CREATEOBJECTS prefix
        /// needed to locate the owner record. Rows are then read from V_DSYS_IMAGES_FOR_OBJECT, and
        /// each row becomes one ImageResult in the order returned.
        /// </summary>
        private static ImageResult[] getImageS(string ObjectId, string ObjectName, string ImageId = null, string AdditionalWhere = null, string imageClassId = "")
        {

            try
            {
                // Starts as an empty array so that the loop can grow it one slot per row, and so
                // that no matching rows yield an empty array rather than null.
                ImageResult[] resultado = new ImageResult[0];

                // Verificación de permisos para coleccion de imágenes
                var entityImages = new EntityObject("DSYS_IMAGES@I", GlobalVars.ConfToken);

                // Verificación de permisos para entidades de imágenes
                var entityOwnerImages = new EntityObject("DSYS_OBJECTS", ("DSYS_OBJECTS='") + EscapeQuotes(ObjectName) + "'", GlobalVars.ConfToken);
                // The owner filter is built from the DSYS_CREATEOBJECTS value of the owner-type
                // row; for example a value T and ObjectId 5 give "T.ID='5'".
                var entityObject = new EntityObject(ObjectName, (entityOwnerImages["DSYS_CREATEOBJECTS"]) + ".ID='" + EscapeQuotes(ObjectId) + "'", GlobalVars.ConfToken);

                // Both checks are required: the caller must be able to view the image collection
                // as a whole and also the specific owner record.
                if (entityImages.CanViewCollection && entityObject.CanView)
                {
                    // Restricts the view to images whose owner id and owner type both match, so
                    // that equal ids under different object types are not mixed.
                    string stringfinder = "V_DSYS_IMAGES_FOR_OBJECT@[ID_OBJECT]='" + EscapeQuotes(ObjectId) + "' and [DSYS_OBJECTS]='" + EscapeQuotes(ObjectName) + "'";
                    // A specific ImageId takes precedence, and AdditionalWhere is ignored whenever
                    // ImageId is supplied.
                    if (!Util.IsNull(ImageId))
                    {
                        stringfinder = stringfinder + " and V_DSYS_IMAGES_FOR_OBJECT.ID = '" + EscapeQuotes(ImageId) + "'";
                    }
                    else if (!Util.IsNull(AdditionalWhere))
                    {
                        stringfinder = stringfinder + " " + AdditionalWhere + "";
                    }

                    var coleccion = new OBRIVIA.Objects.EntityCollection("V_DSYS_IMAGES_FOR_OBJECT", stringfinder, GlobalVars.ConfToken);

                    var i = 0;
                    foreach (BaseCollection row in coleccion.GetDefaultEditListTemplate(0, 100).TableData)
                    {
                        int haveFaceEncoding;

                        // An empty Face_encoding value gives 0 and any text gives 1, which
                        // overrides the field's default of 1.
                        if (row["Face_encoding"].ToString().Length > 0)
                        {
                            haveFaceEncoding = 1;
                        }
                        else
                        {
                            haveFaceEncoding = 0;
                        }

                        // Convert.ToInt16 on NUMBER_ORDER throws for a database null or a value
                        // outside -32768..32767, and the catch below reports that as
                        // InternalMessage.
                        var datos = new ImageResult
                        {
                            imageId = row["IDENTIFIER"].ToString(),
                            objectName = row["DSYS_OBJECTS"].ToString(),
                            objectId = row["ID_OBJECT"].ToString(),
                            name = row["IMG_Name"].ToString(),
                            orderNumber = Convert.ToInt16(row["NUMBER_ORDER"]),
                            haveFaceEncoding = haveFaceEncoding,
                            lastError = row["IMG_ERROR_LAST"].ToString()
                        };
                        // The link points at the mapped physical file, keeps the file after
                        // download, and expires one hour after this call.
                        var download = new Download { Path = GlobalVars.ConfToken.MapImagePath(row["IMG_PATH"].ToString()), DeleteAfterDownload = false, ExpiredDate = DateTime.Now.AddHours(1) };
                        datos.path = download.GetLink();

                        // Grows the array by one: on the third row i is 2, the old array has 2
                        // items, both are copied into a new array of length 3, and the new item
                        // goes to index 2.
                        var n = resultado;
                        resultado = new ImageResult[i + 1];

                        if (n != null)
                            Array.Copy(n, resultado, Math.Min(i + 1, n.Length));

                        resultado.SetValue(datos, i);
                        i++;

                    }

                    // Empty when the filter matched no rows, which is distinct from the
                    // one-element denial result below.
                    return resultado;

                }
                else
                {
                    // A denial returns a one-element array with both flags set, so callers must
                    // inspect the first element's flags rather than rely on the array length.
                    var datos = new ImageResult();
                    datos.permissionError = true;
                    datos.imageError = true;
                    var n = resultado;
                    resultado = new ImageResult[1];

                    if (n != null)
                        Array.Copy(n, resultado, Math.Min(1, n.Length));

                    resultado.SetValue(datos, 0);
                    return resultado;
                }
            }
            catch (Exception ex)
            {
                // Logs with the user from the global token, then wraps the exception in a
                // LocalizedException keyed InternalMessage.
                Environment.Sentinel.logControllerErrors(ex, Environment.Sentinel.eErrorSeverity.HIGH, "ImageRecognitionController", ObjectName, ObjectId, "InternalMessage", "getImageS", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, "");
                throw new Exceptions.LocalizedException(ex, "InternalMessage", Exceptions.LocalizedException.SeverityTypes.HighWarning);
            }
        }

        #region ImageResult definition

        /// <summary>
        /// Carries either record data or outcome flags. Fields a method does not set keep their
        /// defaults, so haveFaceEncoding reads 1 on every result except those built by the listing.
        /// </summary>
        [Serializable]
        public class ImageResult
        {
            public string imageId;
            public string objectName;
            public string objectId;
            public string name;
            public int orderNumber;
            public string path;
            public bool imageError;
            public bool permissionError;
            /// <summary>
            /// Holds an HTML anchor for the zip download and is set only by the download-all
            /// worker.
            /// </summary>
            public string javacode;
            public string lastError;
            public int haveFaceEncoding = 1;
        }

        #endregion

        // Establece las imágenes de un objeto
        public static ImageResult SetImage(string ObjectName, string ObjectId, string Name, string Base64, bool IgnoreIfExists = false, Configuration.Tokens.ConfToken ConfToken = null, string imageClassId = "")
        {
            // A null token falls back to the global one. The worker uses this token for entities
            // and paths, but its error log still reads user data from GlobalVars.ConfToken.
            return SetImageELVAVEL(ObjectName, ObjectId, Name, Base64, IgnoreIfExists, ConfToken ?? GlobalVars.ConfToken, imageClassId);
        }

        /// <summary>
        /// Runs the upload pipeline in order: clean the name, check permissions, check file type
        /// and size, decode, build the per-record folder, pick a free file name, transform and
        /// write the bytes, insert the row through SP_Image@I, and start face encoding. Every soft
        /// failure returns imageError, and a disallowed type or an oversize upload throws.
        /// </summary>
        public static ImageResult SetImageELVAVEL(string ObjectName, string ObjectId, string Name, string Base64, bool IgnoreIfExists = false, Configuration.Tokens.ConfToken ConfToken = null, string imageClassId = "")
        {
            var impersonate = new OBRIVIA.Security.Impersonate();
            try
            {

                // Expresión regular para la limpieza de caracteres inválidos en ficheros y propiedades xml
                var regex = new System.Text.RegularExpressions.Regex("[^A-Za-z0-9_. ]+");

                // Spaces become underscores and the listed accented letters are transliterated;
                // the regex then drops anything else outside letters, digits, underscore, dot and
                // space. For example "Foto Año.PNG" becomes "Foto_Ano.PNG", while letters such as
                // é or ú, which are not in the list, are removed.
                Name = Name.Replace(" ", "_").Replace("ñ", "n").Replace("Ñ", "N").Replace("á", "a").Replace("Á", "A");
                Name = Name.Replace("É", "E").Replace("í", "i").Replace("Í", "I").Replace("ó", "o").Replace("Ó", "O");
                Name = regex.Replace(Name, "");

                var imageResult = new ImageResult();
                // This pattern is like the first but has no space, and it is applied later to the
                // base name once the extension is split off.
                var fileExtension = new System.Text.RegularExpressions.Regex("[^A-Za-z0-9_.]+");
                // Counts the numeric suffixes tried when the target file already exists; it starts
                // at 0 on each call.
                var i = 0;
                return (ImageResult)impersonate.startImpersonation(() =>
                {
                    // The image-collection entity supplies the permission flags and the
                    // DataManager used for the lookups and the stored procedure.
                    var withBlock = new EntityObject("DSYS_IMAGES@I", ConfToken);
                    var entityImagesOwner = new EntityObject("DSYS_OBJECTS", ("DSYS_OBJECTS='") + EscapeQuotes(ObjectName) + "'", ConfToken);
                    var entityObject = new EntityObject(ObjectName, (entityImagesOwner["DSYS_CREATEOBJECTS"]) + ".ID='" + EscapeQuotes(ObjectId) + "'", ConfToken);

                    // Verificación de permisos para modificar imágenes

                    if (withBlock.CanInsert && entityObject.CanView)
                    {
                        // FILE_TYPES is a pipe-separated list that is lower-cased and split; for
                        // example ".jpg|.PNG" gives .jpg and .png. The entries need a leading dot
                        // because the extension compared against them keeps its dot. The literal
                        // *.* is checked against the raw string and allows any type. A missing
                        // value becomes an empty string, which matches no extension, so the upload
                        // is rejected.
                        string fileTypes = Convert.ToString(withBlock.DataManager.GetValue("SELECT FILE_TYPES FROM V_DSYS_IMAGE_CLASSES_FOR_OBJECT WHERE DSYS_OBJECTS = @ObjectName", new List<DbParameter> { new SqlParameter("@ObjectName", ObjectName) }));
                        var fileTypesArray = fileTypes.ToLower().Split('|');
                        // The extension is taken from the last dot and lower-cased, defaulting to
                        // .jpg when there is no dot; for example "scan.PNG" gives .png.
                        var extension = Name.LastIndexOf(".") == -1 ? ".jpg" : Name.Substring(Name.LastIndexOf(".")).ToLower();

                        // Limitación por tipo de archivo
                        if (fileTypesArray.Contains(extension) | fileTypes == "*.*")
                        {
                            // Limitación por tamaño de archivo
                            if (!Util.IsBlank(entityImagesOwner["MAX_SIZE"]) && (Base64.Length * 3 / 4.0 / 1048576) > int.Parse(entityImagesOwner["MAX_SIZE"].ToString()))
                            {
                                // Base64 length times 3/4 approximates the decoded byte count, and
                                // dividing by 1048576 gives MB. For example 2,796,204 characters
                                // give 2,097,153 bytes, about 2.000001 MB, which exceeds a
                                // MAX_SIZE of 2. A blank MAX_SIZE means no limit, and a
                                // non-integer value makes int.Parse throw.
                                throw new Exception(new Translator().Translate("SIZE_EXCEEDED", Localization.eTranslation_Areas.Core) + " " + entityImagesOwner["MAX_SIZE"] + " MB.");
                            }
                            else
                            {
                                // Decodificar base64
                                byte[] Content = Convert.FromBase64String(Base64);

                                // fileName holds only the extension, including its dot, and name
                                // holds the base name that may later receive a numeric suffix.
                                string fileName;
                                string name;

                                // Obtención del nombre y tipo del archivo 
                                if (Name.LastIndexOf(".") == -1)
                                {
                                    // No dot means a .jpg extension, and a blank name is replaced
                                    // so that the file still gets a base name.
                                    fileName = ".jpg";
                                    if (Util.IsBlank(Name))
                                        Name = "sinNombre";

                                    name = Name;
                                }
                                else
                                {
                                    fileName = Name.Substring(Name.LastIndexOf("."));
                                    fileName = fileName.ToLower();
                                    // Name is reassigned to the cleaned base name without its
                                    // extension, so the collision loop appends suffixes before the
                                    // extension rather than after it.
                                    Name = fileExtension.Replace(Name.Substring(0, Name.LastIndexOf(".")), "");
                                    name = Name;
                                }

                                // The per-class folder is looked up by object name; an empty
                                // result skips all file work and returns imageError.
                                string relativePath = Convert.ToString(withBlock.DataManager.GetValue("SELECT IMAGE_CLASS_DEFAULT_PATH FROM DSYS_IMAGES_CLASSES WHERE DSYS_IMAGES_CLASSES = @ObjectName", new List<DbParameter> { new SqlParameter("@ObjectName", ObjectName) }));

                                if (relativePath.Length != 0)
                                {
                                    // Adds a trailing separator, choosing a backslash if the path
                                    // already contains one and a slash otherwise; for example
                                    // img\cls becomes img\cls\ and img/cls becomes img/cls/.
                                    if (!(relativePath.EndsWith("/") || relativePath.EndsWith("\\")))
                                    {
                                        if (relativePath.Contains(@"\"))
                                        {
                                            relativePath = relativePath + @"\";
                                        }
                                        else
                                        {
                                            relativePath = relativePath + @"/";
                                        }
                                    }

                                    // Adds a leading separator by the same rule, so the example
                                    // paths become \img\cls\ and /img/cls/.
                                    if (!(relativePath.StartsWith("/") || relativePath.StartsWith(@"\")))
                                    {
                                        if (relativePath.Contains(@"\"))
                                        {
                                            relativePath = @"\" + relativePath;
                                        }
                                        else
                                        {
                                            relativePath = "/" + relativePath;
                                        }
                                    }

                                    // The owner id becomes a folder name, so an id containing a
                                    // slash or backslash, or equal to . or .., returns imageError
                                    // before any directory is created.
                                    if (!Util.IsNull(ObjectId) && (ObjectId.IndexOfAny(new[] { '/', '\\' }) != -1 || ObjectId == "." || ObjectId == ".."))
                                    {
                                        imageResult.imageError = true;
                                        return imageResult;
                                    }

                                    // Appends one folder per owner record; for example /img/cls/
                                    // and id 42 give /img/cls/42/.
                                    if (relativePath.Contains(@"\"))
                                    {
                                        relativePath = relativePath + ObjectId + @"\";
                                    }
                                    else
                                    {
                                        relativePath = relativePath + ObjectId + @"/";
                                    }

                                    // Maps the relative folder to a physical one and creates it on
                                    // the first upload for that record.
                                    if (!Directory.Exists(ConfToken.MapImagePath(relativePath)))
                                    {
                                        Directory.CreateDirectory(ConfToken.MapImagePath(relativePath));
                                    }

                                    // With IgnoreIfExists an existing file ends the call with
                                    // imageError false but no id or path. Otherwise suffixes are
                                    // tried in turn; for example, if photo.jpg and photo_1.jpg
                                    // both exist, the file is written as photo_2.jpg.
                                    while (System.IO.File.Exists(ConfToken.MapImagePath(relativePath + name + fileName)))
                                    {

                                        if (IgnoreIfExists)
                                        {
                                            imageResult.imageError = false;
                                            return imageResult;
                                        }
                                        else
                                        {
                                            i++;
                                            name = Name + "_" + i;
                                        }

                                    }


                                    string path = relativePath + name + fileName;
                                    // The bytes written to disk are those returned by
                                    // Util.RotateAndDeleteExif for this extension, not the decoded
                                    // upload itself.
                                    Content = Util.RotateAndDeleteExif(Content, fileName);
                                    System.IO.File.WriteAllBytes(ConfToken.MapImagePath(path), Content);

                                    // Comprobación de creación del fichero
                                    if (System.IO.File.Exists(ConfToken.MapImagePath(path)))
                                    {
                                        // The stored name is the final base name, including any
                                        // suffix but no extension, and the stored path is relative
                                        // so that later reads map it again.
                                        var parameters = new BaseCollection();
                                        parameters.Add("DSYS_OBJECTS", ObjectName);
                                        parameters.Add("ID_OBJECT", ObjectId);
                                        parameters.Add("IMG_Name", name);
                                        parameters.Add("IMG_PATH", path);

                                        // Insertar imagen y recuperar el registro insertado
                                        DataTable newInsertedImage = new DataTable();
                                        // On success the result is filled from the rows the
                                        // procedure returns; if several rows come back the last
                                        // one wins, and if none do, imageId stays null while
                                        // imageError stays false.
                                        if (withBlock.DataManager.ExecuteStoredResult("SP_Image@I", parameters, ref newInsertedImage))
                                        {
                                            foreach (DataRow row in newInsertedImage.Rows)
                                            {
                                                imageResult.imageId = row["IDENTIFIER"].ToString();
                                                imageResult.objectName = row["DSYS_OBJECTS"].ToString();
                                                imageResult.objectId = row["ID_OBJECT"].ToString();
                                                imageResult.name = row["IMG_Name"].ToString();
                                                imageResult.orderNumber = Convert.ToInt16(row["NUMBER_ORDER"]);
                                                // Builds the same kind of one-hour link as the
                                                // listing, but mapped through the token passed to
                                                // this call.
                                                var download = new Download { Path = ConfToken.MapImagePath(row["IMG_PATH"].ToString()), DeleteAfterDownload = false, ExpiredDate = DateTime.Now.AddHours(1) };
                                                imageResult.path = download.GetLink();
                                                imageResult.imageError = false;
                                            }

                                            // Generamos el encoding de la imagen actual, en caso de ser una imagen de IDFacial para identificar a ese usuario
                                            System.Threading.Tasks.Task.Run(() => GenerateEncodings(withBlock.ConfToken));

                                            return imageResult;
                                        }
                                        else
                                        {
                                            // Removes the file just written when the insert fails,
                                            // so that disk and table stay in step.
                                            if (System.IO.File.Exists(ConfToken.MapImagePath(path)))
                                            {
                                                System.IO.File.Delete(ConfToken.MapImagePath(path));
                                            }
                                            imageResult.imageError = true;
                                            return imageResult;
                                        }

                                    }
                                    else
                                    {
                                        imageResult.imageError = true;
                                        return imageResult;
                                    }
                                }
                                else
                                {
                                    imageResult.imageError = true;
                                    return imageResult;
                                }
                            }
                        }
                        else
                        {
                            // Thrown when the extension is not in the allowed list; the outer
                            // catch logs it and rethrows it.
                            throw new Exceptions.LocalizedException("Los ficheros de este objeto solo permiten el acceso a los tipos de fichero permitidos por seguridad.", Exceptions.LocalizedException.SeverityTypes.HighWarning);
                        }

                    }
                    else
                    {
                        // Uploading requires CanInsert on the image collection and CanView on the
                        // owner record.
                        imageResult.imageError = true;
                        imageResult.permissionError = true;
                        return imageResult;
                    }
                });
            }
            catch (Exception ex)
            {
                // Rethrows the caught exception object as it is, unlike the other workers, which
                // wrap theirs in a LocalizedException.
                Environment.Sentinel.logControllerErrors(ex, Environment.Sentinel.eErrorSeverity.HIGH, "ImageRecognitionController", ObjectName, ObjectId, "InternalMessage", "setImageELVAVEL", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, "");
                throw ex;
            }
        }

        /// <summary>
        /// Starts the process registered as ImageRecognition_GenerateFaceEncodings with the given
        /// token; uploads call it from a background task.
        /// </summary>
        public static void GenerateEncodings(Configuration.Tokens.ConfToken ConfToken)
        {
            Processing.ProcessManager processManager = new Processing.ProcessManager("ImageRecognition_GenerateFaceEncodings", ConfToken);
            processManager.run(null, true);
        }

        // Quitar una imagen de un objeto
        public static ImageResult RemoveImage(string ImageId, string ObjectName)
        {
            // ObjectName is not forwarded, so the image is located by its identifier alone.
            return removeImageS(ImageId);
        }

        /// <summary>
        /// Deletes the database row through SP_Image@D first and removes the file only after that
        /// succeeds, so a failed call leaves both in place. A non-GUID ImageId makes Guid.Parse
        /// throw, and the error is reported under image_remove.
        /// </summary>
        private static ImageResult removeImageS(string ImageId)
        {
            var impersonate = new OBRIVIA.Security.Impersonate();

            try
            {
                var paramsC = new BaseCollection();
                var dataT = new DataTable();
                var imageResult = new ImageResult();

                return (ImageResult)impersonate.startImpersonation(() =>
                {
                    // Loads the single image row by its escaped identifier; its CanDelete flag
                    // alone gates the removal.
                    var delimage = new EntityObject("DSYS_IMAGES@I", string.Format("DSYS_IMAGES@[IDENTIFIER]='{0}'", EscapeQuotes(ImageId)), GlobalVars.ConfToken);
                    var entityObjectImagesOwner = new EntityObject("DSYS_OBJECTS", ("DSYS_OBJECTS='" + delimage["DSYS_OBJECTS"].ToString() + "'"), GlobalVars.ConfToken);

                    // Verificación de permisos para borrar las imágenes existentes
                    if (delimage.CanDelete)
                    {
                        // The relative path is read before deletion because the row no longer
                        // exists afterwards.
                        string path = delimage["IMG_PATH"].ToString();

                        // Borrado de la imagen en BBDD
                        paramsC.Add("IDENTIFIER", Guid.Parse(ImageId));
                        if (delimage.DataManager.ExecuteStoredResult("SP_Image@D", paramsC, ref dataT))
                        {
                            // Copies the identifier from the rows the procedure returns; if none
                            // come back, imageId stays null while the call still reports success.
                            foreach (DataRow row in dataT.Rows)
                            {
                                imageResult.imageId = row["IDENTIFIER"].ToString();
                                imageResult.imageError = false;
                            }

                            // Borrado de la imagen desde disco
                            if (System.IO.File.Exists(GlobalVars.ConfToken.MapImagePath(path)))
                            {
                                System.IO.File.Delete(GlobalVars.ConfToken.MapImagePath(path));
                            }

                            return imageResult;
                        }
                        else
                        {
                            imageResult.imageError = true;
                            return imageResult;
                        }
                    }
                    else
                    {
                        imageResult.imageError = true;
                        imageResult.permissionError = true;
                        return imageResult;
                    }
                });
            }
            catch (Exception ex)
            {
                Environment.Sentinel.logControllerErrors(ex, Environment.Sentinel.eErrorSeverity.HIGH, "ImageRecognitionManager", "DSYS_IMAGES", ImageId, "InternalMessage", "removeImageS", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, "");
                throw new Exceptions.LocalizedException(ex, "image_remove", Exceptions.LocalizedException.SeverityTypes.HighWarning);
            }
        }

        // Actualizar las imágenes de un objeto
        public static ImageResult UpdateImage(string ImageId, bool MainImage, int OrderNumber, string ObjectName)
        {
            // Only the identifier and the order number are forwarded; MainImage and ObjectName do
            // not affect the update.
            return updateImageS(ImageId, OrderNumber);
        }

        /// <summary>
        /// Loads the image row, its owner type and its owner record, and requires CanUpdate on the
        /// image and CanView on the owner. After the update it returns the identifier read from the
        /// owner's images ordered by NUMBER_ORDER. That is the lowest-ordered image, not
        /// necessarily the one updated: with A at 1 and B at 2, moving A to 3 returns B.
        /// </summary>
        private static ImageResult updateImageS(string ImageId, int OrderNumber)
        {
            try
            {
                var imageResult = new ImageResult();

                // Verificación de permisos para actualizar la imágen
                var delimage = new EntityObject("DSYS_IMAGES@I", string.Format("DSYS_IMAGES@[IDENTIFIER]='{0}'", EscapeQuotes(ImageId)), GlobalVars.ConfToken);
                // The owner type comes from the stored image row rather than from a caller
                // argument.
                var entityImagesOwner = new EntityObject("DSYS_OBJECTS", string.Format("DSYS_OBJECTS='{0}'", delimage["DSYS_OBJECTS"].ToString()), GlobalVars.ConfToken);
                var entityObject = new EntityObject(delimage["DSYS_OBJECTS"].ToString(), entityImagesOwner["DSYS_CREATEOBJECTS"].ToString() + ".ID='" + delimage["ID_OBJECT"].ToString() + "'", GlobalVars.ConfToken);

                if (delimage.CanUpdate && entityObject.CanView)
                {
                    var objName = delimage["DSYS_OBJECTS"].ToString();
                    var objId = delimage["ID_OBJECT"].ToString();

                    // Only NUMBER_ORDER is changed, and other images keep their numbers, so equal
                    // values are possible.
                    delimage["NUMBER_ORDER"] = OrderNumber;

                    if (delimage.Update())
                    {
                        imageResult.imageId = Convert.ToString(delimage.DataManager.GetValue("SELECT IDENTIFIER FROM dbo.V_DSYS_IMAGES_FOR_OBJECT WHERE  DSYS_OBJECTS = @ObjectName AND ID_OBJECT = @ObjectId ORDER BY NUMBER_ORDER", new List<DbParameter> { new SqlParameter("@ObjectName", objName), new SqlParameter("@ObjectId", objId) }));
                        return imageResult;
                    }
                    else
                    {
                        imageResult.imageError = true;
                        return imageResult;
                    }
                }
                else
                {
                    imageResult.imageError = true;
                    imageResult.permissionError = true;
                    return imageResult;
                }
            }
            catch (Exception ex)
            {
                Environment.Sentinel.logControllerErrors(ex, Environment.Sentinel.eErrorSeverity.HIGH, "ImageRecognitionController", "DSYS_IMAGES@I", ImageId, "InternalMessage", "updateImageS", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, "");
                throw new Exceptions.LocalizedException(ex, "image_update", Exceptions.LocalizedException.SeverityTypes.HighWarning);
            }
        }

        // Quitar todas las imágenes de un objeto
        public static ImageResult RemoveAllImages(string ObjectName, string ObjectId, string AdditionalWhere = null, string imageClassId = "")
        {
            // Applies the same "?"-to-quote substitution as GetImages before the raw clause is
            // appended.
            if (!Util.IsNull(AdditionalWhere) && AdditionalWhere.Contains("?"))
                AdditionalWhere = AdditionalWhere.Replace("?", "'");

            return deleteAllImagesS(ObjectName, ObjectId, AdditionalWhere, imageClassId);
        }

        /// <summary>
        /// Deletes the owner's matching images one by one, each row first and then its file. It
        /// stops at the first permission denial or failed procedure and returns the error, and any
        /// images already deleted stay deleted. When nothing matches, the call reports success.
        /// </summary>
        private static ImageResult deleteAllImagesS(string ObjName, string ObjId, string AdditionalWhere = null, string imageClassId = "")
        {
            var impersonate = new OBRIVIA.Security.Impersonate();
            try
            {
                var imageResult = new ImageResult();

                string tmpWhere = "V_DSYS_IMAGES_FOR_OBJECT@[ID_OBJECT]='" + EscapeQuotes(ObjId) + "' and [DSYS_OBJECTS]='" + EscapeQuotes(ObjName) + "'";
                if (!Util.IsNull(AdditionalWhere))
                {
                    tmpWhere = tmpWhere + " " + AdditionalWhere + "";
                }
                return (ImageResult)impersonate.startImpersonation(() =>
                {
                    // The collection is loaded under impersonation, but each image's own CanDelete
                    // flag still gates its removal.
                    var imageCollection = new EntityCollection("V_DSYS_IMAGES_FOR_OBJECT", tmpWhere, GlobalVars.ConfToken);

                    // Verificación de permisos para borrar las imágenes existentes
                    var entityImagesOwner = new EntityObject("DSYS_OBJECTS", string.Format("DSYS_OBJECTS='{0}'", EscapeQuotes(ObjName)), GlobalVars.ConfToken);
                    var entityObject = new EntityObject(ObjName, entityImagesOwner["DSYS_CREATEOBJECTS"] + ".ID='" + EscapeQuotes(ObjId) + "'", GlobalVars.ConfToken);

                    foreach (EntityObject v in imageCollection)
                    {
                        if (v.CanDelete && entityObject.CanView)
                        {
                            string path = v["IMG_PATH"].ToString();

                            // Borrado de imagenes en BBDD
                            var paramsC = new BaseCollection();
                            // Each identifier must parse as a GUID; otherwise the exception ends
                            // the loop and is reported under image_removeAll.
                            paramsC.Add("IDENTIFIER", Guid.Parse(v["IDENTIFIER"].ToString()));

                            // Uses ExecuteStored without a result table, because only the success
                            // flag decides whether the file is deleted.
                            if (v.DataManager.ExecuteStored("SP_Image@D", paramsC))
                            {
                                if (System.IO.File.Exists(GlobalVars.ConfToken.MapImagePath(path)))
                                {
                                    System.IO.File.Delete(GlobalVars.ConfToken.MapImagePath(path));
                                }
                            }
                            else
                            {
                                imageResult.imageError = true;
                                return imageResult;
                            }
                        }
                        else
                        {
                            imageResult.imageError = true;
                            imageResult.permissionError = true;
                            return imageResult;
                        }
                    }

                    // Reached when every matching image was deleted or none matched.
                    imageResult.imageError = false;
                    return imageResult;
                });
            }
            catch (Exception ex)
            {
                Environment.Sentinel.logControllerErrors(ex, Environment.Sentinel.eErrorSeverity.HIGH, "ImageRecognitionController", ObjName, ObjId, "InternalMessage", "deleteAllImagesS", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, "");
                throw new Exceptions.LocalizedException(ex, "image_removeAll", Exceptions.LocalizedException.SeverityTypes.HighWarning);
            }

        }

        // Descargar todas las imágenes de un objeto
        public static ImageResult DownloadAllImages(string ObjectName, string ObjectId, string AdditionalWhere = null, string imageClassId = "")
        {
            if (!Util.IsNull(AdditionalWhere) && AdditionalWhere.Contains("?"))
                AdditionalWhere = AdditionalWhere.Replace("?", "'");

            return downloadAllImagesS(ObjectName, ObjectId, AdditionalWhere, imageClassId);
        }

        /// <summary>
        /// Builds a zip in memory from every matching image that the caller may view and that still
        /// exists on disk, writes it under ~/tmp/, and returns an HTML anchor whose link deletes
        /// the zip after download. A single image without view permission aborts the call, and no
        /// zip file is written.
        /// </summary>
        private static ImageResult downloadAllImagesS(string ObjName, string ObjId, string AdditionalWhere = null, string imageClassId = "")
        {
            var impersonate = new OBRIVIA.Security.Impersonate();
            // Created outside the impersonated lambda, which fills it and returns it.
            var imageResult = new ImageResult();

            try
            {
                string tmpWhere = "V_DSYS_IMAGES_FOR_OBJECT@[ID_OBJECT]='" + EscapeQuotes(ObjId) + "' and [DSYS_OBJECTS]='" + EscapeQuotes(ObjName) + "'";
                if (!Util.IsNull(AdditionalWhere))
                {
                    tmpWhere = tmpWhere + " " + AdditionalWhere + "";
                }

                return (ImageResult)impersonate.startImpersonation(() =>
                {
                    var imageCollection = new EntityCollection("V_DSYS_IMAGES_FOR_OBJECT", tmpWhere, GlobalVars.ConfToken);

                    // Verificación de permisos para descargar las imágenes existentes
                    var entityImagesOwner = new EntityObject("DSYS_OBJECTS", ("DSYS_OBJECTS='") + EscapeQuotes(ObjName) + "'", GlobalVars.ConfToken);
                    var entityObject = new EntityObject(ObjName, (entityImagesOwner["DSYS_CREATEOBJECTS"]) + ".ID='" + EscapeQuotes(ObjId) + "'", GlobalVars.ConfToken);
                    var serverTmpPath = GlobalVars.ConfToken.MapPath("~/tmp/");
                    // The name combines the current date, the time on a 12-hour clock and a
                    // hyphen-free GUID, so concurrent requests do not share a file.
                    string zipname = "Folder_" + DateTime.Now.ToString("yyyyMMdd") + "_" + DateTime.Now.ToString("hhmmss") + "_" + Guid.NewGuid().ToString("N") + ".zip";

                    using (var memoryStream = new MemoryStream())
                    {
                        // leaveOpen keeps memoryStream usable after the archive is disposed.
                        // Disposing the archive writes the zip's central directory, so the copy to
                        // disk must come after this block ends.
                        using (var zip = new System.IO.Compression.ZipArchive(memoryStream, System.IO.Compression.ZipArchiveMode.Create, true))
                        {
                            foreach (EntityObject image in imageCollection)
                            {

                                // A denial returns from inside both using blocks, so the streams
                                // are disposed and nothing reaches the tmp folder.
                                if (image.CanView && entityObject.CanView)
                                {
                                    var pathImage = GlobalVars.ConfToken.MapImagePath(image["IMG_PATH"].ToString());

                                    // Files missing from disk are skipped without error, so the
                                    // zip may hold fewer entries than the collection has images.
                                    if (System.IO.File.Exists(pathImage))
                                    {
                                        // Entries are named by file name only, without folders, so
                                        // the zip is flat.
                                        zip.CreateEntryFromFile(pathImage, Path.GetFileName(pathImage));
                                    }
                                }
                                else
                                {
                                    imageResult.imageError = true;
                                    imageResult.permissionError = true;
                                    return imageResult;
                                }
                            }
                        }

                        if (!Directory.Exists(serverTmpPath)) Directory.CreateDirectory(serverTmpPath);
                        // Clears any file with the same name before writing, although the GUID
                        // makes a clash unlikely.
                        if (System.IO.File.Exists(serverTmpPath + zipname))
                            System.IO.File.Delete(serverTmpPath + zipname);
                        using (var fileStream = new FileStream(serverTmpPath + zipname, FileMode.Create))
                        {
                            // Rewinds the stream because writing the archive left its position at
                            // the end.
                            memoryStream.Seek(0, SeekOrigin.Begin);
                            memoryStream.CopyTo(fileStream);
                        }
                    }

                    // This link deletes the zip after download and, unlike the image links, sets
                    // no expiry.
                    var Download = new Download { Path = serverTmpPath + zipname, DeleteAfterDownload = true };

                    // The anchor carries the link resolved through the collection's token and is
                    // returned in javacode for the caller to render.
                    imageResult.javacode = string.Format(
                        "<a class=\"button secondary-button DefaultTable\" id=\"Descargar\" type=\"button\" href=\"{0}\">Descargar</a>",
                        imageCollection.ConfToken.ResolveUrl(Download.GetLink()));
                    imageResult.imageError = false;

                    return imageResult;
                });
            }
            catch (Exception ex)
            {
                Environment.Sentinel.logControllerErrors(ex, Environment.Sentinel.eErrorSeverity.HIGH, "ImageRecognitionController", ObjName, ObjId, "InternalMessage", "downloadAllImagesS", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, "");
                throw new Exceptions.LocalizedException(ex, "fillter_fillter", Exceptions.LocalizedException.SeverityTypes.HighWarning);
            }

        }
    }
}
