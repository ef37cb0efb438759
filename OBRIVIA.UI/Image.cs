/*
 * Saves a base64-encoded upload for an object property and returns where it was stored, plus text
 * to display. SaveFile loads the property's upload configuration, reads that configuration's
 * allowed-extension list from OBRIVIA_Configurations and rejects names whose extension is not
 * listed, unless the stored value is "*". The file work runs in a delegate passed to
 * Impersonate.startImpersonation. That delegate builds the target folder, fills placeholders from
 * form values, picks a file name that does not collide, writes the bytes and, for some root types,
 * makes a download link. Any exception leaves as a LocalizedException, and the DataManager is
 * closed in the finally block.
 */
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Security;
using OBRIVIA.Utilities;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace OBRIVIA.UI
{
    public class Image
    {
        /// <summary>
        /// Value is the stored path or name that SaveFile returns. Text is that same path for
        /// virtualResourcesPath, and a download link for the other root types.
        /// </summary>
        public class ImageRetHelper
        {
            public string Value;
            public string Text;
        }
        /// <summary>
        /// Mode, ObjectName, PropertyName and FormValues select the configuration. Name is used
        /// only for the extension check, while FileName becomes the stored name. An ObjectName of
        /// the literal string "null" skips naming and writes over the path in CurrentValue.
        /// </summary>
        public static ImageRetHelper SaveFile(string Mode, string ObjectName, string PropertyName, string FileName, string Base64, string CurrentValue, KeyValuePairs[] FormValues, string Name)
        {
            Impersonate m = new Impersonate();
            ImageRetHelper ret = new ImageRetHelper();
            DataManager dm = null;
            try
            {
                var conf = Edit.GetPropConfig(Mode, ObjectName, PropertyName, FormValues);
                dm = new Data.DataManager(OBRIVIA.Data.DataBase.GetInstalledDataBase(), false, null, null, null);
                // A null ExtensionId is sent as DBNull. The returned value is expected to be a
                // pipe-separated list of extensions.
                var x = Convert.ToString(dm.GetValue("SELECT VALUE FROM OBRIVIA_Configurations WHERE NAME = @Name", new List<DbParameter> { new SqlParameter("@Name", (object)conf.ExtensionId ?? DBNull.Value) }));
                string[] e = x.ToLower().Split('|');
                // The extension includes its dot and is lower-cased, so "photo.JPG" gives ".jpg".
                // With a stored value of ".png|.jpg", the file passes.
                var xx = Name.Contains(".") ? Name.Substring(Name.LastIndexOf(".")).ToLower() : String.Empty;
                if (e.Contains(xx) || (x == "*"))
                {
                    string rootpath = conf.RootPath;
                    // The delegate captures FileName and rootpath and reassigns both. The write
                    // step below relies on the rootpath value left by the naming step.
                    Func<object> a = delegate ()
                    {
                        byte[] Image = Convert.FromBase64String(Base64);
                        if (ObjectName != "null")
                        {
                            // Each run of characters outside letters, digits, "_", "." and "+"
                            // becomes one underscore. An underscore is then appended to the whole
                            // name.
                            FileName = new Regex("[^a-zA-Z0-9_.+]+").Replace(FileName, "_") + "_";
                            int attempt = 0;
                            if (rootpath.Length > 0)
                            {
                                // The missing trailing separator is added in the same style the
                                // path already uses, so the file name can be appended directly.
                                if ((!rootpath.EndsWith("/")) && (!rootpath.EndsWith(@"\")))
                                {
                                    if (rootpath.Contains(@"\"))
                                        rootpath += @"\";
                                    else
                                        rootpath += "/";
                                }
                                // Virtual root types get an application-relative "~" prefix so
                                // that MapPath and MapImagePath can resolve them. Physical types
                                // are left as configured.
                                if (conf.RootPathType != "physicalResourcesPath" && conf.RootPathType != "physicalResourcesPathRelative" && !rootpath.StartsWith("~/") && !rootpath.StartsWith(@"~\"))
                                {
                                    if (rootpath.Contains(@"\"))
                                        rootpath = @"~\" + rootpath;
                                    else
                                        rootpath = "~/" + rootpath;
                                }
                                var root = rootpath;
                                if (FormValues != null)
                                {
                                    foreach (KeyValuePairs keyValuePair in FormValues)
                                    {
                                        if (keyValuePair.Value != null)
                                        {
                                            // Form values are substituted into the path, so a
                                            // value with a parent segment is rejected before any
                                            // substitution happens.
                                            if (keyValuePair.Value.ToString().Split('/', '\\').Any(Utils.IsParentSegment))
                                            {
                                                throw new LocalizedException("UploadFile_WrongPath", LocalizedException.SeverityTypes.Error);
                                            }
                                            // Each "{Key}" in the root path is replaced by that
                                            // form value. Null values leave their placeholder in
                                            // place.
                                            root = Util.ReplaceStr(root, "{" + keyValuePair.Key + "}", keyValuePair.Value.ToString());
                                        }
                                    }
                                }
                                rootpath = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(root);
                                switch (conf.RootPathType)
                                {
                                    case "virtualResourcesPath":
                                        if (!Directory.Exists(GlobalVars.ConfToken.MapPath(rootpath)))
                                        {
                                            Directory.CreateDirectory(GlobalVars.ConfToken.MapPath(rootpath));
                                        }
                                        var newfilename = FileName;
                                        // The loop adds an increasing counter before the last dot
                                        // until no file exists. For example, if "a.png" is taken,
                                        // it tries "a_1.png", then "a_2.png". A name with no dot
                                        // makes Substring throw once a collision happens.
                                        while (System.IO.File.Exists(GlobalVars.ConfToken.MapPath(rootpath + newfilename)))
                                        {
                                            attempt++;
                                            newfilename = FileName.Substring(0, FileName.LastIndexOf(".")) + "_" + attempt.ToString() + FileName.Substring(FileName.LastIndexOf(".")).ToLower();
                                        }
                                        ret.Value = rootpath + newfilename;
                                        break;
                                    case "virtualImagesPath":
                                        if (!Directory.Exists(GlobalVars.ConfToken.MapImagePath(rootpath)))
                                        {
                                            Directory.CreateDirectory(GlobalVars.ConfToken.MapImagePath(rootpath));
                                        }
                                        var newimgfilename = FileName;
                                        while (System.IO.File.Exists(GlobalVars.ConfToken.MapImagePath(rootpath + newimgfilename)))
                                        {
                                            attempt++;
                                            newimgfilename = FileName.Substring(0, FileName.LastIndexOf(".")) + "_" + attempt.ToString() + FileName.Substring(FileName.LastIndexOf(".")).ToLower();
                                        }
                                        ret.Value = rootpath + newimgfilename;
                                        break;
                                    case "physicalResourcesPathRelative":
                                    case "physicalResourcesPath":
                                        if (!Directory.Exists(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(rootpath)))
                                        {
                                            Directory.CreateDirectory(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(rootpath));
                                        }
                                        var newfilename2 = FileName;
                                        while (System.IO.File.Exists(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(rootpath) + newfilename2))
                                        {
                                            attempt++;
                                            newfilename2 = FileName.Substring(0, FileName.LastIndexOf(".")) + "_" + attempt.ToString() + FileName.Substring(FileName.LastIndexOf(".")).ToLower();
                                        }
                                        // physicalResourcesPath stores only the file name, while
                                        // the relative variant stores the full resolved path. This
                                        // is why the write step below builds the full path
                                        // differently for each.
                                        ret.Value = conf.RootPathType == "physicalResourcesPath" ? newfilename2 : GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(rootpath) + newfilename2;
                                        break;
                                    default:
                                        throw new OBRIVIA.Exceptions.LocalizedException("ImagesConfig.RootPathTypeNotSupported.Exception", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Error, null);
                                }
                            }
                            else
                            {
                                // When no root path is configured, nothing is written and the
                                // configured empty-image value is returned.
                                ret.Value = GlobalVars.ConfToken.EmptyImg;
                                return ret;
                            }
                        }
                        else
                        {
                            // When overwriting, the caller's path is checked for parent segments
                            // before it is used as the target.
                            if (CurrentValue.Split('/', '\\').Any(Utils.IsParentSegment))
                            {
                                throw new LocalizedException("UploadFile_WrongPath", LocalizedException.SeverityTypes.Error);
                            }
                            ret.Value = CurrentValue;
                        }

                        // The target is rebuilt from ret.Value according to the same root type
                        // that was used when it was named.
                        switch (conf.RootPathType)
                        {
                            case "virtualResourcesPath":
                                System.IO.File.WriteAllBytes(GlobalVars.ConfToken.MapPath(ret.Value), Image);
                                ret.Text = ret.Value;
                                break;
                            case "virtualImagesPath":
                                System.IO.File.WriteAllBytes(GlobalVars.ConfToken.MapImagePath(ret.Value), Image);
                                // The link points to the mapped file, keeps the file after
                                // download and expires one hour from now.
                                var xd = new Download { Path = GlobalVars.ConfToken.MapImagePath(ret.Value), DeleteAfterDownload = false, ExpiredDate = DateTime.Now.AddHours(1) };
                                ret.Text = xd.GetLink(false, null);
                                break;
                            case "physicalResourcesPath":
                                // This uses rootpath as the delegate last left it. In the
                                // overwrite branch, that is the raw configured root.
                                System.IO.File.WriteAllBytes(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(rootpath) + ret.Value, Image);
                                var xdd = new Download { Path = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(rootpath) + ret.Value, DeleteAfterDownload = false, ExpiredDate = DateTime.Now.AddHours(1) };
                                ret.Text = xdd.GetLink(false, null);
                                break;
                            case "physicalResourcesPathRelative":
                                System.IO.File.WriteAllBytes(ret.Value, Image);
                                var xddd = new Download { Path = ret.Value, DeleteAfterDownload = false, ExpiredDate = DateTime.Now.AddHours(1) };
                                ret.Text = xddd.GetLink(false, null);
                                break;
                            default:
                                throw new OBRIVIA.Exceptions.LocalizedException("ImagesConfig.RootPathTypeNotSupported.Exception", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Error, null);
                        }

                        return ret;
                    };
                    // The delegate runs under impersonation, and its ImageRetHelper is passed back
                    // as the method's result.
                    return (ImageRetHelper)m.startImpersonation(a);
                }
                else
                {
                    // This is reached when the extension is not in the list and the list is not
                    // "*".
                    throw new OBRIVIA.Exceptions.LocalizedException("ImagesConfig.FileTypeNotSupported.Exception", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Error, null);
                }
            }
            catch (Exception ex)
            {
                // Every failure, including the LocalizedExceptions thrown above, is wrapped again,
                // so callers only see LocalizedException.
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error, null);
            }
            finally
            {
                // The DataManager serves only the extension lookup. It is closed whether the
                // upload succeeds or fails.
                if (dm != null)
                    dm.Close();
            }
        }
    }
}
