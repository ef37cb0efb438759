using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Exceptions;
using OBRIVIA.Filtering;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.UI;
using OBRIVIA.Utilities.General;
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
        [TestMethod]
        public void ListGivesAPageOfItsTemplatesRowsOrderedAndKeyed()
        {
            Session.LogIn("admin");
            var order = new List<PropertyOrder> { new PropertyOrder { PropertyName = "Quantity", Asc = false } };

            var first = List.GetList("sysTestItems", "", "testList", "", 0, order, null, "", null, null, "", "", 2);
            var second = List.GetList("sysTestItems", "", "testList", "", 1, order, null, "", null, null, "", "", 2);

            Assert.AreEqual("testItemsGrid", first.Template.Id);
            CollectionAssert.AreEqual(new[] { "pie c", "pie b" }, first.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            CollectionAssert.AreEqual(new[] { "pie a" }, second.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            Assert.AreEqual("sysTestItem", first.Template.TableData[0]["FLxObjectCollection"]);
            Assert.AreEqual("(sysTestItem.ItemId=-4)", new Encryption().DeCrypt((string)first.Template.TableData[0]["FLxGridRowFilter"]).Replace("[", "").Replace("]", ""));
            Assert.AreEqual("Rename pie c", first.RowButtons["rename"].Text.Replace("{Name}", "pie c"));
            Assert.IsTrue(first.TemplateToolbarCollection.Contains("testBar"));
        }

        [TestMethod]
        public void ListFiltersBySearchValuesAndPresets()
        {
            Session.LogIn("admin");
            var filters = new[] { new filterHelper { PropertyName = "Name", Value = "pie" }, new filterHelper { PropertyName = "Quantity", Value = "2|4" } };

            var searched = List.GetList("sysTestItems", "", "testList", "", 0, null, null, "", "testSearch", filters, "", "", 10);
            var preset = List.GetList("sysTestItems", "", "testList", "", 0, null, null, "", null, null, "", "", 10, "big", null, new[] { new KeyValuePairs("Least", 3) });

            CollectionAssert.AreEquivalent(new[] { "pie a", "pie c" }, searched.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            CollectionAssert.AreEquivalent(new[] { "pie b", "pie c" }, preset.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            Assert.AreEqual("Big ones", ((PresetSetting)preset.Presets["big"]).Title);
        }

        [TestMethod]
        public void SqlListPagesAndCountsItsEncryptedSentence()
        {
            Session.LogIn("admin");
            var order = new List<PropertyOrder> { new PropertyOrder { PropertyName = "Quantity", Asc = true } };

            var list = List.GetList("", "", "testListSql", "", 0, order, null, "", null, null, "", "", 2);

            CollectionAssert.AreEqual(new[] { "pie a", "pie b" }, list.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            CollectionAssert.AreEqual(new[] { "pie c" }, List.GetPageList("", list.Template.TableSQL, 1, 2, false, null, "testListSql", "").Select(row => (string)row["Name"]).ToArray());
            Assert.AreEqual(3, List.GetCount("", list.Template.TableSQL, null, "testListSql", ""));
            Assert.AreEqual(0, List.GetCount("", "not encrypted", null, "testListSql", ""));
        }

        [TestMethod]
        public void ListFiltersAndSavedSearchesOfTheUser()
        {
            Session.LogIn("admin");

            var filters = List.LoadFilters("sysTestItems");
            var saved = List.LoadUserSavedSearches("sysTestItems");

            CollectionAssert.AreEqual(new[] { "Name", "Quantity" }, filters["testSearch"].Properties.Keys.ToArray());
            Assert.AreEqual("How many", filters["testSearch"].Properties["Quantity"].Config.Label);
            CollectionAssert.AreEquivalent(new[] { "My pies", "Everyone's" }, saved.Values.Select(search => search.Name).ToArray());
            Assert.ThrowsException<LocalizedException>(() => List.GetList("sysTestItems", "", "noSuchModule", "", 0, null, null, "", null, null, "", ""));
        }
    }
}
