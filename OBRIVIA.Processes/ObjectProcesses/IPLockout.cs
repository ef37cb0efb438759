/*
 * Runs the insert, update and delete steps for IP lockout entities on a given EntityObject and
 * reports the outcome through both the bool return and the passed ProcessHelper. Each method
 * follows the same order: check the entity's permission flag, run the entity's own insert, update
 * or delete with the Standard update type and the calling method's name, then on success drop the
 * cached "sysobjectview" entry. A failure from the entity is reported by copying
 * Entity.LastException into Ret, and any thrown exception is caught and stored in Ret rather than
 * propagated.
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
    public class IPLockout
    {
        #region Insert Operations

        /// <summary>
        /// Insert IPLockout Process.  
        /// </summary>
        /// <param name="Entity">Entity object to act on</param>
        /// <param name="Ret">Out process helper with results</param>
        public static bool InsertIPLockout(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanInsert)
                {
                    // A denied permission returns before any data access, with a localized
                    // security error of medium severity in Ret.LastException.
                    Ret.LastException = new LocalizedException(TextTemplates.MM_SECURITY_INSERTERROR, LocalizedException.SeverityTypes.Medium);
                    return false;
                }

                // GetCurrentMethod().Name supplies "InsertIPLockout", so the entity's insert
                // receives this method's name without a hard-coded string, and it stays correct if
                // the method is renamed.
                if (Entity.InsertProcess(Entity.TableName, ObjectSettings.eUpdateType.Standard, System.Reflection.MethodBase.GetCurrentMethod().Name))
                {
                    // Removing the "sysobjectview" cache item after the write means the next
                    // lookup of that key misses the cache instead of returning an entry built
                    // before this insert.
                    MyCache.RemoveItem("sysobjectview");

                    Ret.Success = true;
                    return true;
                }
                else
                {
                    Ret.Success = false;
                    // The entity reports its own failure through LastException, so it is copied
                    // onto Ret for the caller to read.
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
        /// Update IPLockout Process.  
        /// </summary>
        /// <param name="Entity">Entity object to act on</param>
        /// <param name="Ret">Out process helper with results</param>
        public static bool UpdateIPLockout(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanUpdate)
                {
                    Ret.LastException = new LocalizedException(TextTemplates.MM_SECURITY_UPDATEERROR, LocalizedException.SeverityTypes.Medium);
                    return false;
                }

                // Unlike insert and delete, UpdateProcess takes no table name; only the update
                // type and the caller name "UpdateIPLockout" are passed.
                if (Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard, System.Reflection.MethodBase.GetCurrentMethod().Name))
                {
                    MyCache.RemoveItem("sysobjectview");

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

        #region Delete Operations

        /// <summary>
        /// Delete IPLockout Process.  
        /// </summary>
        /// <param name="Entity">Entity object to act on</param>
        /// <param name="Ret">Out process helper with results</param>
        public static bool DeleteIPLockout(EntityObject Entity, ProcessHelper Ret)
        {
            try
            {
                if (!Entity.CanDelete)
                {
                    Ret.LastException = new LocalizedException(TextTemplates.MM_SECURITY_DELETEERROR, LocalizedException.SeverityTypes.Medium);
                    return false;
                }

                // Delete mirrors insert: table name, Standard update type and "DeleteIPLockout" as
                // caller name, with the same cache removal on success.
                if (Entity.DeleteProcess(Entity.TableName, ObjectSettings.eUpdateType.Standard, System.Reflection.MethodBase.GetCurrentMethod().Name))
                {
                    MyCache.RemoveItem("sysobjectview");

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
