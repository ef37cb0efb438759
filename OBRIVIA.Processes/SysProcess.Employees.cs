/*
 * Creates or completes an employee record and runs a few admin actions, each reporting its outcome
 * through a ProcessHelper passed by ref. The employee work happens in CreateERPEmployeeInner,
 * inside one DataManager transaction: it looks up the employee by email and company, creates a
 * login when none is found, then updates the delegation and login fields. The two public
 * CreateERPEmployee overloads either reuse the caller's DataManager or build one from a named
 * connection string. The other methods refresh navigation nodes, run a designer-supplied SQL
 * script with optional inserts in one transaction, and push a template-updated SignalR event to
 * the current user.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Data;
using OBRIVIA.Localization;
using OBRIVIA.Exceptions;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.UI;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Class;
using OBRIVIA.Users;

namespace OBRIVIA
{
    public partial class SysProcess
    {
        /// <summary>
        /// Returns a BaseCollection keyed by employee column names. Any failure rolls back and is
        /// rethrown, so callers see either a full result or an exception.
        /// </summary>
        private static BaseCollection CreateERPEmployeeInner(DataManager dm, string Name = null, string Surname = null, string Email = null, int? DelegationId = null, int? CompanyId = null, int? DepartmentId = null)
        {
            // The caller's KeepOpen setting is saved so the finally block can restore it after
            // this method forces the connection to stay open.
            bool KeepOpen = dm.KeepOpen;
            BaseCollection _ret = new BaseCollection();
            try
            {
                dm.KeepOpen = true;

                // A transaction is begun only when none is open, so a call inside a caller's
                // transaction joins it instead of nesting.
                bool StartedTrans = !dm.InTrans;
                if (StartedTrans) dm.BeginTrans();

                // The same parameter list is reused by every query below, and single entries are
                // overwritten by name between statements. Null arguments become DBNull.
                List<DbParameter> _pars = new List<DbParameter>()
                {
                    new SqlParameter(sysUUsersCols.SuIdCo.Name, System.Data.SqlDbType.Int){Value = CompanyId ?? (object)DBNull.Value},
                    new SqlParameter(sysUEmployeeCols.SeIdDEle.Name, System.Data.SqlDbType.Int){Value = DelegationId ?? (object)DBNull.Value},
                    new SqlParameter(sysUEmployeeCols.SeName.Name, System.Data.SqlDbType.VarChar){Value = Name ?? (object)DBNull.Value},
                    new SqlParameter(sysUEmployeeCols.SeSurName.Name, System.Data.SqlDbType.VarChar){Value = Surname ?? (object)DBNull.Value},
                    new SqlParameter(sysUEmployeeCols.SeEMail.Name, System.Data.SqlDbType.VarChar){Value = Email ?? (object)DBNull.Value},
                    new SqlParameter(sysUEmployeeCols.SeIdDept.Name, System.Data.SqlDbType.Int){Value = DepartmentId ?? (object)DBNull.Value}
                };
                DataTable _dtSelect = dm.DataTable("SELECT SeId, SeLogin FROM sysUEmployee WHERE SeEMail = @SeEMail AND SuIdCo = @SuIdCo", _pars);
                // Only the first matching row is used. With no match, UserId and Login stay null,
                // which sends control into the creation branch below.
                int? UserId = _dtSelect.Rows.Count != 0 ? Convert.ToInt32(_dtSelect.Rows[0][sysUEmployeeCols.SeId.Name].ToString()) : (int?)null;
                int? Login = _dtSelect.Rows.Count != 0 ? Convert.ToInt32(_dtSelect.Rows[0][sysUEmployeeCols.SeLogin.Name].ToString()) : (int?)null;
                _pars.Add(new SqlParameter(sysUEmListCols.SuIdUser.Name, System.Data.SqlDbType.Int){Value = UserId ?? (object)DBNull.Value});
                // No existing employee for this email and company, so an id is read from the
                // constants table and a login is generated.
                if (UserId.IsBlank())
                {
                    UserId = Convert.ToInt32(dm.GetValue("SELECT IztuIt FROM iztConstants WHERE IztuCo = 1 AND IztCoenti = 41", null));
                    _pars.Find(a => a.ParameterName == sysUEmListCols.SuIdUser.Name).Value = UserId;
                    // When the user table's defaults have a row for the company-delegation tag,
                    // that row's tag value picks the constants entry holding the default
                    // delegation. A blank value leaves DefaultDelegationId null.
                    var DefaultDelegationDataRow = dm.GetTableDefaults(sysUUsersCols.UserTable.Name).Select($"ETId={eTags.CompanyDelegationDefault}");
                    int? DefaultDelegationId = null;
                    if (DefaultDelegationDataRow.Length != 0)
                    {
                        string DefaultDelegationStr = dm.GetValue($"SELECT IztuIt FROM iztConstants WHERE IztuCo = 1 AND IztCoenti = {(DefaultDelegationDataRow[0][sysUFieldsCols.SfIdTag.Name])}", null).ToString();
                        DefaultDelegationId = DefaultDelegationStr.IsBlank() ? (int?)null : Convert.ToInt32(DefaultDelegationStr);
                    }
                    // DepartmentId wins when given. Otherwise the default delegation is used, or 0
                    // when there is none. For example, a null DepartmentId with a default of "7"
                    // sets Login and the department parameter to 7.
                    Login = DepartmentId ?? DefaultDelegationId.GetValueOrDefault();
                    _pars.Find(a => a.ParameterName == sysUEmployeeCols.SeIdDept.Name).Value = Login;
                    // Zero affected rows counts as failure. The DataManager's last exception is
                    // thrown when it has one, else a localized critical error.
                    if (dm.ExecuteSql("EXEC sysUGenerateLoginForEntity", _pars.Clone()) == 0)
                        throw dm.LastException ?? new LocalizedException("An error has ocurred trying to retrieve login number for this user", LocalizedException.SeverityTypes.Critical);
                }
                int? DelId = Convert.ToInt32(dm.GetValue("SELECT SeLogin FROM sysUEmployee WHERE SeId = @SeId AND SuIdCo = @SuIdCo", _pars.Clone()));

                CompanyId = CompanyId.GetValueOrDefault();
                _pars.Find(a => a.ParameterName == sysUEmployeeCols.SeIdDEle.Name).Value = DelegationId ?? (object)DBNull.Value;
                // COUNT(*) of 0 converts to false, so the update runs only when no employee row
                // already has this login in the company.
                if (!Convert.ToBoolean(dm.GetValue("SELECT COUNT(*) FROM sysUEmployee WHERE SeLogin = @SeLogin AND SuIdCo = @SuIdCo", _pars.Clone())))
                {
                    // The caller's DelegationId takes precedence. Otherwise the SeLogin value read
                    // above is kept, or 0 if that was null.
                    DelId = DelegationId ?? DelId.GetValueOrDefault();
                    _pars.Find(a => a.ParameterName == sysUUsersCols.SuIdCo.Name).Value = CompanyId;
                    _pars.Find(a => a.ParameterName == sysUEmployeeCols.SeIdDEle.Name).Value = DelId;
                    if (dm.ExecuteSql($"UPDATE sysUEmployee SET SeDelId = @SeDelId, SeLogin = @SeLogin WHERE SeId = @SeId AND SuIdCo = @SuIdCo", _pars.Clone()) == 0)
                        throw dm.LastException ?? new LocalizedException("An error has ocurred trying to update user", LocalizedException.SeverityTypes.Critical);
                }

                _pars.Find(a => a.ParameterName == sysUEmployeeCols.SeIdDEle.Name).Value = DelId;

                // Commits when the caller had not asked to keep the connection open, or when this
                // method began the transaction. Otherwise the caller owns the commit.
                if (!KeepOpen || StartedTrans) dm.CommitTrans();

                // The SeIdDept entry holds CompanyId, which is 0 here when no company was passed.
                _ret.Add(sysUEmployeeCols.SeId.Name, UserId);
                _ret.Add(sysUEmployeeCols.SeDelId.Name, DelId);
                _ret.Add(sysUEmployeeCols.SeIdDept.Name, CompanyId);
                _ret.Add(sysUEmployeeCols.SeLogin.Name, Login);

                return _ret;
            }
            catch (Exception ex)
            {
                // Rolls back whatever transaction is open, including one the caller began, before
                // the exception is rethrown.
                if (dm.InTrans) dm.RollbackTrans();
                throw ex;
            }
            finally { dm.KeepOpen = KeepOpen; }
        }

        /// <summary>
        /// Uses the caller's DataManager. Success is set before the call and reset only if an
        /// exception escapes, in which case null is returned and the exception is stored in Ret.
        /// </summary>
        public static BaseCollection CreateERPEmployee(ref ProcessManager.ProcessHelper Ret, DataManager dm, string Name = null, string Surname = null, string Email = null, int? DelegationId = null, int? CompanyId = null, int? DepartmentId = null)
        {
            try
            {
                Ret.Success = true;
                return CreateERPEmployeeInner(dm, Name, Surname, Email, DelegationId, CompanyId, DepartmentId);
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return null;
            }
        }
        public static BaseCollection CreateERPEmployee(ref ProcessManager.ProcessHelper Ret, string ConnStringId = "DataConnectionString", string Name = null, string Surname = null, string Email = null, int? DelegationId = null, int? CompanyId = null, int? DepartmentId = null)
        {
            // Builds a DataManager from the connection string registered under ConnStringId for
            // the user in the configuration token. A missing key throws before the try, so it
            // reaches the caller rather than Ret.
            DataManager dm = new DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings[ConnStringId]);
            try
            {
                Ret.Success = true;
                return CreateERPEmployeeInner(dm, Name, Surname, Email, DelegationId, CompanyId, DepartmentId);
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return null;
            }
        }

        public static bool RefreshNodesProcess(ref ProcessManager.ProcessHelper Ret)
        {

            try
            {
                // Exceptions from the refresh are caught and stored in Ret, and the method returns
                // the same flag it set.
                Navigation.RefreshNodes();

                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
            }

            return Ret.Success;
        }

        public static bool CreateDataModel(ref ProcessManager.ProcessHelper Ret, string ConnStringId, string Script, string Inserts, string TableNames)
        {
            // Only designer users may run scripts. Others get a stored exception and false, and
            // Ret.Success is left as it was.
            if (!Ret.ConfToken.UserSecurity.IsDesigner)
            {
                Ret.LastException = new LocalizedException("User does not have enough rights to execute this action.", LocalizedException.SeverityTypes.Critical);
                return false;
            }

            DataManager dm = new DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings[ConnStringId]);

            // First, each closing brace with a non-pipe character on both sides becomes a newline.
            // Then brace blocks that start with one of the listed option keywords, or "index ...
            // in", are split out, so joining the parts drops them from the script.
            var parts = Regex.Split(Regex.Replace(Script, @"(?<=[^\|])\}(?=[^|])", System.Environment.NewLine), @"(?<!{)\{(of|ON|STATIC|without|LIMIT|option|keydef|noreplicate|clustered|default|(index\s.*?in)).*}(?!})", RegexOptions.IgnoreCase | RegexOptions.IgnorePatternWhitespace | RegexOptions.Multiline);
            Script = string.Join(@"", parts);

            string TruncateScript = "", EnableScript = "";

            // TableNames is pipe-separated. For each name, a "{ name }" placeholder, with any
            // inner whitespace, becomes "#name#", and matching DISABLE and ENABLE TRIGGER
            // statements are added.
            foreach (string TableName in TableNames.Split('|'))
            {
                string regex = $@"\{{\s*{Regex.Escape(TableName)}\s*\}}";
                Script = Regex.Replace(Script, regex, @"#" + TableName + @"#");
                TruncateScript += @"ALTER TABLE " + TableName + @" DISABLE TRIGGER ALL" + System.Environment.NewLine;
                EnableScript += @"ALTER TABLE " + TableName + @" ENABLE TRIGGER ALL" + System.Environment.NewLine;
            }

            // Inserts are appended only when non-blank and not the word "generate" in any case.
            // They are cleaned like the script, then wrapped so triggers on the listed tables are
            // disabled while they run and enabled afterwards.
            if (!Inserts.IsBlank() && Inserts.ToLower() != "generate")
            {
                parts = Regex.Split(Regex.Replace(Inserts, @"(?<=[^\|])\}(?=[^|])", System.Environment.NewLine), @"(?<!{)\{(of|ON|STATIC|without|LIMIT|option|keydef|noreplicate|clustered|default|(index\s.*?in)).*}(?!})", RegexOptions.IgnoreCase | RegexOptions.IgnorePatternWhitespace | RegexOptions.Multiline);
                Inserts = string.Join(@"", parts);


                Script = Script + System.Environment.NewLine + TruncateScript + Inserts + System.Environment.NewLine + EnableScript;
            }

            dm.KeepOpen = true;
            dm.BeginTrans();

            // Counts as success when at least one row was affected or no exception was recorded,
            // so a script affecting no rows but raising no error still commits.
            if (dm.ExecuteSql(Script, null) >= 1 || dm.LastException == null)
            {
                Ret.Success = true;
                Ret.SuccessMessage = "Data model has been successfully created.";
                dm.CommitTrans();
            }
            else
            {
                if (dm.InTrans)
                    dm.RollbackTrans();

                Ret.LastException = dm.LastException;
                Ret.Success = false;
            }

            return Ret.Success;
        }

        public static bool SendTemplateSignalR(EntityObject Entity, ref ProcessManager.ProcessHelper Ret)
        {
            // The provider is resolved outside the try, so a failed cast throws to the caller. A
            // null provider instead fails inside the try and is recorded in Ret.
            ISignalRProvider SignalRProvider = (ISignalRProvider)ServiceProvider.Provider.GetService(typeof(ISignalRProvider));

            try
            {
                // sender is empty for a blank entity. Otherwise it is the template's send-to
                // value, or its name when send-to is blank. detailIdentity carries the entity's
                // Where value.
                EventHelper EventHelper = new EventHelper()
                {
                    EventClass = eEventClass.Push,
                    masterIdentity = "Template",
                    detailIdentity = Entity.IsBlank() ? "" : Entity.Where,
                    sender = Entity.IsBlank() ? string.Empty : Entity[sysUEmailTemplateCols.SetSendTo.Name].IsBlank() ? (object)Entity[sysUEmailTemplateCols.SetName.Name] : (object)Entity[sysUEmailTemplateCols.SetSendTo.Name],
                    EventType = eEventType.Updated
                };
                // The event is fired for the user name in the configuration token.
                SignalRProvider.FireGenericUserEvent(EventHelper, Ret.ConfToken.UserSecurity.UserName);

                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
            }
            return Ret.Success;
        }
    }
}
