using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Exceptions;
using OBRIVIA.Filtering;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Objects;
using OBRIVIA.Stubs.SignalR;
using OBRIVIA.Utilities.Cryptography;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class RecordTests
    {
        [TestMethod]
        public void EncryptedTextReadsBackAndPlainSqlIsNotTakenForIt()
        {
            var encryption = new Encryption();

            string crypted = encryption.Encrypt("select * from sysTestItem where Name = 'pie a'");

            Assert.IsTrue(encryption.IsEncrypted(crypted));
            Assert.AreEqual("select * from sysTestItem where Name = 'pie a'", encryption.DeCrypt(crypted));
            Assert.IsFalse(encryption.IsEncrypted("sysTestItem.ItemId = 5"));
            Assert.IsFalse(encryption.IsEncrypted("select ItemId from sysTestItem where ItemId < 1000000000000000"));
        }

        [TestMethod]
        public void SearchWhereJoinsTheSearchConditionAndEachGivenValueByItsOperator()
        {
            var token = Session.LogIn("admin");
            var filters = new[]
            {
                new filterHelper { PropertyName = "Name", Value = "pie" },
                new filterHelper { PropertyName = "Quantity", Value = "2|4" },
                new filterHelper { PropertyName = "Unknown", Value = "x" }
            };

            string where = Search.GetSearchWhere("testSearch", "sysTestItem.ItemId < 0", filters, "sysTestItem", token.UserSecurity.UserId);

            CollectionAssert.AreEquivalent(new[] { "pie a", "pie c" }, new EntityCollection("sysTestItem", where, token).Select(item => (string)item["Name"]).ToArray());
        }
        [TestMethod]
        public void PageByNameKeepsTheModulesItsQueriesEnableOutsideTabs()
        {
            Session.LogIn("admin");

            var page = UI.Page.GetPageByName("testPage", "", "");

            CollectionAssert.AreEqual(new[] { "testPageGrid", "testPageTabs" }, page.Modules.Keys.ToArray());
            Assert.AreEqual("start();", page.Script);
        }

        [TestMethod]
        public void PageByObjectFindsTheObjectsPageAndRunsItsModuleQueriesOnTheRow()
        {
            Session.LogIn("admin");

            var big = UI.Page.GetPageByObject("view", "sysTestItem", "sysTestItem.ItemId = -4", false);
            var small = UI.Page.GetPageByObject("view", "sysTestItem", "sysTestItem.ItemId = -2", false);

            Assert.AreEqual("testItemView", big.PageName);
            Assert.AreEqual("sysTestItem", big.Descrip);
            CollectionAssert.AreEqual(new[] { "testItemBig", "testItemNotes" }, big.Modules.Keys.ToArray());
            CollectionAssert.AreEqual(new[] { "testItemNotes" }, small.Modules.Keys.ToArray());
            Assert.IsFalse(big.Modules["testItemNotes"].InitHidden);
        }

        [TestMethod]
        public void PageTabModulesAndAPageTheRoleMayNotOpen()
        {
            Session.LogIn("user");

            CollectionAssert.AreEqual(new[] { "testPageTabA" }, UI.Page.GetPageTabModules("", "", "testPageTabs").Keys.ToArray());
            Assert.ThrowsException<LocalizedException>(() => UI.Page.GetPageByName("testItemView", "", ""));
        }

        [TestMethod]
        public void ModuleViewersListEveryoneOnTheRowAndTellThemOfANewcomer()
        {
            var signalR = new InMemorySignalRProvider();
            ServiceProvider.Provider.AddService(typeof(ISignalRProvider), signalR);
            var admin = Session.LogIn("admin").UserSecurity;
            var user = Session.LogIn("user").UserSecurity;

            UI.Page.GetSetModuleViewers(admin.UserId, "testPageGrid", "sysTestItem", "ItemId = -3");
            var viewers = UI.Page.GetSetModuleViewers(user.UserId, "testPageGrid", "sysTestItem", "ItemId = -3");

            CollectionAssert.AreEquivalent(new[] { "admin", "user" }, viewers.Keys.ToArray());
            Assert.AreEqual(eEventType.Notify, signalR.Events("admin").Last().EventType);
        }
    }
}
