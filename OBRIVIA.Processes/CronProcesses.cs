/*
 * Background jobs that move queued messages and notices through two stages. BuildMailAndNotices
 * runs per-token SELECT statements and writes their rows as mail, notice, notice-recipient and SMS
 * records through InsertMails, InsertNotices, InsertNoticeUsers and InsertSms. SendMails and
 * SendSms read pending records through stored procedures, deliver them, and report back to the
 * database which ids succeeded and which failed. The three job methods report through the caller's
 * ProcessHelper, setting Success and LastException instead of throwing. The Insert helpers throw
 * on bad input, so BuildMailAndNotices can roll back the token's open transaction and add a line
 * to its combined error text. CheckCronExpression validates Quartz cron strings and is called by
 * InsertCronTrigger and UpdateCronTrigger before they save a trigger entity.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Text;
using Quartz;
using Microsoft.Data.SqlClient;
using System.Net.Mail;
using OBRIVIA.Security;
using OBRIVIA.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Utilities.General;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Mails;

namespace OBRIVIA
{
    /// <summary>
    /// Static entry points for scheduled jobs; the class declares no fields, so every call works
    /// only with the ProcessHelper it is given and the DataManager instances it creates or
    /// receives.
    /// </summary>
    public class CronProcesses
    {
        /// <summary>
        /// Revisa el flxEmails para buscar si tiene 
        /// registros sin procesar y los envía.
        /// </summary>
        public static bool SendMails(EntityObject Entity, ref ProcessHelper Ret)
        {
            // Created before the try so the sending loop below can run through
            // imp.startImpersonation; the stored procedure read and the result writes after the
            // loop happen outside that call.
            Impersonate imp = new Impersonate();
            try
            {
                DataSet ds = new DataSet();
                // Both collections are keyed by the mail row id as text: PostActCol gathers ids
                // that went out, ErrCol maps an id to the message of the error that stopped it.
                BaseCollection ErrCol = new BaseCollection(), PostActCol = new BaseCollection(); // ERROR COLLECTION
                // The same DataManager reads the pending mails and later writes the outcomes back.
                DataManager dm = new DataManager("ConfConnectionString");

                BaseCollection parameters = new BaseCollection();
                // The stored procedure fills two named tables, mails and attachments, into ds.
                // When the call fails or returns no mail rows the loop is skipped, both
                // collections stay empty, and the method still ends with Success true.
                if (dm.ExecuteStoredResult("dbo.spsPendingMails", parameters, ref ds, "mails,attachments") && ds.Tables["mails"].Rows.Count > 0)
                    imp.startImpersonation(() =>
                    {
                        // Each mail is handled on its own: a failure is recorded in ErrCol under
                        // the row id and the loop moves on, so one bad mail does not stop the
                        // rest.
                        foreach (DataRow row in ds.Tables["mails"].Rows)
                        {
                            try
                            {
                                List<Attachment> attachments = new List<Attachment>();
                                DataView dvAttach = new DataView(ds.Tables["attachments"]);
                                // Keeps only the attachment rows that belong to this mail; for a
                                // mail with id 42 the filter reads MailId = 42.
                                dvAttach.RowFilter = String.Format("MailId = {0}", row["id"]);

                                foreach (DataRowView drv in dvAttach)
                                {
                                    try
                                    {
                                        // The attachment is opened from the stored full path and
                                        // named after the object column. A failure here is wrapped
                                        // and rethrown, so the whole mail is skipped; because the
                                        // per-mail catch records the inner exception's message,
                                        // ErrCol gets the original file error rather than the
                                        // wrapper text.
                                        attachments.Add(new Attachment(drv["fullpath"].ToString()) { Name = drv["object"].ToString() });
                                    }
                                    catch (Exception ex)
                                    {
                                        throw new InvalidOperationException("Error al adjuntar el fichero", ex);
                                    }
                                }

                                // The id reaches PostActCol only if the attachment loop and
                                // SendTemplateMail both finished without throwing.
                                Mail.SendTemplateMail(row["omEmailDest"].ToString(), row["omContent"].ToString(), row["omBody"].ToString(), row["omBody"].ToString(), String.Empty, attachments, row["rCAM_ID"].ToString(), null, null, row["signature"].ToString(), row["omOrigen"].ToString(), row["sofLanguage"].ToString(), row["omSubject"].ToString(), null, null);
                                PostActCol.Add(row["id"].ToString(), row["id"]);
                            }
                            catch (Exception ex)
                            {
                                //Si hay un error aquí, el correo no se habrá enviado
                                ErrCol.Add(row["id"].ToString(), (ex.InnerException ?? ex).Message);
                            }
                        }
                        // The lambda's result is fixed; per-mail outcomes leave it only through
                        // PostActCol and ErrCol, which the code after this call reads.
                        return true;
                    });

                // All successful ids go to the database in one stored procedure call as a single
                // pipe-separated string.
                if (PostActCol.Count > 0) // REALIZAR POST-ACCIONES
                {
                    BaseCollection parameters1 = new BaseCollection();

                    StringBuilder sb = new StringBuilder();

                    foreach (string key in PostActCol.Keys)
                    {
                        sb.Append(key + "|"); //convert list rows ok into string separate by |
                    }
                    // Drops the trailing separator: ids 5, 8 and 12 give 5|8|12| and then 5|8|12.
                    // This block runs only when PostActCol has at least one key, so the string is
                    // never empty when Remove is called.
                    parameters1.Add("rows", sb.ToString().Remove(sb.ToString().Length - 1, 1));

                    dm.ExecuteStored("dbo.spsPendingMailsEnd", parameters1);
                }

                if (ErrCol.Count > 0) // GUARDAR ERRORES
                {
                    BaseCollection parameters2 = new BaseCollection();

                    // for rows with error, call stored procedure inserting each row
                    foreach (var miReg in ErrCol)
                    {
                        parameters2.Add("id", miReg.Key);
                        parameters2.Add("error", miReg.Value);

                        // execute stored procedure per record
                        dm.ExecuteStored("spsPendingMailsErr", parameters2);
                        // Emptied after each call so the next pass adds id and error to a fresh
                        // collection and every spsPendingMailsErr call carries exactly one failed
                        // row.
                        parameters2.Clear();
                    }
                }


                // Success reports that the job ran, not that every mail was sent; per-mail
                // failures reach the database only through spsPendingMailsErr.
                Ret.Success = true;
                return true;
            }
            catch (Exception e)
            {
                // Reached by exceptions outside the per-mail catch, such as a failing stored
                // procedure call; any result writes that had not run yet are skipped.
                Ret.Success = false;
                Ret.LastException = e;
                return Ret.Success;
            }
        }
        /// <summary>
        /// Same flow as SendMails for SMS: read pending rows, send each through Sms.AbhSendSms,
        /// report the good ids in one call and the failed ids one call each. Ret is handed to every
        /// send, and its Success is set again after the loop, so the final value reflects the job,
        /// not the last send.
        /// </summary>
        public static bool SendSms(EntityObject Entity, ref ProcessHelper Ret)
        {
            // Created outside the try so the finally block can close it on every path, including
            // an early exception.
            DataManager dm = new DataManager("ConfConnectionString");
            try
            {
                DataTable SmsList = new DataTable();
                BaseCollection PostActCol = new BaseCollection(), ErrCol = new BaseCollection(), parameters = new BaseCollection();

                // A failed read or an empty result skips the loop; with nothing collected, the
                // method still returns true.
                if (dm.ExecuteStoredResult("spsPendingSms", parameters, ref SmsList) && SmsList.Rows.Count > 0)
                {
                    foreach (DataRow row in SmsList.Rows) //for each row, launch subprocess
                    {
                        try
                        {
                            // A false return becomes an exception with Ret.LastException as inner,
                            // so the catch records the send's own error message; when
                            // LastException is null, the wrapper text Error al enviar SMS is
                            // recorded instead.
                            if (Sms.AbhSendSms(Entity, row["nTelephone"].ToString(), row["nMessage"].ToString(), ref Ret))
                                PostActCol.Add(row["id"].ToString(), row["id"]);
                            else
                                throw new InvalidOperationException("Error al enviar SMS", Ret.LastException);
                        }
                        catch (Exception ex)
                        {
                            //Si hay un error aquí, el sms no se habrá enviado
                            ErrCol.Add(row["id"].ToString(), (ex.InnerException ?? ex).Message);
                        }
                    }
                }

                if (PostActCol.Count > 0) // REALIZAR POST-ACCIONES
                {
                    BaseCollection parameters1 = new BaseCollection();

                    StringBuilder sb = new StringBuilder();

                    foreach (string key in PostActCol.Keys)
                    {
                        sb.Append(key + "|"); //convert list rows ok into string separate by |
                    }
                    // Same trailing-separator trim as in SendMails, for example 3|7| becomes 3|7.
                    parameters1.Add("rows", sb.ToString().Remove(sb.ToString().Length - 1, 1));

                    dm.ExecuteStored("dbo.spsPendingSmsEnd", parameters1);
                }

                if (ErrCol.Count > 0) // GUARDAR ERRORES
                {
                    BaseCollection parameters2 = new BaseCollection();

                    // for rows with error, call stored procedure inserting each row
                    foreach (var miReg in ErrCol)
                    {
                        parameters2.Add("id", miReg.Key);
                        parameters2.Add("error", miReg.Value);

                        // execute stored procedure per record
                        dm.ExecuteStored("spsPendingSmsErr", parameters2);
                        // Emptied between calls so each spsPendingSmsErr call gets one id and one
                        // error.
                        parameters2.Clear();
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
            finally
            {
                // Runs after the result writes on success and after the catch on failure.
                dm.Close();
            }
        }

        /// <summary>
        /// ex sp "sMAILNoticesBuild"
        /// </summary>
        public static bool BuildMailAndNotices(IEntity Entity, ref ProcessHelper Ret)
        {
            // Entity must be an EntityCollection of token settings rows; each row names a
            // connection and up to three SELECT statements whose results become mails, notices and
            // SMS records. Each phase runs in its own transaction on the token's DataManager, and
            // a token's errors are appended to sb while the loop moves on to the next token.
            try
            {
                StringBuilder sb = new StringBuilder();
                // Set by any token that fails, so the method returns false if at least one token
                // failed, even when others succeeded.
                bool bProcError = false;

                foreach (EntityObject obj in (EntityCollection)Entity)
                {
                    // A token without a connection is reported and skipped; no DataManager is
                    // opened for it.
                    if (Util.IsBlank(obj["sofConnection"].ToString()))
                    {
                        sb.AppendLine(String.Format("El token '{0}' falla al ejecutar el select {1}", obj["token"], "sin cadena de conexión"));
                        bProcError = true;
                    }
                    else
                    {
                        // Declared outside the try so the finally block can roll back and close it
                        // whatever happens.
                        DataManager dm = null;
                        try
                        {
                            dm = new DataManager(obj["sofConnection"].ToString());
                            // Set on the connection before any of this token's queries run.
                            dm.Timeout = 180;
                            //PROCESO DE LOS CORREOS --------------------------------------------------

                            if (!Util.IsBlank(obj["sFuncSelect"].ToString()))
                            {
                                // Mail phase: rows from sFuncSelect become flxEmail records, then
                                // the optional sFuncSelectOk statement runs in the same
                                // transaction, so both are committed or rolled back together.
                                dm.BeginTrans();

                                // The SELECT text comes from the token row and runs without
                                // parameters inside the open transaction.
                                DataTable dt = dm.DataTable(obj["sFuncSelect"].ToString(), null);

                                DataManager dmParent = null;
                                // Only for the dbglobal connection, compared case-insensitively
                                // through ToLower, are the new records created on dm itself and so
                                // join this transaction; for any other connection InsertMails
                                // receives null and builds its entities from the token alone.
                                if (obj["sofConnection"].ToString().ToLower() == "dbglobal")
                                    dmParent = dm;


                                // An exception thrown inside InsertMails skips the rest of this
                                // token, including the notice and SMS phases, and is reported by
                                // the catch below.
                                if (InsertMails(dt, dmParent, obj.ConfToken))
                                {
                                    if (!Util.IsBlank(obj["sFuncSelectOk"].ToString()))
                                    {
                                        dm.ExecuteSql(obj["sFuncSelectOk"].ToString());
                                        // Whether the phase commits depends on dm.LastException
                                        // after the Ok statement; when it is set, the mails
                                        // inserted in this phase are rolled back.
                                        if (dm.LastException == null)
                                            dm.CommitTrans();
                                        else
                                            dm.RollbackTrans();
                                    }
                                    else
                                        dm.CommitTrans();
                                }
                                else
                                {
                                    dm.RollbackTrans();
                                    sb.AppendLine(String.Format("El token '{0}' falla al ejecutar el select {1}", obj["token"], dm.LastException.Message));
                                    bProcError = true;
                                }
                            }

                            //PROCESO DE LAS NOTIFICACIONES -------------------------------------------
                            if (!Util.IsBlank(obj["sFuncSelectNotice"].ToString()))
                            {
                                // Notice phase: notice rows come from sFuncSelectNotice and
                                // recipient rows from sFuncUsersNotice, both read inside the same
                                // transaction.
                                dm.BeginTrans();

                                DataTable dtNoticeNotification = dm.DataTable(obj["sFuncSelectNotice"].ToString(), null);
                                // Recipient rows are read once per token; InsertNotices may link
                                // all of them to each notice that has no recipient column of its
                                // own.
                                DataTable dtNoticeUsers = dm.DataTable(obj["sFuncUsersNotice"].ToString(), null);

                                DataManager dmParent = null;
                                if (obj["sofConnection"].ToString().ToLower() == "dbglobal")
                                    dmParent = dm;
                                // Earlier phases stay committed: if this phase fails after the
                                // mail phase committed, only the notice work is rolled back.
                                if (InsertNotices(dtNoticeNotification, dtNoticeUsers, dmParent, obj.ConfToken))
                                {
                                    if (!Util.IsBlank(obj["sFuncSelectNoticeOk"].ToString()))
                                    {
                                        dm.ExecuteSql(obj["sFuncSelectNoticeOk"].ToString());
                                        if (dm.LastException == null)
                                            dm.CommitTrans();
                                        else
                                            dm.RollbackTrans();
                                    }
                                    else
                                        dm.CommitTrans();
                                }
                                else
                                {
                                    dm.RollbackTrans();
                                    sb.AppendLine(String.Format("El token '{0}' falla al generar los avisos {1}", obj["token"], dm.LastException.Message));
                                    bProcError = true;
                                }

                            }
                            
                            //PROCESO DE LAS NOTIFICACIONES SMS -------------------------------------------
                            if (!Util.IsBlank(obj["sFuncSelectSms"].ToString()))
                            {
                                // SMS phase, same pattern with flxSMS records and the optional
                                // sFuncSelectSmsOk statement.
                                dm.BeginTrans();

                                DataTable dtSms = dm.DataTable(obj["sFuncSelectSms"].ToString(), null);

                                DataManager dmParent = null;
                                if (obj["sofConnection"].ToString().ToLower() == "dbglobal")
                                    dmParent = dm;
                                if (InsertSms(dtSms, dmParent, obj.ConfToken))
                                {
                                    if (!Util.IsBlank(obj["sFuncSelectSmsOk"].ToString()))
                                    {
                                        dm.ExecuteSql(obj["sFuncSelectSmsOk"].ToString());
                                        if (dm.LastException == null)
                                            dm.CommitTrans();
                                        else
                                            dm.RollbackTrans();
                                    }
                                    else
                                        dm.CommitTrans();
                                }
                                else
                                {
                                    dm.RollbackTrans();
                                    sb.AppendLine(String.Format("El token '{0}' falla al generar los sms {1}", obj["token"], dm.LastException.Message));
                                    bProcError = true;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            //rollback, se ejecuta el InTrans del finally
                            sb.AppendLine(String.Format("El token '{0}' falla al generar los avisos {1}", obj["token"], Util.ReadInnerExceptions(ex)));
                            // One token's error does not stop the loop; the next token gets its
                            // own DataManager.
                            bProcError = true;
                        }
                        finally
                        {
                            if (dm != null)
                            {
                                // Rolls back when an exception left a phase between BeginTrans and
                                // its commit or rollback; the connection is then closed before the
                                // next token starts.
                                if (dm.InTrans)
                                    dm.RollbackTrans();
                                dm.Close();
                            }
                        }
                    }
                }
                // Success is false when any token failed; tokens that succeeded keep their
                // committed work either way.
                Ret.Success = !bProcError;

                if (bProcError)
                    Ret.LastException = new ArgumentException(sb.ToString());//La excepción contiene los errores de cada token.

                return !bProcError;
            }
            catch (Exception ex)
            {
                // Reached for failures outside the per-token handling, for example an
                // InvalidCastException when Entity is not an EntityCollection.
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Create mails
        /// </summary>
        private static bool InsertMails(DataTable dt, DataManager dm, ConfToken tokConfToken)
        {
            // Writes one flxEmail record per row of dt, copying known columns when present.
            // rCAM_ID, omEmailDest, omContent and omBody are required, and a missing one throws;
            // every exception leaves wrapped as Error al enviar los mails so the caller can roll
            // back. An empty table returns true without any column check.
            try
            {
                // Reused across rows; its contents are read only for a row that set bCorreos
                // itself.
                BaseCollection Attach = new BaseCollection();
                bool bCorreos = false;

                foreach (DataRow dr in dt.Rows)
                {
                    EntityObject eoMail;
                    // Reset per row so a previous mail's attachment records are not inserted again
                    // for this one.
                    bCorreos = false;

                    // With a null dm the entity is built from the token alone; otherwise it uses
                    // the caller's DataManager.
                    if (dm == null)
                        eoMail = new EntityObject("flxEmail", tokConfToken);
                    else
                        eoMail = new EntityObject("flxEmail", tokConfToken, dm);

                    if (dt.Columns.Contains("sofLanguage"))
                        eoMail["sofLanguage"] = dr["sofLanguage"];

                    if (dt.Columns.Contains("rCAM_ID"))
                        eoMail["rCAM_ID"] = dr["rCAM_ID"];
                    else
                        throw new ArgumentException("El registro debe contener un campo rCAM_ID");


                    // Environment.NewLine sequences are stripped from the address; origin and
                    // subject below get the same treatment.
                    if (dt.Columns.Contains("omEmailDest"))
                        eoMail["omEmailDest"] = dr["omEmailDest"].ToString().Replace(System.Environment.NewLine, String.Empty);
                    else
                        throw new ArgumentException("El registro debe contener un campo omEmailDest");

                    // Origin and subject are optional: a missing column or a blank value leaves
                    // the entity field unset.
                    if (dt.Columns.Contains("omOrigen") && !Util.IsBlank(dr["omOrigen"]))
                        eoMail["omOrigen"] = dr["omOrigen"].ToString().Replace(System.Environment.NewLine, String.Empty);

                    if (dt.Columns.Contains("omSubject") && !Util.IsBlank(dr["omSubject"]))
                        eoMail["omSubject"] = dr["omSubject"].ToString().Replace(System.Environment.NewLine, String.Empty);

                    if (dt.Columns.Contains("omContent"))
                        eoMail["omContent"] = dr["omContent"];
                    else
                        throw new ArgumentException("El registro debe contener un campo omContent");

                    if (dt.Columns.Contains("omBody"))
                        eoMail["omBody"] = dr["omBody"];
                    else
                        throw new ArgumentException("El registro debe contener un campo omBody");

                    if (dt.Columns.Contains("rSES_USERID"))
                        eoMail["rSES_USERID"] = dr["rSES_USERID"];

                    if (dt.Columns.Contains("_rOBJ_ID"))
                        eoMail["_rOBJ_ID"] = dr["_rOBJ_ID"];

                    if (dt.Columns.Contains("signature"))
                        eoMail["signature"] = dr["signature"];

                    if (dt.Columns.Contains("uLOG_USER"))
                        eoMail["uLOG_USER"] = dr["uLOG_USER"];

                    if (dt.Columns.Contains("uLOG_TIME"))
                        eoMail["uLOG_TIME"] = dr["uLOG_TIME"];

                    // The attach column holds pipe-separated document codes; for example A1|B2
                    // gives two codes for InsertMailAttach to look up.
                    if (dt.Columns.Contains("attach") && !Util.IsBlank(dr["attach"].ToString()))
                    {
                        Attach = InsertMailAttach(dr["attach"].ToString().Split(new char[] { '|' }), eoMail);
                        bCorreos = true;
                    }

                    eoMail["bProcesado"] = 1;

                    // The mail must be saved before its attachment rows, because they take the new
                    // mail's id from eoMail[id].
                    if (!eoMail.Update(true))
                        throw new InvalidOperationException(eoMail.LastException.Message, eoMail.LastException);

                    //Hay attachments con el path
                    if (bCorreos)
                    {
                        foreach (mAttachment a in Attach.Values)
                        {
                            // Each attachment record links the stored path and file name to the
                            // mail through infoid; it is built from the token only, not through
                            // dm.
                            EntityObject AttachEnt = new EntityObject("sIINotificationsAttachments", tokConfToken)
                            {
                                ["infoid"] = eoMail["id"],
                                ["path"] = a.path,
                                ["object"] = a.Name
                            };

                            AttachEnt.Insert(true);
                        }
                    }

                }
                return true;
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Error al enviar los mails", ex);
            }
        }

        /// <summary>
        /// Looks up the documents whose TK_CODHAS is in ids and returns them as mAttachment entries
        /// keyed MailAttach0, MailAttach1 and so on; on any exception it returns null instead of
        /// throwing.
        /// </summary>
        private static BaseCollection InsertMailAttach(string[] ids, EntityObject Entity)
        {
            StringBuilder sb = new StringBuilder();
            BaseCollection Attachments = new BaseCollection();
            try
            {
                string ParamNombre = "@Id_", Query;
                List<DbParameter> parameters = new List<DbParameter>();
                int index = 0;

                foreach (string id in ids)
                {
                    // One named parameter per id keeps the values out of the SQL text: ids A and B
                    // give the list @Id_0,@Id_1, plus two matching SqlParameters.
                    sb.Append(ParamNombre + index + ",");
                    parameters.Add(new SqlParameter(ParamNombre + index, id));
                    index++;
                }

                // Drops the last comma before the list goes into IN (...). String.Split always
                // returns at least one element, so sb is never empty here.
                Query = String.Format("SELECT ord.oldFileName, doc.TK_FilePath FROM flxITfD_Document AS doc LEFT JOIN flxOrderDetail AS ord ON doc._fLG_ID=ord.fLG_ID WHERE doc.TK_CODHAS IN ({0}) ", sb.ToString().Substring(0, sb.Length - 1));

                // Runs on the mail entity's own DataManager.
                DataTable dt = Entity.DataManager.DataTable(Query, parameters);

                foreach (DataRow rw in dt.Rows)
                {
                    mAttachment attach = new mAttachment();
                    // MapDocumentPath turns the stored path into the file path used for the
                    // attachment, while the name below is cut from the stored path, not the mapped
                    // one.
                    attach.path = Entity.ConfToken.MapDocumentPath(rw["TK_FilePath"].ToString());

                    // Name is the text after the last backslash: docs\a\f.pdf gives f.pdf, and a
                    // path without a backslash gives an empty name.
                    int pos = rw["TK_FilePath"].ToString().LastIndexOf("\\");
                    if (pos >= 0)
                        attach.Name = rw["TK_FilePath"].ToString().Substring(pos + 1);
                    else
                        attach.Name = String.Empty;

                    // Keys come from the running count, so within one call they are MailAttach0,
                    // MailAttach1 and so on, with no repeats.
                    Attachments.Add("MailAttach" + Attachments.Count, attach);
                }
                return Attachments;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Holder for one attachment found by InsertMailAttach: path is the mapped file path and
        /// Name the file name used for it.
        /// </summary>
        public class mAttachment
        {
            public int MailId;
            public String Name, path;
        }

        /// <summary>
        /// Writes one flxSMS record per row, with nTelephone and nMessage required and the user,
        /// object and log columns copied when present; like InsertMails it returns true or throws a
        /// wrapped InvalidOperationException.
        /// </summary>
        private static bool InsertSms(DataTable dt, DataManager dm, ConfToken tokConfToken)
        {
            try
            {
                foreach (DataRow row in dt.Rows)
                {
                    EntityObject eoSMS;

                    if (dm == null)
                        eoSMS = new EntityObject("flxSMS", tokConfToken);
                    else
                        eoSMS = new EntityObject("flxSMS", tokConfToken, dm);

                    if (dt.Columns.Contains("nTelephone"))
                        eoSMS["nTelephone"] = row["nTelephone"];
                    else
                        throw new ArgumentException("El registro debe contener un campo nTelephone");

                    if (dt.Columns.Contains("nMessage"))
                        eoSMS["nMessage"] = row["nMessage"];
                    else
                        throw new ArgumentException("El registro debe contener un campo nMessage");

                    if (dt.Columns.Contains("rSES_USERID"))
                        eoSMS["rSES_USERID"] = row["rSES_USERID"];

                    if (dt.Columns.Contains("_rOBJ_ID"))
                        eoSMS["_rOBJ_ID"] = row["_rOBJ_ID"];

                    if (dt.Columns.Contains("uLOG_USER"))
                        eoSMS["uLOG_USER"] = row["uLOG_USER"];

                    if (dt.Columns.Contains("uLOG_TIME"))
                        eoSMS["uLOG_TIME"] = row["uLOG_TIME"];

                    eoSMS["bProcesado"] = 1;

                    if (!eoSMS.Update(true))
                        throw new InvalidOperationException(eoSMS.LastException.Message, eoSMS.LastException);
                }
                return true;
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Error al enviar los sms", ex);
            }
        }

        /// <summary>
        /// Writes one sIINotifications record per row of dt. Seven columns are required (nInfos,
        /// rNCT_ID, dDate, dShow, bIsMail, bProcessed, sTitle) and the rest are copied when
        /// present. For each row whose bProcessed is false it then adds recipient records, and any
        /// failure leaves as an InvalidOperationException wrapping the first error.
        /// </summary>
        public static bool InsertNotices(DataTable dt, DataTable dtu, DataManager dm, ConfToken aConftoken)
        {
            try
            {
                foreach (DataRow row in dt.Rows)
                {
                    EntityObject eoINotifications;

                    if (dm == null)
                        eoINotifications = new EntityObject("sIINotifications", aConftoken);
                    else
                        eoINotifications = new EntityObject("sIINotifications", aConftoken, dm);

                    if (dt.Columns.Contains("nInfos"))
                        eoINotifications["nInfos"] = row["nInfos"];
                    else
                        throw new ArgumentException("El registro debe contener un campo nInfos");

                    if (dt.Columns.Contains("rNCT_ID"))
                        eoINotifications["rNCT_ID"] = row["rNCT_ID"];
                    else
                        throw new ArgumentException("El registro debe contener un campo rNCT_ID");

                    if (dt.Columns.Contains("dDate"))
                        eoINotifications["dDate"] = row["dDate"];
                    else
                        throw new ArgumentException("El registro debe contener un campo dDate");

                    if (dt.Columns.Contains("dShow"))
                        eoINotifications["dShow"] = row["dShow"];
                    else
                        throw new ArgumentException("El registro debe contener un campo dShow");

                    if (dt.Columns.Contains("bIsMail"))
                        eoINotifications["bIsMail"] = row["bIsMail"];
                    else
                        throw new ArgumentException("El registro debe contener un campo bIsMail");

                    if (dt.Columns.Contains("bProcessed"))
                        eoINotifications["bProcessed"] = row["bProcessed"];
                    else
                        throw new ArgumentException("El registro debe contener un campo bProcessed");

                    if (dt.Columns.Contains("sTitle"))
                        eoINotifications["sTitle"] = row["sTitle"];
                    else
                        throw new ArgumentException("El registro debe contener un campo sTitle");

                    if (dt.Columns.Contains("rMOB_ID"))
                        eoINotifications["rMOB_ID"] = row["rMOB_ID"];

                    if (dt.Columns.Contains("rRSD_ID"))
                        eoINotifications["rRSD_ID"] = row["rRSD_ID"];

                    if (dt.Columns.Contains("rINS_ID"))
                        eoINotifications["rINS_ID"] = row["rINS_ID"];

                    if (dt.Columns.Contains("rHSD_ID"))
                        eoINotifications["rHSD_ID"] = row["rHSD_ID"];

                    if (dt.Columns.Contains("rGRS_ID"))
                        eoINotifications["rGRS_ID"] = row["rGRS_ID"];

                    if (dt.Columns.Contains("bGenerateNotices"))
                        eoINotifications["bGenerateNotices"] = row["bGenerateNotices"];

                    if (dt.Columns.Contains("rCLI_ID"))
                        eoINotifications["rCLI_ID"] = row["rCLI_ID"];

                    if (dt.Columns.Contains("rEMP_ID"))
                        eoINotifications["rEMP_ID"] = row["rEMP_ID"];

                    if (dt.Columns.Contains("rPRO_ID"))
                        eoINotifications["rPRO_ID"] = row["rPRO_ID"];

                    if (dt.Columns.Contains("rDOC_ID"))
                        eoINotifications["rDOC_ID"] = row["rDOC_ID"];

                    if (dt.Columns.Contains("rTAR_ID"))
                        eoINotifications["rTAR_ID"] = row["rTAR_ID"];

                    if (dt.Columns.Contains("uLOG_USER"))
                        eoINotifications["uLOG_USER"] = row["uLOG_USER"];

                    if (dt.Columns.Contains("uLOG_TIME"))
                        eoINotifications["uLOG_TIME"] = row["uLOG_TIME"];

                    if (dt.Columns.Contains("sUrl"))
                        eoINotifications["sUrl"] = row["sUrl"];

                    if (dt.Columns.Contains("sIcon"))
                        eoINotifications["sIcon"] = row["sIcon"];

                    if (dt.Columns.Contains("sObjectName"))
                        eoINotifications["sObjectName"] = row["sObjectName"];

                    if (dt.Columns.Contains("sObjectWhere"))
                        eoINotifications["sObjectWhere"] = row["sObjectWhere"];

                    if (dt.Columns.Contains("sDefaults"))
                        eoINotifications["sDefaults"] = row["sDefaults"];

                    if (dt.Columns.Contains("dExpiration"))
                        eoINotifications["dExpiration"] = row["dExpiration"];

                    // The entry date is the server's local time at insert, not a value from the
                    // source row.
                    eoINotifications["II_Entrydate"] = DateTime.Now;

                    if (eoINotifications.Update(true))
                    {
                        // The generated sIINoticesID is read after Update so the recipient rows
                        // can point to this notice.
                        string noticeid = eoINotifications["sIINoticesID"].ToString();
                        if (!Util.ConvertToBoolean(row["bProcessed"]))
                        {
                            // The recipient source is chosen in order: the row's sofUser list,
                            // then the row's rSES_USERID list, then the separate dtu table. With
                            // dtu, every dtu row is linked to every unprocessed notice; three
                            // notices and two dtu rows give six recipient records.
                            if (dt.Columns.Contains("sofUser"))
                                InsertNoticeUsers(noticeid, row["sofUser"].ToString(), dm, aConftoken, true);
                            else if (dt.Columns.Contains("rSES_USERID"))
                                InsertNoticeUsers(noticeid, row["rSES_USERID"].ToString(), dm, aConftoken, false);
                            else if (dtu.Columns.Contains("sofUser") || dtu.Columns.Contains("rSES_USERID"))
                                InsertNoticeUsers(dtu, noticeid, dm, aConftoken);
                        }
                    }
                    else
                        throw new InvalidOperationException(eoINotifications.LastException.Message, eoINotifications.LastException);
                }
                return true;
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Error al insertar los avisos", ex);
            }
        }

        /// <summary>
        /// Adds one sIINotificationsUsers record per semicolon-separated entry in Notified, so
        /// u1;u2 gives two records. With isSesId true each entry is stored as sofUser and its
        /// rSES_USERID is looked up through GetSofUserSes; with false the entry itself is stored as
        /// rSES_USERID. A blank Notified inserts nothing and returns true.
        /// </summary>
        private static bool InsertNoticeUsers(string NoticeId, string Notified, DataManager dm, ConfToken aConftoken, bool isSesId)
        {
            try
            {
                if (!Util.IsBlank(Notified))
                {
                    foreach (string user in Notified.Split(';'))
                    {
                        EntityObject eoUsers;

                        if (dm == null)
                            eoUsers = new EntityObject("sIINotificationsUsers", aConftoken);
                        else
                            eoUsers = new EntityObject("sIINotificationsUsers", aConftoken, dm);

                        eoUsers["sIINoticesID"] = NoticeId;
                        if (isSesId)
                        {
                            eoUsers["sofUser"] = user;
                            eoUsers["rSES_USERID"] = GetSofUserSes(user);
                        }
                        else
                            eoUsers["rSES_USERID"] = user;
                        if (!eoUsers.Update(true))
                            throw new InvalidOperationException(eoUsers.LastException.Message, eoUsers.LastException);
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Error al insertar el usuario del aviso", ex);
            }
        }



        /// <summary>
        /// Adds one sIINotificationsUsers record for each row of dtu, all pointing to NoticeId.
        /// When dtu has both columns, the sofUser branch runs last and replaces the copied
        /// rSES_USERID with the value looked up for that sofUser.
        /// </summary>
        public static bool InsertNoticeUsers(DataTable dtu, string NoticeId, DataManager dm, ConfToken aConftoken)
        {
            try
            {
                foreach (DataRow dr in dtu.Rows)
                {
                    EntityObject eoUsers;

                    if (dm == null)
                        eoUsers = new EntityObject("sIINotificationsUsers", aConftoken);
                    else
                        eoUsers = new EntityObject("sIINotificationsUsers", aConftoken, dm);

                    eoUsers["sIINoticesID"] = NoticeId;

                    if (dtu.Columns.Contains("rSES_USERID"))
                        eoUsers["rSES_USERID"] = dr["rSES_USERID"];


                    if (dtu.Columns.Contains("sofUser"))
                    {
                        eoUsers["sofUser"] = dr["sofUser"];
                        eoUsers["rSES_USERID"] = GetSofUserSes(dr["sofUser"].ToString());
                    }

                    if (!eoUsers.Update(true))
                        throw new InvalidOperationException(eoUsers.LastException.Message, eoUsers.LastException);
                }
                return true;
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Error al insertar el usuario del aviso", ex);
            }
        }

        /// <summary>
        /// Get the rSES_UserID from sofUser
        /// </summary>
        private static string GetSofUserSes(string sofUser)
        {
            // The lookup always uses a DataManager opened on ConfConnectionString, whatever
            // connection the caller's records use.
            DataManager dm = new DataManager("ConfConnectionString");
            // Blank input returns UNKNOWN without running the query.
            string ses = "UNKNOWN";
            try
            {
                if (!Util.IsBlank(sofUser))
                    ses = dm.GetValue("SELECT rSES_USERID FROM [flxSettingsUsers] WHERE [UserID] = @UserID", new List<DbParameter> { new SqlParameter("@UserID", sofUser) }).ToString();
                return ses;
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Error al buscar el rSES_UserID del sofUser", ex);
            }
        }

        /// <summary>
        /// Validates a cron string with Quartz's CronExpression.ValidateExpression, which throws
        /// for an invalid expression. Ret.Success is true on both paths; validity is carried by the
        /// return value and Ret.Data[Valid], with Ret.Data[ErrorMessage] added when the string is
        /// invalid.
        /// </summary>
        public static bool CheckCronExpression(string cronExpression, ProcessHelper Ret)
        {
            try
            {
                CronExpression.ValidateExpression(cronExpression);
                Ret.Data.Add("Valid", true);
                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = true;
                Ret.Data.Add("Valid", false);
                Ret.Data.Add("ErrorMessage", ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Saves a new cron trigger entity once it passes the insert permission check and
        /// oCronExpression passes CheckCronExpression. A failed insert copies the entity's
        /// LastException, and any thrown error is caught and reported through Ret the same way.
        /// </summary>
        public static bool InsertCronTrigger(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                // Permission is checked before the expression, so a refused insert reports
                // CannotSave even for a bad cron string.
                if (!Entity.CanInsert)
                {
                    Ret.LastException = new LocalizedException("CannotSave", LocalizedException.SeverityTypes.Error, null);
                    return false;
                }

                if (!CheckCronExpression(Entity["oCronExpression"].ToString(), Ret))
                {
                    // CheckCronExpression left the parse error in Ret.Data and Success true; the
                    // error becomes LastException here and Success is set back to false.
                    Ret.LastException = new Exception(Ret.Data["ErrorMessage"].ToString());
                    Ret.Success = false;
                    return false;
                }

                // The entity is inserted into its own TableName; the returned flag alone decides
                // Success.
                bool bRetVal = Entity.InsertProcess(Entity.TableName, ObjectSettings.eUpdateType.Standard, String.Empty);

                if (bRetVal)
                {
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
            catch (Exception e)
            {
                Ret.Success = false;
                Ret.LastException = e;
                return false;
            }
        }

        /// <summary>
        /// Same checks as InsertCronTrigger for an existing entity, requiring CanUpdate and saving
        /// through UpdateProcess; Ret carries the outcome and the error, and no exception leaves
        /// the method.
        /// </summary>
        public static bool UpdateCronTrigger(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                // Permission is checked first, so a refused edit reports CannotEdit before the
                // expression is validated.
                if (!Entity.CanUpdate)
                {
                    Ret.LastException = new LocalizedException("CannotEdit", LocalizedException.SeverityTypes.Error, null);
                    return false;
                }

                if (!CheckCronExpression(Entity["oCronExpression"].ToString(), Ret))
                {
                    // As in InsertCronTrigger, the error stored by CheckCronExpression becomes
                    // LastException and the Success it set to true is reset to false.
                    Ret.LastException = new Exception(Ret.Data["ErrorMessage"].ToString());
                    Ret.Success = false;
                    return false;
                }

                bool bRetVal = Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard, String.Empty);

                if (bRetVal)
                {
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
            catch (Exception e)
            {
                Ret.Success = false;
                Ret.LastException = e;
                return false;
            }
        }
    }
}
