/*
 * Gives the UI access to the navigation tree of the user's active interface, fetched through
 * GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface() on every call rather than held here.
 * The getters return the children of the first root entry, or look nodes up by parent id, mapping
 * the shortcut ids "osd" and "msb" to the interface's own root ids. The edit methods require the
 * designer flag and delegate to the interface object, passing the user's security along. One
 * method queries process nodes by stored procedure instead. Every method wraps any exception,
 * including the permission refusal, in a new LocalizedException.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Web;
using OBRIVIA.Data;
using OBRIVIA.Environment;
using OBRIVIA.User.Interface.UserNavigateNodes;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Utilities.General;
using OBRIVIA.Localization;

namespace OBRIVIA.UI
{
    public class Navigation
    {
        #region Public Methods

        /// <summary>
        /// Gets the navigation nodes.
        /// </summary>
        /// <returns></returns>
        public static NavigationNodes GetMainNodes()
        {
            try
            {
                KeyValuePair<string, NavigationNode> Node;

                // The Count check guards First(), which throws on an empty sequence. An empty
                // collection therefore yields null rather than an empty NavigationNodes, and
                // callers must test for null.
                if (GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().MainNavigationNodes.Count > 0)
                {
                    // Only the first entry of MainNavigationNodes is used. Its ChildNodes are
                    // returned rather than the entry itself, and any further entries are ignored.
                    Node = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().MainNavigationNodes.First();
                    return Node.Value.ChildNodes;
                }
                else
                {
                    //If no nodes are available then return null.
                    return null;
                }
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// Gets the navigation nodes.
        /// </summary>
        /// <returns></returns>
        public static NavigationNodes GetNavNodes()
        {
            try
            {
                KeyValuePair<string, NavigationNode> Node;

                // Same shape as GetMainNodes but over NavigationNodes: only the children of the
                // first entry are returned, or null when there is none.
                if (GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().NavigationNodes.Count > 0)
                {
                    Node = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().NavigationNodes.First();
                    return Node.Value.ChildNodes;
                }
                else
                {
                    //If no nodes are available then return null.
                    return null;
                }

            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// Gets the nodes.
        /// </summary>
        /// <param name="ParentId">The parent id.</param>
        /// <returns></returns>
        public static NavigationNodes GetNodesById(string ParentId, bool HideAutoSQLNodes)
        {
            try
            {
                // Any ParentId other than the two shortcuts is passed through unchanged as the
                // lookup index.
                string ParentIndex = ParentId;

                //Obtiene Identificador correspondiente al Escritorio en uso.
                if (ParentId.ToLower() == "osd")
                {
                    ParentIndex = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().NavigateId;
                }
                else if (ParentId.ToLower() == "msb")
                {
                    // "msb" selects MainNavigateId, the root of the main navigation, instead of
                    // the NavigateId used for "osd".
                    ParentIndex = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().MainNavigateId;
                }

                // The third argument is always true here, while HideAutoSQLNodes is forwarded from
                // the caller unchanged.
                return GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().GetNodes(ParentIndex, GlobalVars.ConfToken.UserSecurity, true, HideAutoSQLNodes);
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// Gets the area node.
        /// </summary>
        /// <param name="ParentId">The parent id.</param>
        /// <returns></returns>
        public static NavigationNodes GetAreaNode(string ParentId)
        {
            try
            {
                // ParentId is passed straight through, without the "osd"/"msb" mapping that
                // GetNodesById applies.
                return GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().GetAreaNodes(ParentId);

            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// Gets the dependants processses.
        /// </summary>
        /// <param name="AreaId">The area id.</param>
        /// <param name="Source">The source.</param>
        /// <param name="Target">The target.</param>
        /// <returns></returns>
        public static List<BaseCollection> GetProcessesNodes(string AreaId, string Source, string Target)
        {
            try
            {
                DataManager DT = new DataManager(GlobalVars.ConnStringConfig, false, null, null, null);
                BaseCollection ParamsS = new BaseCollection { { "AreaId", AreaId }, { "Source", Source }, { "Target", Target } };
                DataSet Result = new DataSet();

                // The table name given here is the one looked up by name below.
                if (DT.ExecuteStoredResult("CONFIG_NODOS_MENU_PROCESO", ParamsS, ref Result, "NODOS_PROCESOS"))
                {
                    // No tables or no rows both give null, so callers receive null rather than an
                    // empty list.
                    if (Result.Tables.Count == 0 || Result.Tables["NODOS_PROCESOS"].Rows.Count == 0)
                    {
                        return null;
                    }
                    else
                    {
                        return SQLUtilities.DataTableToList(Result.Tables["NODOS_PROCESOS"], GlobalVars.ConfToken);
                    }
                }
                else
                {
                    // A false result rethrows the manager's stored exception, which the catch
                    // below then wraps.
                    throw DT.LastException;
                }
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// Deletes the node.
        /// </summary>
        /// <param name="NodeId">The node id.</param>
        /// <returns></returns>
        public static bool DeleteNode(string NodeId)
        {
            try
            {
                if (!GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    throw new LocalizedException("No tiene permisos para realizar la operación.", LocalizedException.SeverityTypes.Info);
                }

                // The first four characters of NodeId are dropped, so "node12" is passed on as
                // "12" and a four-character id becomes empty. An id shorter than four characters
                // makes Substring throw, and that exception is wrapped.
                string Index = NodeId.Substring(4);

                return GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().deleteNode(GlobalVars.ConfToken.UserSecurity, Index);
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// Relocates the node.
        /// </summary>
        /// <param name="Id">The id.</param>
        /// <param name="ParentId">The parent id.</param>
        /// <param name="Order">The order.</param>
        /// <returns></returns>
        public static bool RelocateNode(string Id, string ParentId, string Order)
        {
            try
            {
                if (!GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    throw new LocalizedException("No tiene permisos para realizar la operación.", LocalizedException.SeverityTypes.Info);
                }

                // Order is converted before delegating, so a non-numeric value fails here and
                // relocateNode is never called. Unlike DeleteNode, this method passes Id on
                // without stripping a prefix.
                int Orden = Convert.ToInt32(Order);

                return GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().relocateNode(GlobalVars.ConfToken.UserSecurity, Id, ParentId, Orden);
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// Refreshes the nodes.
        /// </summary>
        /// <returns></returns>
        public static bool RefreshNodes()
        {
            try
            {
                // Refreshing has no designer check; the result is whatever refreshNodes returns
                // for the current user's security.
                return GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().refreshNodes(GlobalVars.ConfToken.UserSecurity);
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        #endregion
    }
}
