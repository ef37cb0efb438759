/*
 * Reads and updates notices for the current user. GetNotice builds a navigation node from a notice
 * id. SetNoticeIsRead runs a stored procedure with the notice id and the user id. GetBadgeValue
 * reads a single integer for the badge. The two database methods create their DataManager before
 * the try and close it in finally. All three methods wrap errors in a LocalizedException.
 */
using System;
using System.Web;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Utilities.General;
using OBRIVIA.Exceptions;
using OBRIVIA.Web;
using OBRIVIA.Environment;
using OBRIVIA.Security;
using OBRIVIA.Data;
using OBRIVIA.User.Interface.UserNavigateNodes;

namespace OBRIVIA.UI
{
    public class Notify
    {
        /// <summary>
        /// Gets the notice.
        /// </summary>
        /// <param name="NoticeId">The notice id.</param>
        /// <returns></returns>
        public static NavigationNode GetNotice(string NoticeId)
        {
            try
            {
                NavigationNode Node = new NavigationNode();

                Node.BuildNodeFromNotice(NoticeId, GlobalVars.ConfToken.UserSecurity);
                return Node;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// Sets the notice is read.
        /// </summary>
        /// <param name="NoticeId">The notice id.</param>
        /// <returns></returns>
        public static bool SetNoticeIsRead(string NoticeId)
        {
            DataManager DM = new DataManager(GlobalVars.ConnStringConfig, false, null, null, null);
            BaseCollection Params = new BaseCollection();

            try
            {
                // A null id is sent as DBNull, while an empty string is passed as it is.
                if (NoticeId == null)
                {
                    Params.Add("IdNoticia", DBNull.Value);
                }
                else
                {
                    Params.Add("IdNoticia", NoticeId);
                }
                Params.Add("CodigoUsuario", GlobalVars.ConfToken.UserSecurity.UserId);

                if (!DM.ExecuteStored("CONFIG_ACTUALIZAR_LEER_MSJ", Params))
                {
                    // A false result rethrows the manager's stored exception so that it is wrapped
                    // below; on success the method always returns true.
                    throw DM.LastException;
                }

                return true;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
            finally
            {
                DM.Close();
            }
        }

        /// <summary>
        /// Gets the badge value.
        /// </summary>
        /// <returns></returns>
        public static int GetBadgeValue()
        {
            DataManager DM = new DataManager(GlobalVars.ConnStringConfig, false, null, null, null);
            System.Data.DataTable dt = new System.Data.DataTable();

            try
            {
                BaseCollection Params = new BaseCollection { { "CodigoUsuario", GlobalVars.ConfToken.UserSecurity.UserId }, { "TipoSys", GlobalVars.ConfToken.UserSecurity.Reference } };
                DM.ExecuteStoredResult("CONFIG_BANNER_NO_LEIDO", Params, ref dt);
                // Only the first column of the first row is read. An empty result throws when
                // indexing Rows[0], and the cast needs a boxed int, so a bigint or decimal value
                // throws InvalidCastException; every such exception is wrapped.
                return (int)dt.Rows[0][0];
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
            finally
            {
                // The table and the connection are both released whether the read succeeded or
                // failed.
                dt.Dispose();
                DM.Close();
            }
        }
    }
}
