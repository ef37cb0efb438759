/*
 * Checks Navigation and Notify against the node and notice rows of the test data, logged in as
 * admin or as user. Node reads return dictionaries keyed by node code, and the tests compare key
 * order as well as content. The deleting, moving and marking tests read config_nodos and
 * config_noticias_usuarios directly through Value. Logging in as user shows what role limits hide
 * or refuse.
 */
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.UI;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class NavigationTests
    {
        /// <summary>
        /// Reads one scalar through the default DataManager. The delete test relies on it returning
        /// null when no row matches.
        /// </summary>
        private static object Value(string sql) => new DataManager().GetValue(sql);

        [TestMethod]
        public void GetMainNodesGivesTheMainBarsNodes()
        {
            Session.LogIn("admin");

            CollectionAssert.AreEqual(new[] { "home", "folder" }, Navigation.GetMainNodes().Keys.ToArray());
        }

        [TestMethod]
        public void GetNavNodesGivesTheDesktopsNodes()
        {
            Session.LogIn("admin");

            CollectionAssert.AreEqual(new[] { "Sales", "Admin" }, Navigation.GetNavNodes().Values.Select(node => node.Text).ToArray());
        }

        [TestMethod]
        public void GetNodesByIdGivesTheChildrenOfTheMainBarById()
        {
            Session.LogIn("admin");

            // Asking for the children of "msb" gives the same keys as GetMainNodes.
            CollectionAssert.AreEqual(new[] { "home", "folder" }, Navigation.GetNodesById("msb", true).Keys.ToArray());
        }

        [TestMethod]
        public void GetAreaNodeGivesTheAreaWithItsNodes()
        {
            Session.LogIn("admin");

            // The result is keyed by area code, so the area itself is taken by its key.
            var area = Navigation.GetAreaNode("sales")["sales"];

            Assert.AreEqual("Sales", area.Text);
            CollectionAssert.AreEqual(new[] { "items", "rename" }, area.ChildNodes.Keys.ToArray());
        }

        [TestMethod]
        public void GetProcessesNodesGivesTheAreasProcessesFromSourceToTarget()
        {
            Session.LogIn("admin");

            // Only the processes from sysTestItem to sysTestItem are requested, and the single row
            // found names sysTestRename.
            var processes = Navigation.GetProcessesNodes("sales", "sysTestItem", "sysTestItem");

            Assert.AreEqual("sysTestRename", processes.Single()["Proceso"]);
        }

        [TestMethod]
        public void DeleteNodeDeletesTheNode()
        {
            Session.LogIn("admin");

            // DeleteNode takes the nav_-prefixed id, and the node with code "drop" disappears from
            // config_nodos.
            Assert.IsTrue(Navigation.DeleteNode("nav_drop"));

            Assert.IsNull(Value("select nombre from config_nodos where codigo_nodo = 'drop'"));
        }

        [TestMethod]
        public void RelocateNodeMovesTheNodeBeforeItsNewSiblings()
        {
            Session.LogIn("admin");

            // Moving "move" under "target" at order 1 pushes the sibling "stay" to 2. Value
            // concatenates parent and order in SQL to check both at once.
            Assert.IsTrue(Navigation.RelocateNode("move", "target", "1"));

            Assert.AreEqual("target 1", Value("select codigo_nodo_padre || ' ' || orden from config_nodos where codigo_nodo = 'move'"));
            Assert.AreEqual(2, Value("select orden from config_nodos where codigo_nodo = 'stay'"));
        }

        [TestMethod]
        public void RefreshNodesReloadsTheKeptNodes()
        {
            Session.LogIn("admin");
            // The row is inserted directly, not through Navigation. The check right after it
            // expects Navigation to keep answering from the nodes it already holds until
            // RefreshNodes reloads them.
            new DataManager().ExecuteSql("insert into config_nodos (codigo_nodo, codigo_nodo_padre, nombre) values ('fresh', 'home', 'Fresh')");

            Assert.IsFalse(Navigation.GetNodesById("home", true).ContainsKey("fresh"));
            Assert.IsTrue(Navigation.RefreshNodes());

            Assert.AreEqual("Fresh", Navigation.GetNodesById("home", true)["fresh"].Text);
        }

        [TestMethod]
        public void AutoSQLNodesAreTheSentencesRowsAndCanBeHidden()
        {
            Session.LogIn("admin");

            // With false, the AutoSQL node "items" lists its sentence rows keyed by Name; with
            // true those rows are hidden and none come back.
            CollectionAssert.AreEqual(new[] { "pie a", "pie b", "pie c" }, Navigation.GetNodesById("items", false).Keys.ToArray());
            Assert.AreEqual(0, Navigation.GetNodesById("items", true).Count);
        }

        [TestMethod]
        public void AUserSeesOnlyTheNodesOfHisRole()
        {
            Session.LogIn("user");

            CollectionAssert.AreEqual(new[] { "sales" }, Navigation.GetNavNodes().Keys.ToArray());
            // For a node outside the role, GetNodesById throws rather than returning an empty
            // result.
            Assert.ThrowsException<LocalizedException>(() => Navigation.GetNodesById("admin", true));
        }

        [TestMethod]
        public void OnlyADesignerDeletesNodes()
        {
            Session.LogIn("user");

            // user is refused, and the node named Home is still in the table afterwards.
            Assert.ThrowsException<LocalizedException>(() => Navigation.DeleteNode("nav_home"));
            Assert.AreEqual("Home", Value("select nombre from config_nodos where codigo_nodo = 'home'"));
        }

        [TestMethod]
        public void GetNoticeGivesTheUsersNotice()
        {
            Session.LogIn("admin");

            var notice = Notify.GetNotice("-1");

            Assert.AreEqual("Welcome", notice.Text);
            Assert.AreEqual("Hello", notice.Description);
        }

        [TestMethod]
        public void GetNoticeFailsForANoticeNotAddressedToTheUser()
        {
            Session.LogIn("user");

            // Notice -2 is not addressed to user, so reading it throws.
            Assert.ThrowsException<LocalizedException>(() => Notify.GetNotice("-2"));
        }

        [TestMethod]
        public void GetBadgeValueCountsTheUnreadNoticesOfTheUsersReference()
        {
            Session.LogIn("user");

            // user has two unread notices counted for the badge.
            Assert.AreEqual(2, Notify.GetBadgeValue());
        }

        [TestMethod]
        public void SetNoticeIsReadMarksTheUsersNoticeRead()
        {
            var token = Session.LogIn("user");

            Assert.IsTrue(Notify.SetNoticeIsRead("-3"));

            // After -3 is marked read, -1 and -4 stay unread. string_agg sorts ids in descending
            // order, and -1 is greater than -4, which gives "-1 -4".
            Assert.AreEqual("-1 -4", Value("select string_agg(id_noticia::text, ' ' order by id_noticia desc) from config_noticias_usuarios where not leido and codigo_usuario = " + token.UserSecurity.UserId));
        }

        [TestMethod]
        public void SetNoticeIsReadWithoutANoticeMarksAllTheUsersNoticesRead()
        {
            var token = Session.LogIn("admin");

            // A null notice id marks every notice of admin read, leaving the count at 0.
            Assert.IsTrue(Notify.SetNoticeIsRead(null));

            Assert.AreEqual(0, Value("select count(*) from config_noticias_usuarios where not leido and codigo_usuario = " + token.UserSecurity.UserId));
        }
    }
}
