/*
 * Inserts and updates object view entities through the entity's own insert and update steps, with
 * linked-server parsing turned off on the entity's DataManager first. Both methods check the
 * permission flag, then report the result through the bool return and the passed ProcessHelper,
 * catching any exception into it. An update of an entity named "sysobjectview" also sends a
 * template notification through SysProcess before success is reported.
 */
using System;
using OBRIVIA.Interfaces;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Caching;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Processing;
using System.Net.Mail;
using OBRIVIA.Localization;

namespace OBRIVIA.ObjectProcesses
{
    public class ObjectView
    {
        #region Insert Operations
        
        /// <summary>
        /// Insert ObjectViewWithSQL Process.  
        /// </summary>
        /// <param name="Entity">Entity object to act on</param>
        /// <param name="Ret">Out process helper with results</param>
        public static bool InsertObjectWithSQL(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanInsert)
                {
                    Ret.LastException = new LocalizedException(TextTemplates.MM_SECURITY_INSERTERROR, LocalizedException.SeverityTypes.Medium);
                    return false;
                }

                // The flag has to be cleared before InsertProcess is called for the insert to run
                // with linked-server parsing off.
                Entity.DataManager.ParseLinkedServers = false;

                if (Entity.InsertProcess(Entity.TableName, ObjectSettings.eUpdateType.Standard, System.Reflection.MethodBase.GetCurrentMethod().Name))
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
            catch (System.Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        #endregion

        #region Update Operations

        /// <summary>
        /// Update ObjectViewWithSQL Process.  
        /// </summary>
        /// <param name="Entity">Entity object to act on</param>
        /// <param name="Ret">Out process helper with results</param>
        public static bool UpdateObjectWithSQL(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanUpdate)
                {
                    Ret.LastException = new LocalizedException(TextTemplates.MM_SECURITY_UPDATEERROR, LocalizedException.SeverityTypes.Medium);
                    return false;
                }

                // Same setting as on insert, placed before UpdateProcess for the same reason.
                Entity.DataManager.ParseLinkedServers = false;

                if (Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard, System.Reflection.MethodBase.GetCurrentMethod().Name))
                {
                    //webui edit notification
                    if (Entity.Name.ToLower() == "sysobjectview")
                    {
                        // Ret is passed by reference, so the notification may replace it; Success
                        // is then set to true on whatever Ret refers to, so the notification's
                        // outcome does not change this method's true return.
                        SysProcess.SendTemplateSignalR(Entity, ref Ret);
                    }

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
            catch (System.Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        #endregion
   }
}
