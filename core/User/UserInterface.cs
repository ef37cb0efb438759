/*
 * Builds and keeps the role's navigation trees and answers queries on them. refreshNodes reads
 * config_interfaz and config_nodos, makes one node per row, links each row to its parent, and
 * keeps one tree for the desktop root and one for the main bar root. GetNodes, GetAreaNodes,
 * deleteNode and relocateNode all find nodes in these kept trees. deleteNode and relocateNode
 * write to config_nodos and then rebuild the trees. Until refreshNodes has run, both trees are
 * empty, so every lookup throws.
 */
using System;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.User.Interface.UserNavigateNodes;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Configuration.Tokens
{
    /// <summary>
    /// The interface's navigation (db/86_navigation.sql): its desktop tree (NavigateId) and main bar tree
    /// (MainNavigateId), each one root node with the nodes that the user's role sees, kept until refreshed.
    /// </summary>
    public partial class UserInterface
    {
        public string NavigateId { get; private set; }
        public string MainNavigateId { get; private set; }
        /// <summary>The skin (theme) of the interface (config_interfaz.skin).</summary>
        public string Skin { get; private set; }
        public NavigationNodes NavigationNodes { get; private set; } = new NavigationNodes();
        public NavigationNodes MainNavigationNodes { get; private set; } = new NavigationNodes();

        /// <summary>
        /// Reloads everything and replaces both trees. It returns true or throws; it never returns
        /// false.
        /// </summary>
        public bool refreshNodes(UserSecurity userSecurity)
        {
            var dm = new DataManager();
            var values = new BaseCollection { { "@Interfaz", InterfaceName }, { "@RoleId", userSecurity.RoleId } };
            DataTable roots = dm.DataTable("select codigo_nodo, codigo_nodo_principal, skin from config_interfaz where interfaz = @Interfaz", values) ?? throw dm.LastException;
            // Rows come back by orden, so children get linked in that order. Nodes with no role
            // (roleid null) show for every role.
            DataTable rows = dm.DataTable("select codigo_nodo, codigo_nodo_padre, nombre, url, sentencia_sql from config_nodos where roleid is null or roleid = @RoleId order by orden", values) ?? throw dm.LastException;
            var nodes = new Dictionary<string, NavigationNode>();
            foreach (DataRow row in rows.Rows)
            {
                // The indexer overwrites, so if two rows share a codigo_nodo, the later one wins.
                var node = nodes[(string)row["codigo_nodo"]] = new NavigationNode { Id = (string)row["codigo_nodo"], Text = (string)row["nombre"], Url = Util.ObjectToStr(row["url"]) };
                if (!Util.IsBlank(row["sentencia_sql"]))
                {
                    // The sentence's rows become children before any linked child. A query that
                    // returns an Id equal to an existing child's key throws, because Add rejects
                    // duplicate keys.
                    foreach (DataRow item in (dm.DataTable((string)row["sentencia_sql"]) ?? throw dm.LastException).Rows)
                    {
                        string id = Convert.ToString(item["Id"]);
                        node.ChildNodes.Add(id, new NavigationNode { Id = id, Text = Util.ObjectToStr(item["Nombre"]), IsAutoSQL = true });
                    }
                }
            }
            // The second pass runs after every node exists, so a child row may come before its
            // parent in orden. A node whose parent is not among the role's rows belongs to neither
            // tree.
            foreach (DataRow row in rows.Rows)
            {
                if (row["codigo_nodo_padre"] is string parentId && nodes.TryGetValue(parentId, out NavigationNode parent))
                {
                    parent.ChildNodes.Add((string)row["codigo_nodo"], nodes[(string)row["codigo_nodo"]]);
                }
            }
            // With no config_interfaz row, both ids are null and both trees stay empty. A DBNull
            // code here throws, while the skin's `as string` turns DBNull into null.
            NavigateId = roots.Rows.Count == 0 ? null : (string)roots.Rows[0]["codigo_nodo"];
            MainNavigateId = roots.Rows.Count == 0 ? null : (string)roots.Rows[0]["codigo_nodo_principal"];
            Skin = roots.Rows.Count == 0 ? null : roots.Rows[0]["skin"] as string;
            NavigationNodes = Tree(nodes, NavigateId);
            MainNavigationNodes = Tree(nodes, MainNavigateId);
            return true;
        }

        /// <summary>
        /// Returns a collection holding only the root. The whole tree hangs off the root's
        /// ChildNodes.
        /// </summary>
        private static NavigationNodes Tree(Dictionary<string, NavigationNode> nodes, string rootId)
        {
            var tree = new NavigationNodes();
            if (rootId != null && nodes.TryGetValue(rootId, out NavigationNode root))
            {
                tree.Add(rootId, root);
            }
            return tree;
        }

        /// <summary>The node's children, from the kept trees or, without useCache, from reloaded ones; hideAutoSQLNodes leaves out the rows of auto SQL sentences.</summary>
        public NavigationNodes GetNodes(string parentId, UserSecurity userSecurity, bool useCache, bool hideAutoSQLNodes)
        {
            if (!useCache)
            {
                refreshNodes(userSecurity);
            }
            var nodes = new NavigationNodes();
            // Throws LocalizedException if the parent is not in a kept tree. The returned
            // collection is new, but it holds the same node objects.
            foreach (var node in Find(parentId).ChildNodes)
            {
                if (!hideAutoSQLNodes || !node.Value.IsAutoSQL)
                {
                    nodes.Add(node.Key, node.Value);
                }
            }
            return nodes;
        }

        /// <summary>The area's node, with its tree.</summary>
        public NavigationNodes GetAreaNodes(string areaId) => new NavigationNodes { { areaId, Find(areaId) } };

        /// <summary>Deletes the node and the nodes under it.</summary>
        public bool deleteNode(UserSecurity userSecurity, string id)
        {
            // Called for its throw: a node that the user's trees lack is never deleted.
            Find(id);
            var dm = new DataManager();
            if (!dm.ExecuteSql("delete from config_nodos where codigo_nodo = @Id", new BaseCollection { { "@Id", id } }))
            {
                throw dm.LastException;
            }
            return refreshNodes(userSecurity);
        }

        /// <summary>Moves the node under the parent at that order, the siblings from that order one place on.</summary>
        public bool relocateNode(UserSecurity userSecurity, string id, string parentId, int order)
        {
            Find(id);
            Find(parentId);
            var dm = new DataManager();
            // Makes room, then places the node. For example, siblings at orden 1, 2, 3 with order
            // 2 become 1, 3, 4, and the node takes 2. Both statements run as one call.
            if (!dm.ExecuteSql("update config_nodos set orden = orden + 1 where codigo_nodo_padre = @ParentId and orden >= @Orden; update config_nodos set codigo_nodo_padre = @ParentId, orden = @Orden where codigo_nodo = @Id",
                new BaseCollection { { "@Id", id }, { "@ParentId", parentId }, { "@Orden", order } }))
            {
                throw dm.LastException;
            }
            return refreshNodes(userSecurity);
        }

        /// <summary>A node of the trees that the user sees.</summary>
        private NavigationNode Find(string id) => Find(NavigationNodes, id) ?? Find(MainNavigationNodes, id) ?? throw new LocalizedException("Node " + id + " is not found.");

        private static NavigationNode Find(NavigationNodes nodes, string id)
        {
            foreach (var node in nodes)
            {
                // Depth-first: each node's subtree is searched before its next sibling.
                NavigationNode found = node.Key == id ? node.Value : Find(node.Value.ChildNodes, id);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }
    }
}
