/*
 * Runs configured process chains and reads process configuration through ProcessManager, using the
 * shared configuration token in GlobalVars.ConfToken. ExecProcessChain optionally builds an input
 * entity from an object name and filter, then hands it to the chain. GetProcessInfoByName logs any
 * failure as fatal and rethrows it wrapped as a LocalizedException. GetMessageException turns a
 * failed process's exception into a message to show.
 */
namespace OBRIVIA.UI
{
    using OBRIVIA.Exceptions;
    using OBRIVIA.Utilities.General;
    using System;
    using OBRIVIA.Localization;
    using OBRIVIA.Environment;
    using OBRIVIA.Objects;
    using OBRIVIA.Objects.Settings;
    using OBRIVIA.Processing;
    using static OBRIVIA.Processing.ProcessManager;
    using OBRIVIA.Web;

    public class Process
    {

        #region Exec Action
        public static ProcessHelper ExecProcessChain(string processName, string objectName, string objectWhere, KeyValuePairs[] processParams, string lastProcessName = null)
        {
            // Nulls become empty strings so the blank check below and the entity constructors
            // never receive null.
            if (objectWhere == null)
            {
                objectWhere = String.Empty;
            }

            if (objectName == null)
            {
                objectName = String.Empty;
            }
            ProcessManager process = new ProcessManager(processName, GlobalVars.ConfToken);
            IEntity inputObject = null;

            // With no object name the chain runs with a null input object; otherwise the object's
            // configuration, looked up by name, decides between a collection and a single entity,
            // both filtered by objectWhere.
            if (!Util.IsBlank(objectName))
            {
                if (!string.IsNullOrEmpty(objectName) && GlobalVars.ConfToken.ObjectsConfiguration[objectName].IsCollection)
                {
                    inputObject = new EntityCollection(objectName, objectWhere, GlobalVars.ConfToken);
                }
                else
                {
                    inputObject = new EntityObject(objectName, objectWhere, GlobalVars.ConfToken);
                }
            }

            return process.runProcessChain(inputObject, processParams, lastProcessName, false, true);
        }
        #endregion
        #region Getters and Setters

       

        #region Config

        /// <summary>
        /// A ProcessManager is built only to read its Config, so a process name that cannot be
        /// loaded surfaces as an exception here, logged as fatal before being wrapped.
        /// </summary>
        public static ProcessConfig GetProcessInfoByName(string processName)
        {
            try
            {
                return new ProcessManager(processName, GlobalVars.ConfToken).Config;
            }
            catch (Exception e)
            {
                Sentinel.logControllerErrors(e, Sentinel.eErrorSeverity.Fatal, typeof(Process).NameSpace(), String.Empty, String.Empty, System.Reflection.MethodBase.GetCurrentMethod(), processName, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(e, LocalizedException.SeverityTypes.ApplicationError);
            }
        }
        #endregion


        #endregion

        #region Utils

        /// <summary>
        /// Return the max. message exception that could retrieve.
        /// </summary>
        public static string GetMessageException(string processName, Exception ex)
        {
            Translator translator = new Translator();
            string strMessage = string.Empty;

            // The inner message wins only when it adds something: an inner "Timeout" under an
            // outer "Process failed" returns "Timeout", while an identical inner message or no
            // inner exception falls back to the translated "InvalidProcess" text with the process
            // name substituted.
            if (ex.InnerException != null && ex.InnerException.Message != ex.Message)
            {
                strMessage = ex.InnerException.Message;
            }
            else
            {
                strMessage = string.Format(translator.Translate("InvalidProcess", eTranslation_Areas.Controllers), processName);
            }
            return strMessage;
        }

        #endregion
    }
}
