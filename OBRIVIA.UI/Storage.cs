/*
 * Saves and loads a user's stored property blocks through two stored procedures, keyed by the
 * user's id and the name of their active interface. Save sends the properties as a table
 * parameter; Load reads rows back and converts them to a list of collections. Both rethrow a
 * failed call's LastException, log it at system severity, wrap it as a LocalizedException, and
 * always close the DataManager in finally.
 */
namespace OBRIVIA.UI
{
    using OBRIVIA.Data;
    using System;
    using OBRIVIA.Environment;
    using OBRIVIA.Exceptions;
    using OBRIVIA.Utilities.General;
    using System.Data;
    using System.Collections.Generic;
    using OBRIVIA.Configuration.Tokens;
    using OBRIVIA.Utilities.SQL;

    public class Storage
    {
        #region Save
        public static bool Save(KeyValuePairs[] Properties, ConfToken confToken)
        {
            // A null property array counts as success without touching the database, while a null
            // token returns false, also without a call.
            if (Properties == null)
            {
                return true;
            }

            if (confToken == null)
            {
                return false;
            }

            DataManager dm = null;
            try
            {
                BaseCollection Args = new BaseCollection();
                dm = new DataManager();

                Args.Add("@UserId", confToken.UserSecurity.UserId);
                // The device value scopes storage per interface, so the same user can hold
                // separate blocks for each interface.
                Args.Add("@Device", confToken.UserSecurity.Profile.ActiveInterface().InterfaceName);
                Args.Add("@Properties", Properties.ArrayToDatatable());

                if (dm.ExecuteStored("SYS_USER_STORAGE_BLOCK_SAVE", Args) == true)
                {
                    return true;
                }
                else
                {
                    // A false result carries no detail itself, so the manager's last exception is
                    // thrown to reach the shared logging and wrapping below.
                    throw dm.LastException;
                }
            }
            catch (Exception e)
            {
                Sentinel.logControllerErrors(e, Sentinel.eErrorSeverity.System, typeof(Storage).NameSpace(), string.Empty, string.Empty, System.Reflection.MethodBase.GetCurrentMethod(), "Save", confToken.UserSecurity.UserName, confToken.UserSecurity.UserId);
                throw new LocalizedException(e, LocalizedException.SeverityTypes.ApplicationError);
            }
            finally
            {
                // The manager may still be null if its constructor threw, hence the check before
                // closing.
                if (dm != null)
                {
                    dm.Close();
                }
            }
        }
        #endregion
        #region Load

        /// <summary>
        /// There is no upfront null check: a null token fails inside the try, skips logging, and
        /// reaches the caller as a LocalizedException.
        /// </summary>
        public static List<BaseCollection> Load(ConfToken confToken)
        {
            DataManager dm = null;
            BaseCollection Args = new BaseCollection();
            DataTable dtResult = new DataTable();
            try
            {
                dm = new DataManager();

                Args.Add("@UserId", confToken.UserSecurity.UserId);
                Args.Add("@Device", confToken.UserSecurity.Profile.ActiveInterface().InterfaceName);

                if (dm.ExecuteStoredResult("SYS_USER_STORAGE_BLOCK_SELECT", Args, ref dtResult) == true)
                {
                    // The token is passed on to the conversion so the rows can be shaped against
                    // the current configuration.
                    return dtResult.DataTableToList(confToken);
                }
                else
                {
                    throw dm.LastException;
                }
            }
            catch (Exception e)
            {
                if (confToken != null)
                {
                    Sentinel.logControllerErrors(e, Sentinel.eErrorSeverity.System, typeof(Storage).NameSpace(), string.Empty, string.Empty, System.Reflection.MethodBase.GetCurrentMethod(), "Load", confToken.UserSecurity.UserName, confToken.UserSecurity.UserId);
                }
                throw new LocalizedException(e, LocalizedException.SeverityTypes.ApplicationError);
            }
            finally
            {
                if (dm != null)
                {
                    dm.Close();
                }
            }
        }
        #endregion

    }
}
