/*
 * Gives administrators two security operations on the shared GlobalVars.ConfToken: writing a
 * security setting through the user's security object, and building a key condition string for a
 * configured object type. Both check IsAdministrator first and share one error path that logs a
 * warning with the type and first two keys, then rethrows. An exception whose type is exactly
 * SecurityException becomes an UnauthorizedAccessException with the same message; anything else,
 * including the UnauthorizedAccessException these methods throw themselves, leaves wrapped as a
 * LocalizedException.
 */
namespace OBRIVIA.UI
{
    using System;
    using OBRIVIA.Environment;
    using OBRIVIA.Exceptions;
    using OBRIVIA.Web;
    using OBRIVIA.Objects.Settings;
    using System.Linq;
    using OBRIVIA.Utilities.General;
    using System.Security;
    using OBRIVIA.Localization;

    public class Security
    {
        #region Security

        /// <summary>
        /// Only the admin check happens here; the actual write and its boolean result come from
        /// UserSecurity.SetSecurity with the arguments passed through unchanged.
        /// </summary>
        public static bool SetSecurity(string SecurityType, string SecurityKey, string SecurityKey2, string SecurityItem, string SecurityItemValue, string SecurityId, string SecurityKey3)
        {
            try
            {
                if (!GlobalVars.ConfToken.UserSecurity.IsAdministrator)
                {
                    throw new UnauthorizedAccessException("KeyAction_002");
                }
                return GlobalVars.ConfToken.UserSecurity.SetSecurity(SecurityType, SecurityKey, SecurityKey2, SecurityItem, SecurityItemValue, SecurityId, SecurityKey3);
            }
            catch (Exception e)
            {
                Sentinel.logControllerErrors(e, Sentinel.eErrorSeverity.Warning, typeof(Security).NameSpace(), string.Empty, string.Empty, System.Reflection.MethodBase.GetCurrentMethod(), "Add", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, string.Format("Info: SecurityType: {0} SecurityKey: {1} SecurityKey2: {2}", SecurityType, SecurityKey, SecurityKey2));
                // The comparison is on full type names, so only an exact SecurityException
                // matches, not a subclass.
                if (e.GetType().ToString() == typeof(SecurityException).ToString())
                {
                    throw new UnauthorizedAccessException(e.Message);
                }
                else
                {
                    throw new LocalizedException(e, LocalizedException.SeverityTypes.ApplicationError);
                }
            }
        }

        public static string GetObjectKey(string SecurityType, string SecurityKey, string SecurityKey2, string SecurityKey3)
        {
            try
            {
                if (!GlobalVars.ConfToken.UserSecurity.IsAdministrator)
                {
                    throw new UnauthorizedAccessException("KeyAction_002");
                }
                // The type must be one of the configured object names before its settings are
                // read.
                if (!GlobalVars.ConfToken.ObjectsConfiguration.Objects().Contains(SecurityType))
                {
                    throw new UnauthorizedAccessException(string.Format("InvaidSecurityType", SecurityType));
                }
                ObjectSettings objectSettings = GlobalVars.ConfToken.ObjectsConfiguration.Objects(SecurityType);
                string objectkey = string.Empty;
                // The number of supplied keys picks the form, matched by position to the object's
                // key names: with key names Id and Type, SecurityKey "5" alone gives " Id = 5",
                // and adding SecurityKey2 "3" gives " Id = 5 AND Type = 3 ". SecurityKey3 is
                // ignored when SecurityKey2 is empty, and values are inserted as given, without
                // quoting. An object with fewer key names than supplied values makes the list
                // index throw, which ends up as a LocalizedException.
                if (string.IsNullOrEmpty(SecurityKey2))
                {
                    objectkey = objectkey + string.Format(" {0} = {1}", objectSettings.Keys.Keys.ToList()[0], SecurityKey);
                }
                else if (string.IsNullOrEmpty(SecurityKey3))
                {
                    objectkey = objectkey + string.Format(" {0} = {1} AND {2} = {3} ", objectSettings.Keys.Keys.ToList()[0], SecurityKey, objectSettings.Keys.Keys.ToList()[1], SecurityKey2);
                }
                else
                {
                    objectkey = objectkey + string.Format(" {0} = {1} AND {2} = {3} AND {4} = {5}", objectSettings.Keys.Keys.ToList()[0], SecurityKey, objectSettings.Keys.Keys.ToList()[1], SecurityKey2, objectSettings.Keys.Keys.ToList()[2], SecurityKey3);
                }

                return objectkey;
            }
            catch (Exception e)
            {
                Sentinel.logControllerErrors(e, Sentinel.eErrorSeverity.Warning, typeof(Security).NameSpace(), string.Empty, string.Empty, System.Reflection.MethodBase.GetCurrentMethod(), "Add", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, string.Format("Info: SecurityType: {0} SecurityKey: {1} SecurityKey2: {2}", SecurityType, SecurityKey, SecurityKey2));
                if (e.GetType().ToString() == typeof(SecurityException).ToString())
                {
                    throw new UnauthorizedAccessException(e.Message);
                }
                else
                {
                    throw new LocalizedException(e, LocalizedException.SeverityTypes.ApplicationError);
                }
            }
        }
        #endregion
    }
}
