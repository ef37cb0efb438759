/*
 * Replaces stored procedures and checks their parameters, loads per-connection SQL context lists
 * after ERP logins, calls the database on logoff, and exports database objects to a zip or to
 * files. EditStoredProcedure drops and recreates a procedure in one transaction, then compares its
 * parameter count with the process configuration. The three login handlers call AfterLoginERP,
 * which runs stored procedure L1 and sorts its rows into PreSQLContext, SQLContext and
 * PostSQLContext lists, then store them on the user's connection entry keyed by the data
 * connection string. ScriptDatabase drives exports and, for structure exports, hands off to
 * ScriptDatabaseInStoredProcess, which finds a folder and calls Script for SMO scripting. Handlers
 * that take a ProcessHelper catch exceptions and report through Success and LastException.
 */
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Utilities.General;
using Microsoft.Data.SqlClient;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;

using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;

namespace OBRIVIA
{
    public partial class SysProcess
    {
        // ----------------------- PROCEDURAL ---------------------------------------------------------------------------------------

        /// <summary>
        /// Tratamiento previo al procesado para la tabla Procedure_Protect.
        ///     Modifica una STORED PROCEDURE en la base de datos
        /// </summary>
        public static bool EditStoredProcedure(EntityObject Entity, string ProcedureText, ref ProcessHelper Ret)
        {
            // Declared outside the try so the finally block can reach it and roll back a
            // transaction that is still open when an exception escapes between BeginTrans and
            // CommitTrans.
            DataManager dataManager = null;

            try
            {
                // No puede subir una StoredProcedure si antes no es DESIGNER
                if (!Entity.ConfToken.UserSecurity.IsDesigner)
                {
                    // Rejected before any connection is opened, so a user who is not a designer
                    // leaves the database untouched.
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException("SysProcess_EditStoredProcedure_NoDesigner_ERR", LocalizedException.SeverityTypes.ERROR);
                    return false;
                }

                // Set to true here because the final return passes Ret.Success through, and
                // CreateProcessParameters, which shares this Ret, may change it later.
                Ret.Success = true;

                // The entity's onConnection value is the key into the user's connection strings,
                // so the procedure is replaced in that database and not in the default data
                // connection.
                dataManager = new DataManager(Entity.ConfToken.UserSecurity.ConnectionStrings[Entity["onConnection"].ToString()]);
                // The drop and the create run in one transaction, so a failure after the drop can
                // be rolled back together with it.
                dataManager.BeginTrans();

                // Se elimina la anterior
                dataManager.ExecuteSql(SqlResources.dropStoredProcedure(dataManager.Type,Entity["YourName"].ToString()));
                // ExecuteSql reports failure through LastException instead of throwing, so each
                // SQL step is checked right after it runs and rolled back on error.
                if (dataManager.LastException != null)
                {
                    dataManager.RollbackTrans();
                    Ret.LastException = new LocalizedException(dataManager.LastException, "SysNoDatabaseProtect_DeleteProcedure_ERR", LocalizedException.SeverityTypes.ERROR);
                    Ret.Success = false;
                    return false;
                }

                // IsStored fills these from the procedure text: the procedure name and its
                // parameter count. When it returns false, it fills retError with the message.
                int param_count = 0;
                string procedure_name = string.Empty;
                string retError = null;
                // Obtiene los parámetros del código Sql
                if (!dataManager.IsStored(ProcedureText, ref retError, ref procedure_name, ref param_count))
                {
                    // Thrown after the drop has already run. The catch records it, and the finally
                    // sees the open transaction and rolls back the drop.
                    throw new LocalizedException(retError, LocalizedException.SeverityTypes.ERROR);
                }

                // Se crea la nueva
                dataManager.ExecuteSql(ProcedureText);
                if (dataManager.LastException != null)
                {
                    dataManager.RollbackTrans();
                    Ret.LastException = new LocalizedException(dataManager.LastException, "SysProject_CreateStoredProcedure_ERR", LocalizedException.SeverityTypes.ERROR);
                    Ret.Success = false;
                    return false;
                }

                // Committed before the entity is updated, so a later failure, such as in
                // Entity.Update, leaves the new procedure in the database while the method still
                // returns false.
                dataManager.CommitTrans();

                // Puede haber cambiado el nombre del procedimiento en la BD
                if (procedure_name.ToLower() != Entity["YourName"].ToString().ToLower())
                {
                    Entity["YourName"] = procedure_name;
                    // Update saves the name read from the procedure text, so later drops in this
                    // method target the procedure under its current name.
                    if (!Entity.Update())
                    {
                        Ret.LastException = new LocalizedException(dataManager.LastException, "SysProject_AdjustSystemName_ERR");
                        Ret.Success = false;
                        return false;
                    }
                }

                // Se comprueban los parámetros del procedimiento
                ProcessConfig processConfig = new ProcessConfig(Entity["linkedConfig"].ToString());

                int param_conf = 0;
                // Counts only parameters bound to the database. For example, three configured
                // parameters with one marked DetachedFromDB give param_conf 2, which matches a
                // procedure that declares two and needs no further action.
                foreach (KeyValuePair<string, ObjectProperty> item in processConfig.Params)
                {
                    if (!item.Value.DetachedFromDB)
                    {
                        param_conf++;
                    }
                }

                // Si en la configuración del proceso era 'syrovoParams', no se comprueban los parámetros
                if ((!processConfig.SyrovoParams) && (param_conf != param_count))
                {
                    // Si no hay ninguno se crean automáticamente
                    if (processConfig.Params.Count == 0)
                    {
                        // Reached only when the counts differ and the configuration has no
                        // parameters at all. CreateProcessParameters reports through the same Ret,
                        // so its Success becomes this method's return value.
                        CreateProcessParameters(Entity,ref Ret);
                    }
                    else
                    {
                        // Si ya hay alguno, se avisa de que revise los parámetros
                        Translator translator = new Translator();
                        // A mismatch with parameters already configured is not corrected here. The
                        // method still succeeds and carries a translated warning for the caller to
                        // show.
                        Ret.WarningMessage = translator.Translate("SysProcess_EditStoredProcedure_CHECK_WARN");
                    }
                }
                // Ret.Success is true unless CreateProcessParameters changed it.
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
                // Hay que asegurarse de cerrar la conexión
                if (dataManager != null && dataManager.InTrans)
                {
                    // True only when an exception skipped both CommitTrans and the explicit
                    // rollbacks, for example when IsStored fails after the drop.
                    dataManager.RollbackTrans();
                }
            }
        }

        /// <summary>
        /// Tratamiento posterior al login de un objeto Login, en caso de que sea para un ERP,
        ///     carga la configuración de la base de datos
        /// </summary>
        public static bool AfterLoginERPAhoraFreeware(EntityObject Entity, ref ProcessHelper Ret)
        {
            try
            {
                Translator translator = new Translator();

                // Si se realiza un login sobre el ERP se carga la configuración para la base de datos del ERP
                if (Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_ERP].ToString().ToLower() != "true")
                {
                    // Se validan los datos para el login en el ERP
                    if (Util.IsBlank(Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_REF]))
                    {
                        // Both references must be non-blank before the L1 lookup. A blank one
                        // raises a translated ArgumentException, which the catch stores in
                        // Ret.LastException.
                        throw new ArgumentException(translator.Translate("SysProjectUser_API_LoginERP_USER_NULL_ERR"));
                    }

                    if (Util.IsBlank(Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_SUBREF]))
                    {
                        throw new ArgumentException(translator.Translate("SysProjectUser_API_LoginERP_SUBUSER_NULL_ERR"));
                    }

                    // The project name comes from the OBRIVIA_Prj app setting, and the lookup uses
                    // the data connection string. AfterLoginERP throws when the stored call fails,
                    // and the catch below turns that into a false result.
                    Dictionary<string, ArrayList> sQLContext = AfterLoginERP(Config.AppSettings["OBRIVIA_Prj"].Value.ToString(),
                        Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_REF].ToString(),
                        Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_SUBREF].ToString(),
                        SysGlobal.FConfig.DataConnectionString);

                    // The three lists overwrite whatever the entry held, including with null when
                    // no returned row supplied a value for that column.
                    Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].PreSQLContext = sQLContext["PreSQLContext"];
                    Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].SQLContext = sQLContext["SQLContext"];
                    Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].PostSQLContext = sQLContext["PostSQLContext"];
                }

                // Also reached directly when USER_ERP reads "true" in any letter case. In that
                // case no connection context is changed.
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
        /// Tratamiento posterior al login de un objeto Login, en caso de que sea para un ERP,
        ///     carga la configuración de la base de datos para el usuario
        /// </summary>
        public static bool AfterLoginERPAhoraFreewareUser(EntityObject Entity, ref ProcessHelper Ret)
        {
            // Opened on the data connection string for the prefix query. The finally closes it on
            // every path, including the early successful return.
            DataManager dataManager = new DataManager(SysGlobal.FConfig.DataConnectionString,false,null,null,null);
            try
            {
                Translator translator = new Translator();

                // Si se realiza un login sobre el ERP se carga la configuración de conexión a la base de datos del ERP para el usuario
                if (Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_ERP].ToString().ToLower() != "true")
                {
                    // Se validan los datos para el login en el ERP
                    if (Util.IsBlank(Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_REF]))
                    {
                        throw new ArgumentException(translator.Translate("SysProjectUser_API_LoginERP_USER_NULL_ERR"));
                    }

                    if (Util.IsBlank(Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_SUBREF]))
                    {
                        throw new ArgumentException(translator.Translate("SysProjectUser_API_LoginERP_SUBUSER_NULL_ERR"));
                    }

                    // The user reference is placed in the resource query with each single quote
                    // doubled, so it stays inside a SQL string literal. For example, a'b becomes
                    // a''b.
                    string querySql = (string.Format(SysProcessResources.SysProcess_AfterLoginERPAhoraFreewareUser, Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_REF].ToString().Replace("'", "''")));
                    // The single value the query returns is used below as the database name in the
                    // fallback USE statement.
                    string tablepref = (string) dataManager.GetValue(querySql);

                    Dictionary<string, ArrayList> sQLContext = AfterLoginERP(Config.AppSettings["OBRIVIA_Prj"].Value.ToString(),
                    Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_REF].ToString(),
                    Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_SUBREF].ToString(),
                    SysGlobal.FConfig.DataConnectionString);

                    // SQLContext is applied before the prefix check, so it is set even when the
                    // method returns early just below.
                    Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].SQLContext = sQLContext["SQLContext"];

                    // A blank prefix, or one equal to the literal checked here, keeps the user's
                    // own database, and PreSQLContext and PostSQLContext stay as they were.
                    if (Util.IsBlank(tablepref) || (tablepref.ToString().ToUpper()=="001"))
                    {
                        // Si está vacío es el ERP del usuario, normal y todo queda como estaba
                        Ret.Success = true;
                        return true;
                    }

                    // Sigue con el cambio de la conexión
                    if (!Util.IsBlank(sQLContext["PreSQLContext"]))
                    {
                        // Rows from L1 take priority. A USE statement is built from the prefix
                        // only when no row supplied a PreSQLContext.
                        Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].PreSQLContext = sQLContext["PreSQLContext"];
                    }
                    else
                    {
                        // Closing brackets are doubled so the name stays one bracketed identifier.
                        // For example, prefix a]b gives USE [a]]b].
                        Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].PreSQLContext = new ArrayList() { "USE [" + tablepref.Replace("]", "]]") + "]" };
                    }

                    if (!Util.IsBlank(sQLContext["PostSQLContext"]))
                    {
                        Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].PostSQLContext = sQLContext["PostSQLContext"];
                    }
                    else
                    {
                        // When L1 gave no PostSQLContext, the post step switches the session to
                        // the configured log database, after the pre step switched it to the
                        // prefix database.
                        Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].PostSQLContext = new ArrayList() { "USE " + SysGlobal.FConfig.LogDatabaseName + "" };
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
                if (dataManager != null)
                {
                    // Closes the connection opened at the start. This runs after both the early
                    // return and the exception path.
                    dataManager.Close();
                }
            }
        }

        /// <summary>
        /// Tratamiento posterior al login de un objeto Login, en caso de que sea para un ERP,
        ///     carga la configuración de la base de datos para el usuario del portal
        /// </summary>
        public static bool AfterLoginERPAhoraFreewarePortal(EntityObject Entity, ref ProcessHelper Ret)
        {
            try
            {
                if (Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_ERP].ToString().ToLower() != "true")
                {
                    // No user references are read here. TypeAPIPortal is passed as both reference
                    // and subreference to the L1 lookup.
                    Dictionary<string, ArrayList> sQLContext = AfterLoginERP(Config.AppSettings["OBRIVIA_Prj"].Value.ToString(), SysGlobal.FConfig.TypeAPIPortal, SysGlobal.FConfig.TypeAPIPortal, SysGlobal.FConfig.DataConnectionString);

                    // As in AfterLoginERPAhoraFreeware, the three lists overwrite the entry's
                    // context and may be null where no row gave a value.
                    Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].PreSQLContext = sQLContext["PreSQLContext"];
                    Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].SQLContext = sQLContext["SQLContext"];
                    Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].PostSQLContext = sQLContext["PostSQLContext"];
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
        /// Función de tratamiento del Sql de login
        /// </summary>
        /// <param name="ProjectName">Nombre del proyecto</param>
        /// <param name="Reference">Referencia</param>
        /// <param name="Subreference">Subreferencia</param>
        /// <param name="cnnString">ConnectionString</param>
        public static Dictionary<string, ArrayList> AfterLoginERP(string ProjectName, string Reference, string Subreference, string cnnString = "DataConnectionString")
        {
            // Used only for the two failure messages thrown below.
            Translator translator = new Translator();
            // Each key starts as null and gets a list only when some row has a non-blank value for
            // it, so callers may receive null lists.
            Dictionary<string, ArrayList> sQLContext = new Dictionary<string, ArrayList>()
            {
                {"PreSQLContext", null },
                {"SQLContext", null },
                {"PostSQLContext", null }
            };
            // Opened with the connection name passed in, which defaults to the literal
            // DataConnectionString.
            DataManager dataManager = new DataManager(cnnString,false,null,null,null);
            DataTable dtDBase = new DataTable();
            // Sent to L1: the project name together with the reference and subreference pair.
            BaseCollection parameters = new BaseCollection()
            {
                { "OBRIVIA_Prj", ProjectName },
                { "@PRY_REF", Reference },
                { "@PRY_SUBREF", Subreference }
            };

            bool status = true;
            // On success, dtDBase holds the rows whose context values are collected. On failure,
            // status decides which exception is thrown.
            if (dataManager.ExecuteStoredResult("L1", parameters, ref dtDBase, ref status))
            {
                // Rows are folded in order. For example, rows (Pre=A), (Pre blank, SQL=B) and
                // (Pre=C) give PreSQLContext [A, C], SQLContext [B] and PostSQLContext null.
                foreach (DataRow row in dtDBase.Rows)
                {
                    // A missing column is checked for before it is indexed, so the result set may
                    // hold any subset of the three columns without an error.
                    if (dtDBase.Columns.Contains("PreSQLContext") && (!Util.IsBlank(row["PreSQLContext"])))
                    {
                        if (sQLContext["PreSQLContext"] != null)
                        {
                            sQLContext["PreSQLContext"].Add(row["PreSQLContext"]);
                        }
                        else
                        {
                            sQLContext["PreSQLContext"] = new ArrayList() { row["PreSQLContext"] };
                        }
                    }
                    if (dtDBase.Columns.Contains("SQLContext") && (!Util.IsBlank(row["SQLContext"])))
                    {
                        if (sQLContext["SQLContext"] != null)
                        {
                            sQLContext["SQLContext"].Add(row["SQLContext"]);
                        }
                        else
                        {
                            sQLContext["SQLContext"] = new ArrayList() { row["SQLContext"] };
                        }
                    }
                    if (dtDBase.Columns.Contains("PostSQLContext") && (!Util.IsBlank(row["PostSQLContext"])))
                    {
                        if (sQLContext["PostSQLContext"] != null)
                        {
                            sQLContext["PostSQLContext"].Add(row["PostSQLContext"]);
                        }
                        else
                        {
                            sQLContext["PostSQLContext"] = new ArrayList() { row["PostSQLContext"] };
                        }
                    }
                }
                return sQLContext;
            }
            else
            {
                // A false status gives the not-found message. Otherwise the call-error message is
                // thrown with the data manager's LastException as the inner exception.
                if (!status)
                {
                    throw new InvalidOperationException(translator.Translate("SysProcess_AfterLoginERP_NOTFOUND_ERR"));
                }
                else
                {
                    throw new InvalidOperationException(translator.Translate("SysProcess_AfterLoginERP_CALL_ERR"), dataManager.LastException);
                }
            }
        }

        /// <summary>
        /// Tratamiento posterior al logoff de un objeto Login, en caso de que sea para un ERP
        /// </summary>
        public static bool AfterLogoffERPAhoraFreeware(EntityObject Entity, ref ProcessHelper Ret)
        {
            try
            {
                // As in the login handlers, this runs only when USER_ERP is not "true" in any
                // letter case. Otherwise the method succeeds without a database call.
                if (Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_ERP].ToString().ToLower() != "true")
                {
                    // Built from the user's connection entry rather than from the bare connection
                    // name that AfterLoginERP receives.
                    DataManager dataManager = new DataManager(Entity.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString]);

                    DataTable dtDBase = new DataTable();
                    BaseCollection parameters = new BaseCollection();

                    // Blank references abort with an InvalidOperationException whose message is
                    // the key text as written. The catch stores it in Ret.
                    if (Util.IsBlank(Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_REF]))
                    {
                        throw new System.InvalidOperationException("SysProcess_AfterLoginERP_UserRef_ERR");
                    }
                    if (Util.IsBlank(Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_SUBREF]))
                    {
                        throw new System.InvalidOperationException("SysProcess_AfterLoginERP_UserSubRef_ERR");
                    }

                    // L2 receives the project name from the OBRIVIA_Prj app setting plus both user
                    // references, the same parameter names that L1 receives.
                    parameters.Add("OBRIVIA_Prj", Config.AppSettings["OBRIVIA_Prj"].Value.ToString());

                    if (!Util.IsBlank(Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_REF]))
                    {
                        parameters.Add("@PRY_REF", Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_REF]);
                    }
                    if (!Util.IsBlank(Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_SUBREF]))
                    {
                        parameters.Add("@PRY_SUBREF", Entity.ConfToken.UserSecurity.DefaultVars[DefaultUserConstants.USER_SUBREF]);
                    }

                    bool status = true;
                    // A false status gives the not-found message. Otherwise the call-error message
                    // is thrown with LastException as the inner exception. Both end in the catch
                    // below.
                    if (!(dataManager.ExecuteStoredResult("L2", parameters, ref dtDBase, ref status)))
                    {
                        if (!status)
                        {
                            throw new InvalidOperationException("SysProcess_AfterLogoffERPAhoraFreeware_NOTFOUND_ERR");
                        }
                        throw new InvalidOperationException("SysProcess_AfterLogoffERPAhoraFreeware_CALL_ERR", dataManager.LastException);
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
        }

        // ------------------------- PROCESOS ADDON y DBA, SCRIPT Y BIBLIOTECAS ------------------------
        /// <summary>
        /// Proceso que realiza un scripting de la base de datos con las bibliotecas correspondientes
        /// </summary>
        /// <param name="Entity">EntityObject origen</param>
        /// <param name="DownloadZip">Se similará una descarga de ZIP bajo ASP.NET, en caso contrario se grabarán los archivos en el directorio "DBA"</param>
        /// <param name="OriginId">Se producirá el Addon del objeto con este id</param>
        /// <param name="Ret">Resultado</param>
        public static bool ScriptDatabase(IEntity Entity, object OriginId, string Mode, bool DownloadZip, bool Structure, bool Addon, ref ProcessHelper Ret)
        {
            try
            {
                Translator translator = new Translator();
                // The entity's own DataManager is used, so the timeout set next remains on it
                // after this method returns.
                DataManager dataManager = Entity.DataManager;
                // Raised to 600 for the export queries below.
                dataManager.Timeout = 600;

                // Default query chosen by Addon alone. The switch below replaces it only when Mode
                // is storedprocess. Mode linkedconfig, or any other value, keeps this choice.
                string querySql = Addon ? SysProcessResources.ScriptDatabase_ForAddonFolder : SysProcessResources.ScriptDatabase_ForDBaLibrariesFolder;
                string returnError = string.Empty;

                // *************************************************************************************************************
                // Primero se determina si es un Addon o un Backup de las bibliotecas
                switch (Mode.ToLower())
                {
                    case "linkedconfig":
                    {
                        querySql = Addon ? SysProcessResources.ScriptDatabase_ForAddonFolder : SysProcessResources.ScriptDatabase_ForDBaLibrariesFolder;
                        break;
                    }
                    case "storedprocess":
                    {
                        querySql = Addon ? SysProcessResources.SysScriptStoredProcess_ForAddonFolder : SysProcessResources.SysScriptStoredProcess_ForDBaLibrariesFolder;
                        break;
                    }
                }

                // Se filtra en el stored por el id si se ha indicado
                if (OriginId != null)
                {
                    // Only int or string ids are parsed and appended as a filter. Ids of any other
                    // type leave the query unfiltered. For example, OriginId "42" appends WHERE
                    // [id] = 42;, while "abc" fails the method with an ArgumentException.
                    if ((OriginId is int) || (OriginId is string))
                    {
                        long originKey;
                        if (!long.TryParse(OriginId.ToString(), out originKey))
                        {
                            Ret.Success = false;
                            Ret.LastException = new ArgumentException("OriginId");
                            return false;
                        }
                        // The id is appended as a parsed long, so only a number reaches the SQL
                        // text. The filter is added after the resource query text.
                        querySql = querySql + " WHERE [id] = " + originKey.ToString() + ";";
                    }
                }

                // Failures are read from LastException rather than thrown. Any error returns false
                // before a zip or files are produced.
                DataSet dSetStored = dataManager.DataSet(querySql);
                if (dataManager.LastException != null)
                {
                    // Error de ejecución
                    Ret.Success = false;
                    Ret.LastException = dataManager.LastException;
                    return false;
                }

                // An empty result does not fail the method. It adds a translated message to
                // returnError, and a structure export still runs afterwards.
                if (dSetStored.Tables.Count == 0)
                {
                    returnError = returnError + translator.Translate("ScriptDatabase_Error_NoRows", Localization.eTranslation_Areas.SERVER) + SysGlobal.FConfig.LogLineBreakMark;
                }
                else
                {
                    // DownloadZip sends the whole data set to zipData. Otherwise addon exports go
                    // to localExportStoredProcedure with the origin id as text, and library
                    // exports go to localExportTable. Both local exporters can add messages to
                    // returnError.
                    if (DownloadZip)
                    {
                        // Respuesta al requerimiento de descarga de datos de la base de datos
                        zipData(Entity, dSetStored, Ret);
                    }
                    else
                    {
                        // El proceso hay que enviarlo directamente al sistema de archivos
                        if (Addon)
                        {
                            localExportStoredProcedure(Entity, OriginId.ToString(), dSetStored, Ret, ref returnError);
                        }
                        else
                        {
                            localExportTable(Entity, dSetStored, Ret, ref returnError);
                        }
                    }
                }

                // Inclusión de la estructura de la base de datos, proceso no contemplado en un Addon
                if (Structure && (!Addon))
                {
                    // Structure scripting never runs for an addon. It reports only through
                    // returnError, so its problems do not change Ret.Success.
                    ScriptDatabaseInStoredProcess(Ret, ref returnError);
                }

                // Se añade una sección de alerta para que se pueda ver en el panel de alertas de OBRIVIA_Web
                if (!Util.IsBlank(returnError))
                {
                    // Collected messages are appended to Ret.JSCode as a console.log line prefixed
                    // etapi_status|E|. The method still returns success afterwards.
                    Ret.JSCode = Ret.JSCode + @"
console.log('etapi_status|E|" + returnError + @"');";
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
        /// Scripts the whole database into a folder found relative to the running site. Every
        /// outcome, success included, is reported by appending a translated line to strErr, so the
        /// caller never sees an exception from the scripting itself.
        /// </summary>
        private static void ScriptDatabaseInStoredProcess(ProcessHelper Ret, ref string strErr)
        {
            Translator translator = new Translator();
            // *************************************************************************************************************
            // Solo se realiza la operación si se ejecuta desde Visual Studio
            // *************************************************************************************************************
            if (!Util.IsRunningInVisualStudio())
            {
                // Outside Visual Studio nothing is scripted. Only this message is appended, and
                // the method returns.
                strErr = strErr + translator.Translate("ScriptDatabase_Error_NotVisualStudio", Localization.eTranslation_Areas.SERVER) + SysGlobal.FConfig.LogLineBreakMark;
                return;
            }

            string baseExecPath;

            // Verifica si la base es "Project1" o se encuentra en alguna de las bibliotecas que puede ser o debe ser
            bool isFounded = true;
            bool inProject1 = false;

            // Example: for a site at /r/a/b/Web/, the trailing slash is removed, the folder name
            // is Web, the parent is /r/a/b, and the first candidate is the sibling /r/a/b/Web1.
            baseExecPath = Ret.ConfToken.MapPath("~");
            if (baseExecPath.EndsWith(SysGlobal.FConfig.Slash))
            {
                baseExecPath = baseExecPath.Remove(baseExecPath.Length - 1);
            }
            string iniProjectFolder = Path.GetFileName(baseExecPath);
            DirectoryInfo padreProyectFolder = Directory.GetParent(baseExecPath);

            if (!Util.IsBlank(padreProyectFolder))
            {
                // Verificar que se encuentra "Project1"
                baseExecPath = padreProyectFolder.FullName + SysGlobal.FConfig.Slash + iniProjectFolder + "1";
                // When the sibling folder ending in 1 is missing, the search climbs two more
                // levels and appends DebugExternalToProject. For /r/a/b/Web the fallback is /r
                // followed by that suffix.
                if (!Directory.Exists(baseExecPath))
                {
                    // A > No se halla Project1, se busca en el directorio externo al proyecto
                    padreProyectFolder = padreProyectFolder.Parent;
                    if (!Util.IsBlank(padreProyectFolder))
                    {
                        padreProyectFolder = padreProyectFolder.Parent;
                        if (!Util.IsBlank(padreProyectFolder))
                        {
                            baseExecPath = padreProyectFolder.FullName + SysGlobal.FConfig.DebugExternalToProject;
                            // inProject1 is set only on this fallback branch. Below, it selects
                            // the metadata connection string instead of the data connection
                            // string.
                            inProject1 = true;
                            if (!Directory.Exists(baseExecPath))
                            {
                                // B > No se halla ninguno de los dos directorios
                                isFounded = false;
                            }
                        }
                        else
                        {
                            isFounded = false;
                        }
                    }
                    else
                    {
                        isFounded = false;
                    }
                }
            }
            else
            {
                isFounded = false;
            }

            if (isFounded)
            {
                // A slash is added because CoreLibraryPathName is appended directly to this path.
                if (!baseExecPath.EndsWith(SysGlobal.FConfig.Slash))
                {
                    baseExecPath = baseExecPath + SysGlobal.FConfig.Slash;
                }

                string srvConn;
                try
                {
                    if (inProject1)
                    {
                        srvConn = Ret.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataMetaDataConnectionString].ConnString;
                    }
                    else
                    {
                        srvConn = Ret.ConfToken.UserSecurity.ConnectionStrings[SysGlobal.FConfig.DataConnectionString].ConnString;
                    }

                    // Any exception from Script, such as a failed connection or an SMO error, is
                    // caught below and reported as a message with the exception text.
                    Script(srvConn, baseExecPath + SysGlobal.FConfig.CoreLibraryPathName);

                    strErr = strErr + translator.Translate("ScriptDatabase_Primara_Success", Localization.eTranslation_Areas.SERVER) + baseExecPath + SysGlobal.FConfig.LogLineBreakMark;
                }
                catch (Exception ex)
                {
                    strErr = strErr + translator.Translate("ScriptDatabase_Error_Primary", Localization.eTranslation_Areas.SERVER) + ex.Message + SysGlobal.FConfig.LogLineBreakMark;
                }
            }
            else
            {
                // Reached when a parent level needed for the search does not exist, or when the
                // fallback folder is absent.
                strErr = strErr + translator.Translate("ScriptDatabase_Error_NoRoot", Localization.eTranslation_Areas.SERVER) + SysGlobal.FConfig.LogLineBreakMark;
            }
        }
        
        /// <summary>
        /// Writes scripts for the non-system tables (except names containing sysdiagram), stored
        /// procedures, views, functions and database triggers, plus every user-defined data type
        /// and table type, into one subfolder per kind under baseExecPath. A subfolder is created
        /// only when its collection is not empty.
        /// </summary>
        private static void Script(string connectionString, string baseExecPath)
        {
            SqlConnection cnnServer = new SqlConnection(connectionString);
            // SMO runs over this SqlConnection, and the database is looked up by the connection
            // string's initial catalog, so the string must name a database.
            Server srv = new Server(new ServerConnection(cnnServer));

            // obtain the name of the database by parsing the connection string
            string dbName = cnnServer.Database;

            // reference the database.
            Database db = srv.Databases[dbName];

            //store scripted output in the following folder
            // Make this directory if it doesn't exist
            if (!Directory.Exists(baseExecPath))
            {
                Directory.CreateDirectory(baseExecPath);
            }

            // Properties
            ScriptingOptions options = new ScriptingOptions()
            {
                NoCollation = true,
                AnsiFile = false,  // Debe ser UTF16, el ANSI produce una destrucción de nombres extraños
                AnsiPadding = false,
                DriForeignKeys = true,
                DriDefaults = true,
                DriPrimaryKey = true,
                DriIndexes = true,
                DriNonClustered = true,
                DriUniqueKeys = true,
                DriAllConstraints = true,
                Triggers = true,
                ScriptSchema = true,
                EnforceScriptingOptions = true,
                Indexes = true
            };

            // Tablas
            if (db.Tables.Count > 0)
            {
                // Make this directory if it doesn't exist
                string baseTableFolder = Path.Combine(baseExecPath, "Tables");
                if (!Directory.Exists(baseTableFolder))
                {
                    Directory.CreateDirectory(baseTableFolder);
                }
                // One options object serves every kind. The Dri flags and Indexes add keys,
                // constraints and indexes to table scripts, Triggers adds each table's triggers to
                // its script, and NoCollation leaves out collations.
                foreach (Table item in db.Tables)
                {
                    // System tables and tables whose name contains sysdiagram in any letter case
                    // are skipped. Tables are passed to ModifySPHeaders as a list of strings,
                    // while the other kinds pass their raw script collection to
                    // ModifyFunctionHeaders.
                    if ((!item.IsSystemObject) && (!item.Name.ToLower().Contains("sysdiagram")))
                    {
                        ModifySPHeaders(item.Script(options).Cast<string>().ToList(), item.Name, baseTableFolder);
                    }
                }
            }

            // Procedimientos almacenados
            if (db.StoredProcedures.Count > 0)
            {
                // Make this directory if it doesn't exist
                string baseStoredFolder = Path.Combine(baseExecPath, "Storeds");
                if (!Directory.Exists(baseStoredFolder))
                {
                    Directory.CreateDirectory(baseStoredFolder);
                }

                foreach (StoredProcedure item in db.StoredProcedures)
                {
                    if (!item.IsSystemObject)
                    {
                        // Each object's script goes out under its own name into the kind's folder.
                        // Schema names are not part of the name passed here.
                        ModifyFunctionHeaders(item.Script(options), item.Name, baseStoredFolder);
                    }
                }
            }

            // Vistas
            if (db.Views.Count > 0)
            {
                // Make this directory if it doesn't exist
                string baseViewFolder = Path.Combine(baseExecPath, "Views");
                if (!Directory.Exists(baseViewFolder))
                {
                    Directory.CreateDirectory(baseViewFolder);
                }
                foreach (View item in db.Views)
                {
                    if (!item.IsSystemObject)
                    {
                        ModifyFunctionHeaders(item.Script(options), item.Name, baseViewFolder);
                    }
                }
            }

            // Funciones
            if (db.UserDefinedFunctions.Count > 0)
            {
                // Make this directory if it doesn't exist
                string baseFunctionFolder = Path.Combine(baseExecPath, "Functions");
                if (!Directory.Exists(baseFunctionFolder))
                {
                    Directory.CreateDirectory(baseFunctionFolder);
                }
                foreach (UserDefinedFunction item in db.UserDefinedFunctions)
                {
                    if (!item.IsSystemObject)
                    {
                        ModifyFunctionHeaders(item.Script(options), item.Name, baseFunctionFolder);
                    }
                }
            }

            // Tipos de datos
            if (db.UserDefinedDataTypes.Count > 0)
            {
                // Make this directory if it doesn't exist
                string baseUDTFolder = Path.Combine(baseExecPath, "UsrDefTypes");
                if (!Directory.Exists(baseUDTFolder))
                {
                    Directory.CreateDirectory(baseUDTFolder);
                }
                foreach (UserDefinedDataType item in db.UserDefinedDataTypes)
                {
                    // User-defined data types and the table types below write into the same
                    // UsrDefTypes folder.
                    ModifyFunctionHeaders(item.Script(options), item.Name, baseUDTFolder);
                }
            }

            // Tipos de tablas
            if (db.UserDefinedTableTypes.Count > 0)
            {
                // Make this directory if it doesn't exist
                string baseUDTFolder = Path.Combine(baseExecPath, "UsrDefTypes");
                if (!Directory.Exists(baseUDTFolder))
                {
                    Directory.CreateDirectory(baseUDTFolder);
                }
                foreach (UserDefinedTableType item in db.UserDefinedTableTypes)
                {
                    ModifyFunctionHeaders(item.Script(options), item.Name, baseUDTFolder);
                }
            }

            // Disparadores
            if (db.Triggers.Count > 0)
            {
                // Make this directory if it doesn't exist
                string baseTrigFolder = Path.Combine(baseExecPath, "Triggers");
                if (!Directory.Exists(baseTrigFolder))
                {
                    Directory.CreateDirectory(baseTrigFolder);
                }
                // db.Triggers holds database-level DDL triggers. Table triggers are already
                // scripted with their tables through the Triggers option.
                foreach (DatabaseDdlTrigger item in db.Triggers)
                {
                    if (!item.IsSystemObject)
                    {
                        ModifyFunctionHeaders(item.Script(options), item.Name, baseTrigFolder);
                    }
                }
            }
        }
    }
}
