/*
 * Static process handlers for SysProcess. Each one does a single operation and reports the outcome
 * through Ret's Success, LastException, WarningMessage, JSCode or Data fields. The
 * connection-string handler opens a DataManager on a submitted connection string and returns
 * FormActions that refill a table list and a schema list. The user, import-setting and
 * local-storage handlers check entity permissions, save, and then either clear MyCache and
 * MySession or push a SignalR notification. The report import rewrites uploaded XML files, copies
 * them into a target folder under impersonation and registers new ones as entities. A finally
 * block then deletes the uploads.
 */
using OBRIVIA.Caching;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Security;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using System.Data.SqlClient;
using System.IO.Compression;
using System.Web;

using System.Linq.Expressions;
using oi = oa.oi;

namespace OBRIVIA
{
    public partial class SysProcess
    {

        /// <summary>
        /// Returns the FormActions the form should apply. The list is empty when the oi.aW() form
        /// value is blank, and the method returns null when any step throws, with the exception in
        /// Ret.LastException. Callers must therefore tell null apart from an empty list.
        /// </summary>
        public static List<FormAction> ProcessDependeciesConnString(FormSender aSender, ref ProcessHelper Ret)
        {
            try
            {
                List<FormAction> changes = new List<FormAction>();

                DataManager Conn = null;

                DataTable aData = new DataTable();
                DataTable aData2 = new DataTable();

                List<BaseCollection> l = new List<BaseCollection>();
                List<BaseCollection> lSchemas = new List<BaseCollection>();

                if (!Utilities.General.Util.IsBlank(aSender.FormValues[oi.aW()])) 
                {
                    // Conn.Type and a schema name are handed to SqlResources to build each listing
                    // query, so every query below runs against the newly submitted connection.
                    Conn = new DataManager(aSender.FormValues[oi.aW()].ToString(), false, null, null, null);
                    // The connection's InnerSchema is used when the change came from oi.aW()
                    // itself, or when the oi.Hf() value is null or equals oi.a(). A schema picked
                    // for an earlier connection is therefore never reused after the connection
                    // string changes.
                    if ((aSender.PropertyName == oi.aW()) || (aSender.FormValues[oi.Hf()] == null) || (aSender.FormValues[oi.Hf()].ToString() == oi.a()))
                        aData = Conn.DataTable(SqlResources.getDataTables(Conn.Type, Conn.InnerSchema));
                    else
                        aData = Conn.DataTable(SqlResources.getDataTables(Conn.Type, aSender.FormValues[oi.Hf()].ToString()));

                    // Each table row is keyed by the SQLValueField configured for property oi.bI()
                    // of object oi.le(), plus the oi.lf() column, so the items match that
                    // property's configuration.
                    foreach (DataRow d in aData.Rows)
                        l.Add(new BaseCollection() {{ Web.GlobalVars.ConfToken.ObjectsConfiguration[oi.le()].Properties[oi.bI()].SQLValueField, d[oi.lF()] },
                                                    { oi.lf(), d[oi.lf()] } });

                    // changeSQL with newSqlItems replaces the item list of oi.bI(). Whenever a
                    // connection string is present, this is the first action added.
                    changes.Add(new FormAction() {
                                PropertyName = oi.bI(),
                                changeSQL = true, newSqlItems = l

                            });

                    // The schema list is refilled only when oi.aW() changed or PropertyName is
                    // null. A change to the schema alone keeps the existing list.
                    if (aSender.PropertyName == oi.aW() || aSender.PropertyName == null)
                    {
                        aData2 = Conn.DataTable(SqlResources.getSchemaList(Conn.Type));
                        foreach (DataRow d in aData2.Rows)
                            lSchemas.Add(new BaseCollection() { { Web.GlobalVars.ConfToken.ObjectsConfiguration[oi.le()].Properties[oi.Hf()].SQLValueField, d[oi.lG()] } });

                        changes.Add(new FormAction() {
                            PropertyName = oi.Hf(),
                            changeSQL = true, newSqlItems = lSchemas
                        });
                    }

                    // This is the same condition as the table query's schema choice. The schema
                    // field is set to InnerSchema exactly when that schema produced the table
                    // list, so the shown value and the list agree.
                    if ((aSender.PropertyName == oi.aW()) || (aSender.FormValues[oi.Hf()] == null) || (aSender.FormValues[oi.Hf()].ToString() == oi.a()))
                    {
                        changes.Add(new FormAction
                        {
                            PropertyName = oi.Hf(),
                            changeValue = true,
                            newValue = Conn.InnerSchema
                        });
                    }
                }

                Ret.Success = true;
                return changes;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return null;
            }
        }

        /// <summary>
        /// The photo is saved only when the entity's oi.ar() value equals the current UserId, or
        /// when the user's RoleId equals oi.DO(). Any other caller gets oi.lg() as a warning with
        /// Success true and a true return, and nothing is stored. Callers must check WarningMessage
        /// to see that the photo was not changed.
        /// </summary>
        public static Boolean ChangePhoto(EntityObject Entity, string Photo, ref ProcessHelper Ret)
        {
            try
            {
                if (Entity.ConfToken.UserSecurity.UserId.Equals(Entity[oi.ar()]) ||
                    Entity.ConfToken.UserSecurity.RoleId == oi.DO())
                {
                    Entity[oi.Gw()] = Photo;
                    // If UpdateProcess fails, the entity's own LastException is copied to Ret and
                    // false is returned.
                    if (Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard))
                    {
                        Ret.Success = true;
                        return true;
                    }

                    Ret.LastException = Entity.LastException;
                    Ret.Success = false;
                    return false;

                }

                Ret.WarningMessage = oi.lg();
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
        /// A denied update returns false with a LocalizedException in Ret.LastException, and
        /// Ret.Success is not assigned on that path.
        /// </summary>
        public static Boolean UpdateUser(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanUpdate)
                {
                    Ret.LastException = new LocalizedException(oi.bQ());
                    return false;
                }

                // oi.lH() is kept as an upper-case copy of oi.Fz(), and oi.lh() as one of oi.lI().
                // Each is written only when it differs. For example, if oi.Fz() holds "abc",
                // oi.lH() becomes "ABC".
                if (Entity[oi.lH()].ToString() != Entity[oi.Fz()].ToString().ToUpper())
                    Entity[oi.lH()] = Entity[oi.Fz()].ToString().ToUpper();

                if (Entity[oi.lh()].ToString() != Entity[oi.lI()].ToString().ToUpper())
                    Entity[oi.lh()] = Entity[oi.lI()].ToString().ToUpper();

                // The changed rows are captured before saving so that the Original and Current
                // versions of oi.li() can still be compared after UpdateProcess.
                DataTable dtAfter = Entity.GetData.Tables[0].GetChanges();

                if (Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard))
                {
                    string oldCode = dtAfter.Rows[0][oi.li(), DataRowVersion.Original].ToString();
                    // The script in oi.E() is returned only when oi.li() actually changed and the
                    // edited user is the signed-in user, i.e. its oi.ar() equals
                    // UserSecurity.UserId.
                    if (dtAfter.Rows[0][oi.li(), DataRowVersion.Current].ToString() != oldCode && Entity[oi.ar()].ToString()== Ret.ConfToken.UserSecurity.UserId)
                    {
                        Ret.JSCode = oi.E();
                    }

                    // Both caches are cleared only after a successful save, so a failed update
                    // leaves cached data in place.
                    MyCache.Clear();
                    MySession.Clear();

                    Ret.Success = true;
                    return true;
                }

                Ret.Success = false;
                Ret.LastException = Entity.LastException;

                return false;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;

                return false;
            }
        }
        /// <summary>
        /// Reports is parsed as JSON whose items each carry a file property. A blank value, or one
        /// equal to oi.lJ(), returns success with a translated warning and touches no files.
        /// Parsing runs before the try block, so malformed JSON throws to the caller instead of
        /// being reported through Ret.
        /// </summary>
        public static Boolean ImportDevExpressERP(EntityObject Entity, string Path, Boolean Overwrite, ProcessHelper Ret, string Reports = null)
        {
            string currentUserId = oi.a();
            Translator rs = new Translator();
            if (Utilities.General.Util.IsBlank(Reports) || Reports == oi.lJ())
            {
                Ret.Success = true;
                Ret.WarningMessage = rs.Translate(oi.lj(), Localization.eTranslation_Areas.SaveSettings);
                return true;
            }

            dynamic oReports = JsonConvert.DeserializeObject(Reports);

            try
            {
                // If Path ends with neither oi.Bq() nor oi.HN(), it gets oi.HN() when it already
                // contains oi.HN(), and oi.Bq() otherwise. The later Path + folderName + ext
                // therefore joins cleanly.
                if (!Path.EndsWith(oi.Bq()) && !Path.EndsWith(oi.HN()))
                    Path = Path + (Path.Contains(oi.HN())?oi.HN(): oi.Bq());

                string folderPath = Ret.ConfToken.MapPath(Path);
                if (!Directory.Exists(folderPath))
                    Directory.CreateDirectory(folderPath);

                foreach (var item in oReports)
                {
                    string dxPath = Ret.ConfToken.MapPath(item.file.ToString());
                    // folderName is the upload's file name without extension, with oi.Cg()
                    // replaced by oi.K(). It serves as both the copied file's name and the
                    // entity's name, so two uploads that normalise to the same name land on the
                    // same destination.
                    string folderName = System.IO.Path.GetFileNameWithoutExtension(dxPath).Replace(oi.Cg(), oi.K());
                    string ext = System.IO.Path.GetExtension(dxPath);
                    string destDxPath = System.IO.Path.Combine(folderPath, folderName + ext);

                    // Only files with extension oi.lk() are rewritten, copied and registered.
                    // Other files are skipped here but are still deleted in the finally block.
                    if (ext == oi.lk())
                    {
                        XDocument xdoc = XDocument.Load(dxPath);
                        // Selects oi.fA() elements whose oi.lL() attribute starts with oi.kb().
                        // Each value is normalised the same way as folderName, so references point
                        // at the renamed copies.
                        IEnumerable<XElement> elementsToFix = xdoc.Descendants().Where(d => d.Attributes(oi.lL()) != null
                                                                                     && d.Name == oi.fA()
                                                                                     && d.Attribute(oi.lL()).Value.StartsWith(oi.kb()));

                        foreach (XElement element in elementsToFix)
                        {
                            string folName = System.IO.Path.GetFileNameWithoutExtension(Ret.ConfToken.MapPath(element.Attribute(oi.lL()).Value)).Replace(oi.Cg(), oi.K());
                            element.Attribute(oi.lL()).Value = folName;
                        }

                        // The rewritten document is saved over the upload before copying, so the
                        // copy carries the updated references.
                        xdoc.Save(dxPath);

                        Impersonate imp = new Impersonate();

                        // With Overwrite false, an existing destination makes File.Copy throw
                        // IOException. The catch reports it, and files copied earlier in the loop
                        // stay in place.
                        imp.startImpersonation(delegate
                        {
                            File.Copy(dxPath, destDxPath, Overwrite);
                            return null;
                        });

                        // The entity is looked up by a filter built from folderName. A record is
                        // inserted only when none exists, so re-importing the same name replaces
                        // the file but adds no second record.
                        EntityObject oSass= new EntityObject(oi.lb(), oi.ll() + folderName + oi.Bo(), Ret.ConfToken);
                        if (oSass.IsNew)
                        {
                            oSass[oi.bF()] = folderName;
                            oSass[oi.lM()] = folderName;
                            oSass[oi.bA()] = oi.lm();
                            oSass[oi.lc()] = Path + folderName + ext;
                            oSass[oi.Gm()] = oi.lN();

                            // A failed insert throws a LocalizedException wrapping
                            // oSass.LastException, which ends the loop and is reported through the
                            // catch.
                            if(!oSass.Insert())
                                throw new LocalizedException(oSass.LastException, oi.ln(), oi.lb());
                        }
                    }
                }

                //It's moved here due to AppPoolIdentity issues, it still uses current user to Put JSCode
                if (!Utilities.General.Util.IsBlank(currentUserId))
                {
                    Ret.JSCode = oi.lO() + currentUserId + oi.dP();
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
            finally
            {
                // Runs after success, failure or a skipped extension alike. Every upload listed in
                // Reports is deleted, including files the loop never reached.
                foreach (var item in oReports)
                {
                    string dxPath = Ret.ConfToken.MapPath(item.file.ToString());
                    if (File.Exists(dxPath))
                        File.Delete(dxPath);
                }
            }
        }

        /// <summary>
        /// A denied insert returns false without assigning Ret.Success. After a successful insert,
        /// JSCode wraps the oi.ib() value between oi.lo() and oi.lP(). The update handler differs
        /// only by ending with oi.lp().
        /// </summary>
        public static Boolean InsertImportSetting(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanInsert)
                {
                    Ret.LastException = new LocalizedException(oi.bP());
                    return false;
                }

                if (Entity.InsertProcess(Entity.TableName,ObjectSettings.eUpdateType.Standard))
                {
                    
                    MyCache.Clear();
                    MySession.Clear();

                    // The oi.ib() value is read after InsertProcess, so the script uses the value
                    // the saved entity holds.
                    Ret.JSCode = oi.lo() + Entity[oi.ib()].ToString() + oi.lP();

                    Ret.Success = true;
                    return true;
                }

                Ret.Success = false;
                Ret.LastException = Entity.LastException;

                return false;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;

                return false;
            }
        }
        public static Boolean UpdateImportSetting(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanUpdate)
                {
                    Ret.LastException = new LocalizedException(oi.bQ());
                    return false;
                }

                if (Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard))
                {
                    MyCache.Clear();
                    MySession.Clear();

                    Ret.JSCode = oi.lo() + Entity[oi.ib()].ToString() + oi.lp();

                    Ret.Success = true;
                    return true;
                }

                Ret.Success = false;
                Ret.LastException = Entity.LastException;

                return false;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;

                return false;
            }
        }
        /// <summary>
        /// After the row is deleted, every file directly inside the oi.ld() folder is removed under
        /// impersonation, and then the folder itself. Directory.Delete without recursion throws if
        /// a subfolder remains. In that case the row is already gone but Ret reports failure and
        /// the caches are not cleared.
        /// </summary>
        public static Boolean DeleteImportSetting(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanDelete)
                {
                    Ret.LastException = new LocalizedException(oi.lQ());
                    return false;
                }
                
                if(Entity.DeleteProcess(Entity.TableName,ObjectSettings.eUpdateType.Standard))
                {
                    Impersonate imp = new Impersonate();

                    imp.startImpersonation(delegate
                    {
                        foreach (string file in Directory.GetFiles(Ret.ConfToken.MapPath(Entity[oi.ld()].ToString())))
                            File.Delete(file);

                        Directory.Delete(Ret.ConfToken.MapPath(Entity[oi.ld()].ToString()));
                        return null;
                    });

                    MyCache.Clear();
                    MySession.Clear();

                    Ret.JSCode = oi.lq();

                    Ret.Success = true;
                    return true;
                }

                Ret.Success = false;
                Ret.LastException = Entity.LastException;

                return false;

            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;

                return false;
            }
        }

        /// <summary>
        /// After a successful save, the owning user is loaded by the oi.Bi() value. A Push/Notify
        /// event with oi.Bi(), oi.lS(), oi.ls() and oi.dU() is then sent to the user named by that
        /// entity's oi.Fz() value.
        /// </summary>
        public static bool UpdateLocalStorage(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanUpdate)
                {
                    Ret.LastException = new LocalizedException(oi.bQ());
                    return false;
                }

                if (Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard))
                {
                    EntityObject userEntity = new EntityObject(oi.lR(), oi.lr() + Entity[oi.Bi()].ToString() +oi.Bo(), Ret.ConfToken);

                    Dictionary<string, object> sndr = new Dictionary<string, object>() { { oi.Bi(), Entity[oi.Bi()].ToString() }, { oi.lS(), Entity[oi.lS()].ToString() }, { oi.ls(), Entity[oi.ls()].ToString() }, { oi.dU(), Entity[oi.dU()].ToString() } };
                    ((ISignalRProvider)ServiceProvider.Provider.GetService(typeof(ISignalRProvider))).FireGenericUserEvent(new EventHelper(OBRIVIA.Interfaces.SignalR.Events.eEventClass.Push, OBRIVIA.Interfaces.SignalR.Events.eEventType.Notify) { sender = sndr, masterIdentity = oi.lT() }, userEntity[oi.Fz()].ToString());

                    Ret.Success = true;
                    return true;
                }

                Ret.Success = false;
                Ret.LastException = Entity.LastException;

                return false;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;

                return false;
            }
        }
        /// <summary>
        /// Works like the update handler. It sends only oi.Bi(), oi.lS() and oi.ls(), and uses
        /// oi.lt() as masterIdentity in place of oi.lT().
        /// </summary>
        public static bool DeleteLocalStorage(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanDelete)
                {
                    Ret.LastException = new LocalizedException(oi.lQ());
                    return false;
                }

                if (Entity.DeleteProcess(Entity.TableName, ObjectSettings.eUpdateType.Standard))
                {
                    EntityObject userEntity = new EntityObject(oi.lR(), oi.lr() + Entity[oi.Bi()].ToString() + oi.Bo(), Ret.ConfToken);

                    Dictionary<string, object> sndr = new Dictionary<string, object>() { { oi.Bi(), Entity[oi.Bi()].ToString() }, { oi.lS(), Entity[oi.lS()].ToString() }, { oi.ls(), Entity[oi.ls()].ToString() }};
                    ((ISignalRProvider)ServiceProvider.Provider.GetService(typeof(ISignalRProvider))).FireGenericUserEvent(new EventHelper(OBRIVIA.Interfaces.SignalR.Events.eEventClass.Push, OBRIVIA.Interfaces.SignalR.Events.eEventType.Notify) { sender = sndr, masterIdentity = oi.lt() }, userEntity[oi.Fz()].ToString());
                    Ret.Success = true;
                    return true;
                }

                Ret.Success = false;
                Ret.LastException = Entity.LastException;

                return false;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;

                return false;
            }
        }

        /// <summary>
        /// The check cannot fail here. Its result is stored in Ret.Data under oi.lU(), and Success
        /// is always set to true.
        /// </summary>
        public static Boolean IsRunningInVisualStudio(ref ProcessHelper Ret)
        {
            Boolean isVs = Utilities.General.Util.IsRunningInVisualStudio();
            Ret.Data[oi.lU()] = isVs;

            Ret.Success = true;
            return true;
        }
    }
}
