/*
 * Inserts a skin entity after a permission check and, when the current user is a designer, reloads
 * the cache through SysProcess. The result goes to the caller through the bool return and the
 * passed ProcessHelper, with any exception caught and stored in it.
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
    public class Skin
    {
        #region Insert Operations

        /// <summary>
        /// Insert Skin Process.  
        /// </summary>
        /// <param name="Entity">Entity object to act on</param>
        /// <param name="Ret">Out process helper with results</param>
        public static bool InsertSkin(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanInsert)
                {
                    Ret.LastException = new LocalizedException(TextTemplates.MM_SECURITY_INSERTERROR, LocalizedException.SeverityTypes.Medium);
                    return false;
                }

                if (Entity.InsertProcess(Entity.TableName, ObjectSettings.eUpdateType.Standard, System.Reflection.MethodBase.GetCurrentMethod().Name))
                {
                    // The reload uses its own ProcessHelper, so its outcome never reaches Ret; a
                    // failed reload still leaves the insert reported as successful, and
                    // non-designers skip the reload entirely.
                    if (Ret.ConfToken.UserSecurity.IsDesigner)
                    {
                        //Get the proper layout information and load it into cache.
                        ProcessHelper reloadRet = new ProcessHelper();
                        SysProcess.ReloadCache(null, ref reloadRet);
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
