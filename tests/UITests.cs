/*
 * Tests per-user storage, menu editing and the built-in test runner, each after logging in through
 * Session.LogIn. Storage is tied to the token that LogIn returns, menu changes are refused to a
 * user who is no designer, and the runner lists and runs tests by class and method name.
 */
using System;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Exceptions;
using OBRIVIA.UI;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class UITests
    {
        [TestMethod]
        public void StorageSavesAndLoadsTheUsersValues()
        {
            var confToken = Session.LogIn("admin");

            // Saving a key that is already stored replaces its value and leaves the other keys
            // alone: "theme" ends as "light" while "rows" keeps "25".
            Assert.IsTrue(Storage.Save(new[] { new KeyValuePairs("theme", "dark"), new KeyValuePairs("rows", "25") }, confToken));
            Assert.IsTrue(Storage.Save(new[] { new KeyValuePairs("theme", "light") }, confToken));

            var stored = Storage.Load(confToken).ToDictionary(row => (string)row["Key"], row => (string)row["Value"]);
            Assert.AreEqual("light", stored["theme"]);
            Assert.AreEqual("25", stored["rows"]);
            // Logging in as "user" yields another token, and its storage is empty, so the values
            // are kept per user.
            Assert.AreEqual(0, Storage.Load(Session.LogIn("user")).Count, "each user has a storage of his own");
        }

        [TestMethod]
        public void MenusAreAddedRelocatedAndDeleted()
        {
            Session.LogIn("admin");
            // A fresh application name on each run keeps menus left by earlier runs out of the
            // counts below.
            string app = "App" + Guid.NewGuid().ToString("N");

            Assert.IsTrue(MenuManager.AddMenu(app));
            Assert.IsTrue(MenuManager.AddMenu(app));
            var menus = MenuManager.GetMenus(app);
            Assert.AreEqual(2, menus.Count);
            // The first returned menu is taken as parent and the second as child. Only their ids
            // are used, so the moves and deletes below hold whichever order GetMenus returns.
            string parent = menus[0]["Codigo_Menu"].ToString(), child = menus[1]["Codigo_Menu"].ToString();

            // The child is moved under parent, and the move is checked through its
            // Codigo_Menu_Padre column.
            Assert.IsTrue(MenuManager.RelocateMenu(child, "0", parent));
            var moved = MenuManager.GetMenus(app).Single(menu => menu["Codigo_Menu"].ToString() == child);
            Assert.AreEqual(parent, moved["Codigo_Menu_Padre"].ToString());

            // Deleting the parent also removes the child now under it, so the application is left
            // with no menus.
            Assert.IsTrue(MenuManager.DeleteMenu(parent));
            Assert.AreEqual(0, MenuManager.GetMenus(app).Count, "a menu goes with its children");
        }

        [TestMethod]
        public void AUserWhoIsNoDesignerIsRefusedAMenuChange()
        {
            Session.LogIn("user");
            string app = "App" + Guid.NewGuid().ToString("N");

            // Both the add and the delete are refused with a LocalizedException, and no menu is
            // created for the fresh application.
            Assert.ThrowsException<LocalizedException>(() => MenuManager.AddMenu(app));
            Assert.ThrowsException<LocalizedException>(() => MenuManager.DeleteMenu("1"));
            Assert.AreEqual(0, MenuManager.GetMenus(app).Count);
        }

        [TestMethod]
        public void TheTestRunnerListsAndRunsTheTestsOfItsAssemblies()
        {
            Session.LogIn("admin");

            // The listing must contain CoreTests.ATokenForAnUnknownUserFails, matched by full
            // class name and method name. ExecuteTest then runs that test, and LastError serves as
            // the failure text.
            var tests = Test.GetTests();
            Assert.IsTrue(tests.Exists(test => test.TestClass == typeof(CoreTests).FullName && test.TestName == nameof(CoreTests.ATokenForAnUnknownUserFails)));

            var result = Test.ExecuteTest(nameof(CoreTests.ATokenForAnUnknownUserFails), typeof(CoreTests).FullName, "core");
            Assert.IsTrue(result.Result, result.LastError);
        }
    }
}
