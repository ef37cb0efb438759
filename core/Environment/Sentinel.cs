/*
 * Writes one row to sysErrorLog per call through the default DataManager. logBlackListErrors goes
 * through logControllerErrors with source "BlackList" and no exception. The refused arguments are
 * serialized to JSON and appended to the details.
 */
using System;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Environment
{
    /// <summary>Logs the errors of the UI and the processes to the configuration database's sysErrorLog table.</summary>
    public static class Sentinel
    {
        public enum eErrorSeverity
        {
            /// <summary>
            /// Several names share one value; for example, WARNING and eWarning equal Warning.
            /// Enum.ToString does not guarantee which name it returns for such a value, so the
            /// stored Severity text may be any of them.
            /// </summary>
            trivial, minor, INFORMATIVE, Warning, WARNING = Warning, eWarning = Warning, Error, ERROR = Error, eError = Error,
            System, High, HIGH = High, Critical, critical = Critical, ErrorCritical, Fatal, Emergency
        }

        /// <summary>Writes one error; a failure to write is swallowed so that logging never hides the error itself.</summary>
        /// <summary>Logs a request whose arguments a black list refused.</summary>
        public static void logBlackListErrors(string method, System.Collections.Generic.IDictionary<string, object> arguments, eErrorSeverity severity, string userName, object userId, string error)
        {
            // Example: error "denied" with arguments {id: 5} stores Details "denied ({"id":5})".
            // Message is null because no exception is passed.
            logControllerErrors(null, severity, "BlackList", null, null, null, method, userName, userId, error + " (" + Newtonsoft.Json.JsonConvert.SerializeObject(arguments) + ")");
        }

        public static void logControllerErrors(Exception ex, eErrorSeverity severity, string source, string objectName, string where,
            object application, string function, string userName, object userId, string details = null)
        {
            try
            {
                var dm = new DataManager();
                // LogDate comes from the database's own clock via getdate(), not the application
                // server's. Message stores ex.ToString(), stack trace included.
                dm.ExecuteSql(
                    "insert into sysErrorLog (LogDate, Severity, Source, ObjectName, WhereFilter, Application, FunctionName, UserName, UserId, Message, Details) " +
                    "values (getdate(), @Severity, @Source, @ObjectName, @WhereFilter, @Application, @FunctionName, @UserName, @UserId, @Message, @Details)",
                    new BaseCollection
                    {
                        { "@Severity", severity.ToString() }, { "@Source", source }, { "@ObjectName", objectName }, { "@WhereFilter", where },
                        { "@Application", Convert.ToString(application) }, { "@FunctionName", function }, { "@UserName", userName },
                        { "@UserId", Convert.ToString(userId) }, { "@Message", ex?.ToString() }, { "@Details", details }
                    });
            }
            catch (Exception)
            {
            }
        }
    }
}
