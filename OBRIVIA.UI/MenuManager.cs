/*
 * Edits and reads the menu configuration through stored procedures on the configuration connection
 * held in GlobalVars. The three edit methods first require the current user's designer flag. Each
 * method then opens its own DataManager, runs one procedure with a small BaseCollection of named
 * parameters and closes the manager in a finally block, so no connection is shared between calls.
 * A procedure that reports failure is raised as an InvalidOperationException carrying
 * DM.LastException's message and wrapped in a LocalizedException with operation-specific text. Any
 * exception then reaches LocalizedException.ThrowLocalizedException in the outer catch. GetMenus
 * reads without the designer check.
 */
using OBRIVIA.Utilities.General;
using System;
using System.Collections.Generic;
using OBRIVIA.Exceptions;
using System.Data;
using OBRIVIA.Data;
using OBRIVIA.Web;

namespace OBRIVIA.UI
{
    public class MenuManager
    {
        #region public functions

        /// <summary>
        /// Deletes the menu.
        /// </summary>
        /// <param name="MenuId">The menu id.</param>
        /// <returns></returns>
        public static bool DeleteMenu(string MenuId)
        {
            try
            {
                // The permission check comes before the DataManager is built, so a refused user's
                // Info-severity exception goes straight to the outer catch without opening a
                // connection or passing through the inner catch.
                if (!GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    throw new LocalizedException("No tiene permisos para realizar la operación.", LocalizedException.SeverityTypes.Info);
                }

                DataManager DM = new DataManager(GlobalVars.ConnStringConfig, false, null, null, null);
                BaseCollection Params = new BaseCollection { { "xCodigo_Menu", MenuId } };

                try
                {
                    if (DM.ExecuteStored("CONFIG_MENU_ELIMINAR", Params))
                    {
                        return true;
                    }
                    // ExecuteStored reports failure only through its Boolean result, so the
                    // failure is turned into an exception here using DM.LastException's message.
                    // The inner catch then wraps it with the menu id and message filled into the
                    // ___1 and ___2 placeholders.
                    throw new InvalidOperationException(DM.LastException.Message);
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, "Error al borrar menú ___1, posible error: ___2", MenuId, ex.Message);
                }
                finally
                {
                    // Close runs on both the successful return and the throw path, so this call's
                    // connection is released before the outer catch handles the error.
                    DM.Close();
                }
            }
            catch (Exception ex)
            {
                LocalizedException.ThrowLocalizedException(ex);
                // False is returned only if ThrowLocalizedException comes back without throwing;
                // otherwise callers see an exception rather than false.
                return false;
            }
        }

        /// <summary>
        /// Adds the menu.
        /// </summary>
        /// <param name="AppName">The name of the app.</param>
        /// <returns></returns>
        public static bool AddMenu(string AppName)
        {
            try
            {
                if (!GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    throw new LocalizedException("No tiene permisos para realizar la operación.", LocalizedException.SeverityTypes.Info);
                }

                DataManager DM = new DataManager(GlobalVars.ConnStringConfig, false, null, null, null);
                // The new menu row is created from the application name alone: the procedure
                // receives no parent or order, and the caller gets only true or an exception,
                // never a new id.
                BaseCollection Params = new BaseCollection { { "xApp", AppName } };

                try
                {
                    if (DM.ExecuteStored("CONFIG_MENU_INSERTAR", Params))
                    {
                        return true;
                    }
                    throw new InvalidOperationException(DM.LastException.Message);
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, "Error al crear nodo:___1", ex.Message);
                }
                finally
                {
                    DM.Close();
                }
            }
            catch (Exception ex)
            {
                LocalizedException.ThrowLocalizedException(ex);
                return false;
            }
        }

        /// <summary>
        /// Relocates the menu.
        /// </summary>
        /// <param name="Id">The id.</param>
        /// <param name="Order">The order.</param>
        /// <param name="ParentId">The parent id.</param>
        /// <returns></returns>
        public static bool RelocateMenu(string Id, string Order, object ParentId)
        {
            try
            {
                if (!GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    throw new LocalizedException("No tiene permisos para realizar la operación.", LocalizedException.SeverityTypes.Info);
                }
                // Order is parsed before any connection is opened, so a value such as "abc" makes
                // Convert.ToInt32 throw into the outer catch and nothing is sent; a null Order
                // converts to 0.
                int orden = Convert.ToInt32(Order);

                DataManager DM = new DataManager(GlobalVars.ConnStringConfig, false, null, null, null);
                BaseCollection Params = new BaseCollection { { "xCodigo_Menu", Id } };

                // Verifica si el valor es vacío para mandar el DBNull.Value en caso de ser la raiz
                if (Util.IsBlank(ParentId))
                {
                    Params.Add("xCodigo_Menu_Padre", DBNull.Value);
                }
                else
                {
                    Params.Add("xCodigo_Menu_Padre", ParentId);
                }
                // For example, Id "5", ParentId "" and Order "2" send xCodigo_Menu "5",
                // xCodigo_Menu_Padre DBNull and xOrden 2.
                Params.Add("xOrden", orden);

                try
                {
                    if (DM.ExecuteStored("CONFIG_MENU_REUBICAR", Params))
                    {
                        return true;
                    }
                    throw new InvalidOperationException(DM.LastException.Message);
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, "Error al reordenar nodo:___1 mensaje:___2", Id, ex.Message);
                }
                finally
                {
                    DM.Close();
                }
            }
            catch (Exception ex)
            {
                LocalizedException.ThrowLocalizedException(ex);
                return false;
            }
        }

        /// <summary>
        /// Gets the menus.
        /// </summary>
        /// <param name="AppName">Name of the app.</param>
        /// <returns></returns>
        public static List<BaseCollection> GetMenus(object AppName)
        {
            try
            {
                // Unlike the edit methods, reading menus needs no designer flag, and AppName is
                // passed to the procedure as given, whatever its type.
                DataManager DM = new DataManager(GlobalVars.ConnStringConfig, false, null, null, null);

                try
                {
                    DataTable dt = new DataTable();
                    BaseCollection Params = new BaseCollection { { "xApp", AppName } };

                    // The result table is filled through the ref parameter and then converted into
                    // one BaseCollection per row using the current configuration token.
                    DM.ExecuteStoredResult("CONFIG_MENU_LEER", Params, ref dt);

                    return Utilities.SQL.SQLUtilities.DataTableToList(dt, GlobalVars.ConfToken);
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, "Error al obtener menus posible error:___1", ex.Message);
                }
                finally
                {
                    DM.Close();
                }
            }
            catch (Exception ex)
            {
                LocalizedException.ThrowLocalizedException(ex);
                // Null is returned only if ThrowLocalizedException comes back instead of throwing.
                return null;
            }
        }

        #endregion
    }
}
