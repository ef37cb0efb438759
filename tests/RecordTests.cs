/*
 * Exercises the record-level APIs above EntityObject: Encryption, Search, UI.Page, List, Entity,
 * WA_Entity and the global search settings. Most tests log in with Session.LogIn and then call
 * static methods that take no token, so that login decides which rights the calls run with. The
 * seeded sysTestItem rows are pie a, pie b and pie c, with ItemId -2, -3 and -4 and Quantity 2, 3
 * and 4. The ids, orders and filters asserted below follow from these values. The search id used
 * throughout names a search over Name and Quantity.
 */
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Newtonsoft.Json.Linq;
using OBRIVIA.Exceptions;
using OBRIVIA.Filtering;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.UI;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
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

            // The text holds spaces and quotes, which must survive the round trip.
            string crypted = encryption.Encrypt("select * from sysTestItem where Name = 'pie a'");

            Assert.IsTrue(encryption.IsEncrypted(crypted));
            Assert.AreEqual("select * from sysTestItem where Name = 'pie a'", encryption.DeCrypt(crypted));
            // Neither a plain condition nor a query holding a long number is taken for encrypted
            // text.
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

            // With "2|4" keeping quantity 2 or 4, pie a and pie c remain. The unknown property
            // adds nothing, and "ItemId < 0" limits the rows to the seeded ones.
            string where = Search.GetSearchWhere("7e570000-0000-4000-8000-000000000001", "sysTestItem.ItemId < 0", filters, "sysTestItem", token.UserSecurity.UserId);

            CollectionAssert.AreEquivalent(new[] { "pie a", "pie c" }, new EntityCollection("sysTestItem", where, token).Select(item => (string)item["Name"]).ToArray());
        }
        [TestMethod]
        public void PageByNameKeepsTheModulesItsQueriesEnableOutsideTabs()
        {
            Session.LogIn("admin");

            var page = UI.Page.GetPageByName("testPage", "", "");

            // The keys come in order: the grid module, then the tabs module.
            CollectionAssert.AreEqual(new[] { "testPageGrid", "testPageTabs" }, page.Modules.Keys.ToArray());
            Assert.AreEqual("start();", page.Script);
        }

        [TestMethod]
        public void PageByObjectFindsTheObjectsPageAndRunsItsModuleQueriesOnTheRow()
        {
            Session.LogIn("admin");

            // ItemId -4 is pie c with quantity 4, and only its row enables testItemBig; pie a at
            // -2 gets the notes module alone.
            var big = UI.Page.GetPageByObject("view", "sysTestItem", "sysTestItem.ItemId = -4", false);
            var small = UI.Page.GetPageByObject("view", "sysTestItem", "sysTestItem.ItemId = -2", false);

            Assert.AreEqual("testItemView", big.PageName);
            Assert.AreEqual("sysTestItem", big.Descrip);
            CollectionAssert.AreEqual(new[] { "testItemBig", "testItemNotes" }, big.Modules.Keys.ToArray());
            CollectionAssert.AreEqual(new[] { "testItemNotes" }, small.Modules.Keys.ToArray());
            // On the big row, the notes module is not hidden at start.
            Assert.IsFalse(big.Modules["testItemNotes"].InitHidden);
        }

        [TestMethod]
        public void PageTabModulesAndAPageTheRoleMayNotOpen()
        {
            Session.LogIn("user");

            // The "user" role sees only the first tab module, and opening testItemView throws for
            // it.
            CollectionAssert.AreEqual(new[] { "testPageTabA" }, UI.Page.GetPageTabModules("", "", "testPageTabs").Keys.ToArray());
            Assert.ThrowsException<LocalizedException>(() => UI.Page.GetPageByName("testItemView", "", ""));
        }

        [TestMethod]
        public void EditPageOfANewRecordNeedsTheInsertRightAlone()
        {
            Session.LogIn("user");

            // No row has ItemId -99, so the edit page is for a new record, which the "user" role
            // may open with its insert right.
            var page = UI.Page.GetPageByObject("edit", "sysTestItem", "sysTestItem.ItemId = -99", false);

            Assert.AreEqual("testItemEdit", page.PageName);
        }

        [TestMethod]
        public void ModuleViewersListEveryoneOnTheRowAndTellThemOfANewcomer()
        {
            var signalR = new InMemorySignalRProvider();
            // Events go to the in-memory provider, so the test can read what each user was sent.
            ServiceProvider.Provider.AddService(typeof(ISignalRProvider), signalR);
            var admin = Session.LogIn("admin").UserSecurity;
            var user = Session.LogIn("user").UserSecurity;

            UI.Page.GetSetModuleViewers(admin.UserId, "testPageGrid", "sysTestItem", "ItemId = -3");
            // The user joins after admin, so the list holds both, and admin's latest event is a
            // notification.
            var viewers = UI.Page.GetSetModuleViewers(user.UserId, "testPageGrid", "sysTestItem", "ItemId = -3");

            CollectionAssert.AreEquivalent(new[] { "admin", "user" }, viewers.Keys.ToArray());
            Assert.AreEqual(eEventType.Notify, signalR.Events("admin").Last().EventType);
        }
        [TestMethod]
        public void ListGivesAPageOfItsTemplatesRowsOrderedAndKeyed()
        {
            Session.LogIn("admin");
            var order = new List<PropertyOrder> { new PropertyOrder { PropertyName = "Quantity", Asc = false } };

            // With page size 2 and Quantity descending, page 0 holds pie c and pie b and page 1
            // holds pie a.
            var first = List.GetList("sysTestItems", "", "testList", "", 0, order, null, "", null, null, "", "", 2);
            var second = List.GetList("sysTestItems", "", "testList", "", 1, order, null, "", null, null, "", "", 2);

            Assert.AreEqual("testItemsGrid", first.Template.Id);
            Assert.AreEqual("All pies", first.Title);
            CollectionAssert.AreEqual(new[] { "pie c", "pie b" }, first.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            CollectionAssert.AreEqual(new[] { "pie a" }, second.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            // Each row carries its object name and its encrypted row filter. Decrypted and
            // stripped of brackets, pie c's filter is its ItemId -4.
            Assert.AreEqual("sysTestItem", first.Template.TableData[0]["FLxObjectCollection"]);
            Assert.AreEqual("(sysTestItem.ItemId=-4)", new Encryption().DeCrypt((string)first.Template.TableData[0]["FLxGridRowFilter"]).Replace("[", "").Replace("]", ""));
            // The button text keeps a {Name} placeholder, which the test fills in before
            // comparing.
            Assert.AreEqual("Rename pie c", first.RowButtons["rename"].Text.Replace("{Name}", "pie c"));
            Assert.IsTrue(first.TemplateToolbarCollection.Contains("testBar"));
        }

        [TestMethod]
        public void ListFiltersBySearchValuesAndPresets()
        {
            Session.LogIn("admin");
            var filters = new[] { new filterHelper { PropertyName = "Name", Value = "pie" }, new filterHelper { PropertyName = "Quantity", Value = "2|4" } };

            var searched = List.GetList("sysTestItems", "", "testList", "", 0, null, null, "", "7e570000-0000-4000-8000-000000000001", filters, "", "", 10);
            // Preset "big" with Least 3 keeps quantities of at least 3, which are pie b and pie c.
            var preset = List.GetList("sysTestItems", "", "testList", "", 0, null, null, "", null, null, "", "", 10, "big", null, new[] { new KeyValuePairs("Least", 3) });
            // The extra where is joined to the preset condition with "and", each part in brackets.
            var both = List.GetList("sysTestItems", "", "testList", "", 0, null, "Quantity < 4", "", null, null, "", "", 10, "big", null, new[] { new KeyValuePairs("Least", 3) });

            CollectionAssert.AreEquivalent(new[] { "pie a", "pie c" }, searched.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            CollectionAssert.AreEquivalent(new[] { "pie b", "pie c" }, preset.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            Assert.AreEqual("Big ones", ((PresetSetting)preset.Presets["big"]).Title);
            Assert.AreEqual("(Quantity >= 3) and (Quantity < 4)", both.ObjectWhere);
        }

        [TestMethod]
        public void SqlListPagesAndCountsItsEncryptedSentence()
        {
            Session.LogIn("admin");
            var order = new List<PropertyOrder> { new PropertyOrder { PropertyName = "Quantity", Asc = true } };

            // With no object name the module lists its own SQL, and ascending Quantity in pages of
            // 2 puts pie a and pie b first.
            var list = List.GetList("", "", "testListSql", "", 0, order, null, "", null, null, "", "", 2);

            CollectionAssert.AreEqual(new[] { "pie a", "pie b" }, list.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            // The second page of the same encrypted SQL holds only pie c.
            CollectionAssert.AreEqual(new[] { "pie c" }, List.GetPageList("", list.Template.TableSQL, 1, 2, false, null, "testListSql", "").Select(row => (string)row["Name"]).ToArray());
            Assert.AreEqual(3, List.GetCount("", list.Template.TableSQL, null, "testListSql", ""));
            // A sentence that is not encrypted gives a count of 0.
            Assert.AreEqual(0, List.GetCount("", "not encrypted", null, "testListSql", ""));
        }

        [TestMethod]
        public void ListFiltersAndSavedSearchesOfTheUser()
        {
            Session.LogIn("admin");

            var filters = List.LoadFilters("sysTestItems");
            var saved = List.LoadUserSavedSearches("sysTestItems");

            // The search's properties come in the order Name then Quantity, and Quantity carries
            // its configured label.
            CollectionAssert.AreEqual(new[] { "Name", "Quantity" }, filters["7e570000-0000-4000-8000-000000000001"].Properties.Keys.ToArray());
            Assert.AreEqual("How many", filters["7e570000-0000-4000-8000-000000000001"].Properties["Quantity"].Config.Label);
            // Admin's list has "My pies" and "Everyone's" but not "Not mine", which shows up in
            // the user's list in the saved-search test.
            CollectionAssert.AreEquivalent(new[] { "My pies", "Everyone's" }, saved.Values.Select(search => search.Name).ToArray());
            // An unknown module name throws LocalizedException.
            Assert.ThrowsException<LocalizedException>(() => List.GetList("sysTestItems", "", "noSuchModule", "", 0, null, null, "", null, null, "", ""));
        }
        [TestMethod]
        public void EntityInsertsReadsUpdatesAndDeletesARecord()
        {
            Session.LogIn("admin");

            // Values go as strings, and the returned ObjectWhere addresses the new row for the
            // calls that follow.
            var inserted = Entity.InsertEntity("sysTestItem", new[] { new KeyValuePairs("Name", "tart"), new KeyValuePairs("Quantity", "7") });
            var updated = Entity.UpdateEntity("sysTestItem", inserted.ObjectWhere, new[] { new KeyValuePairs("Quantity", "8") });
            // ReadEntity takes its where encrypted, so the test encrypts it first.
            var read = Entity.ReadEntity("sysTestItem", new Encryption().Encrypt(updated.ObjectWhere));
            string confirm = Entity.GetDeleteConfirm("sysTestItem", inserted.ObjectWhere);
            Entity.Delete("sysTestItem", inserted.ObjectWhere);

            Assert.AreEqual("tart", read.Properties["Name"].Value);
            Assert.AreEqual(8, read.Properties["Quantity"].Value);
            // The confirmation text names the record by its Name.
            Assert.AreEqual("Delete tart?", confirm);
            // A fresh EntityObject on the deleted row's where comes back new.
            Assert.IsTrue(new EntityObject("sysTestItem", inserted.ObjectWhere, Session.LogIn("admin")).IsNew);
        }

        [TestMethod]
        public void EntityDeletesACollectionAfterItsConfirmationAndRefusesAnUnsafeCondition()
        {
            Session.LogIn("admin");
            Entity.InsertEntity("sysTestItem", new[] { new KeyValuePairs("Name", "crumb") });
            Entity.InsertEntity("sysTestItem", new[] { new KeyValuePairs("Name", "crumb") });

            // For the collection object sysTestItems, a condition covering both crumb rows puts
            // their count in the confirmation.
            string confirm = Entity.GetDeleteConfirm("sysTestItems", "sysTestItem.Name = 'crumb'");
            Entity.Delete("sysTestItems", "sysTestItem.Name = 'crumb'");

            Assert.AreEqual("Delete 2 items?", confirm);
            Assert.AreEqual(0, Entity.GetViewCount("sysTestItems", "", null, "sysTestItem.Name = 'crumb'"));
            // A where with a second statement after ";" throws instead of being read.
            Assert.ThrowsException<LocalizedException>(() => Entity.ReadEntity("sysTestItem", "ItemId = 1; drop table sysTestItem"));
        }

        [TestMethod]
        public void EntityListsTheObjectsButtonsMenuReportsAndRelatedObjects()
        {
            Session.LogIn("admin");

            // The flag "" returns all four groups, while "b" is used to read the button group. The
            // values passed come back as JSON in the button's Description.
            var all = Entity.GetProcesses("sysTestItem", "sysTestItem.ItemId = -2", "", new[] { new KeyValuePairs("Least", 3) });
            var buttons = Entity.GetProcesses("sysTestItem", "sysTestItem.ItemId = -2", "b", new[] { new KeyValuePairs("Least", 3) });

            // The groups come in order: buttons, menu, reports and related objects.
            CollectionAssert.AreEqual(new[] { "EntityButtonProcess", "EntityMenuProcess", "EntityReportProcess", "EntityRelatedObjects" }, all.Keys.ToArray());
            Assert.AreEqual("Count pie a", buttons["EntityButtonProcess"].ChildNodes["sysTestCount"].Text);
            Assert.AreEqual("{\"Least\": \"3\"}", buttons["EntityButtonProcess"].ChildNodes["sysTestCount"].Description);
            CollectionAssert.AreEqual(new[] { "sysTestRename" }, all["EntityMenuProcess"].ChildNodes.Keys.ToArray());
        }

        [TestMethod]
        public void EntityViewsPagesCountsAndColumns()
        {
            Session.LogIn("admin");

            // Over ItemId < -1 with Quantity descending, page 0 of size 2 holds pie c and pie b,
            // so page "1" holds pie a. The count of the same rows is 3.
            var page = Entity.GetView("sysTestItems", "", "", "1", "2", "sysTestItem.ItemId < -1", "Quantity desc");
            int count = Entity.GetViewCount("sysTestItems", "", null, "sysTestItem.ItemId < -1");
            var columns = Entity.GetViewColumnsNames("sysTestItems", "");
            // A card view of the sysTestTask rows of project -2, ordered by TaskId.
            var cards = Entity.GetView("sysTestTask", "", "taskCards", "0", "10", "ProjectId = -2", "TaskId");

            CollectionAssert.AreEqual(new[] { "pie a" }, page.Select(row => (string)row["Name"]).ToArray());
            Assert.AreEqual(3, count);
            CollectionAssert.AreEqual(new[] { "POLISH", "SHIP" }, cards.Select(row => (string)row["caption"]).ToArray(), "a new row's view");
            CollectionAssert.AreEqual(new[] { "itemid", "name", "quantity" }, columns.Select(column => ((string)column.Values.First()).ToLower()).ToArray());
        }

        [TestMethod]
        public void EntityTemplatesByTypeAndByIdAndTheObjectsConfig()
        {
            Session.LogIn("admin");

            // By type, the grid template comes back with all three pies in Quantity order. By id,
            // with page size 1 and descending order, only pie c comes back.
            var byType = Entity.GetTemplateByType("sysTestItems", "", "IsErpGrid", "0", "10", "", "Quantity");
            var byId = Entity.GetTemplateById("sysTestItems", "", "testItemsGrid", "0", "1", "", "Quantity desc");
            var config = Entity.getConfig("sysTestItems");

            Assert.AreEqual("testItemsGrid", byType.Template.Id);
            CollectionAssert.AreEqual(new[] { "pie a", "pie b", "pie c" }, byType.TemplateData.Select(row => (string)row["Name"]).ToArray());
            CollectionAssert.AreEqual(new[] { "pie c" }, byId.TemplateData.Select(row => (string)row["Name"]).ToArray());
            Assert.AreEqual("sysTestItem", config.ObjectName);
            CollectionAssert.AreEqual(new[] { "ItemId" }, config.KeyFields);
            // An empty template id throws.
            Assert.ThrowsException<LocalizedException>(() => Entity.GetTemplateById("sysTestItems", "", "", "0", "1", "", ""));
        }

        [TestMethod]
        public void UserSavesAndDeletesASavedSearch()
        {
            var user = Session.LogIn("user").UserSecurity;

            // The user saves a search of its own, and the list then holds it together with the two
            // seeded searches the user sees.
            var saved = Entity.InsertEntity("flxGridSearch", new[] { new KeyValuePairs("SearchId", "7e570000-0000-4000-8000-000000000001"), new KeyValuePairs("ObjectName", "sysTestItems"),
                new KeyValuePairs("UserId", user.UserId), new KeyValuePairs("GridSearchName", "Small ones"), new KeyValuePairs("GridSearchValues", "[{\"PropertyName\": \"Quantity\", \"Value\": \"2\"}]") });
            var names = List.LoadUserSavedSearches("sysTestItems").Values.Select(search => search.Name).ToArray();
            Entity.Delete("flxGridSearch", saved.ObjectWhere);

            CollectionAssert.AreEquivalent(new[] { "Small ones", "Not mine", "Everyone's" }, names);
            // After the delete, only the two seeded searches remain.
            CollectionAssert.AreEquivalent(new[] { "Not mine", "Everyone's" }, List.LoadUserSavedSearches("sysTestItems").Values.Select(search => search.Name).ToArray());
        }
        [TestMethod]
        public void RestCallsGiveTheSchemaAndInsertReadUpdateRunAndDeleteARow()
        {
            // Registers the same ICurrent that the offline tests use before the REST calls run.
            ServiceProvider.Provider.AddService(typeof(ICurrent), new AddonMarketTests.CrmCurrent());
            Session.LogIn("admin");

            var schema = WA_Entity.GetEntitySchema("sysTestPies");
            // Inserts through sysTestPie with quantity 5, and the new ItemId becomes the id for
            // every later call.
            var inserted = WA_Entity.InsertEntity("sysTestPie", JObject.Parse("{\"Name\": \"flan\", \"Quantity\": 5}"));
            string id = inserted.Properties["ItemId"].Value.ToString();
            var updated = WA_Entity.UpdateEntity("sysTestPie", JObject.Parse("{\"Quantity\": 6}"), id);
            // sysTestPieDouble with Factor 2 turns the updated 6 into the 12 read back below.
            var run = WA_Entity.ExecProcess("sysTestPieDouble", JObject.Parse("{\"Factor\": 2}"), "sysTestPie", id);
            var read = WA_Entity.GetEntity("sysTestPie", id);
            WA_Entity.DeleteEntity("sysTestPie", id);

            CollectionAssert.AreEqual(new[] { "ItemId", "Name", "Quantity" }, schema.Properties.Keys.ToArray());
            Assert.AreEqual("Pie", schema.Properties["Name"].Label);
            Assert.AreEqual(6, updated.Properties["Quantity"].Value);
            Assert.IsTrue(run.Success, run.LastException?.Message);
            Assert.AreEqual(12, read.Properties["Quantity"].Value);
            Assert.AreEqual("How many", read.Properties["Quantity"].Label);
            // The row is gone from sysTestItem, the table that sysTestPie rows are stored in.
            Assert.IsTrue(new EntityObject("sysTestItem", "ItemId = " + id, Session.LogIn("admin")).IsNew);
        }

        [TestMethod]
        public void RestInsertRefusesARowWithoutItsRequiredFieldsAndAnObjectItMayNotInsert()
        {
            ServiceProvider.Provider.AddService(typeof(ICurrent), new AddonMarketTests.CrmCurrent());
            Session.LogIn("admin");

            // Without Name, the insert throws MissingFieldException with a message that names the
            // field. Inserting sysTestItem through this call throws UnauthorizedAccessException.
            var missing = Assert.ThrowsException<System.MissingFieldException>(() => WA_Entity.InsertEntity("sysTestPie", JObject.Parse("{\"Quantity\": 5}")));
            Assert.ThrowsException<System.UnauthorizedAccessException>(() => WA_Entity.InsertEntity("sysTestItem", JObject.Parse("{\"Name\": \"x\"}")));

            StringAssert.Contains(missing.Message, "Name");
        }
        [TestMethod]
        public void SearchGridAndRecordNavigationGiveTheFilteredRowsAndTheirIds()
        {
            Session.LogIn("admin");
            var order = new List<PropertyOrder> { new PropertyOrder { PropertyName = "Name", Asc = false } };

            // Quantity "2|3" within ItemId < -1 leaves pie a and pie b, listed by Name descending.
            var search = List.GetSearch("sysTestItems", "", "testList", "", 0, order, "sysTestItem.ItemId < -1", "", "7e570000-0000-4000-8000-000000000001", new[] { new filterHelper { PropertyName = "Quantity", Value = "2|3" } });
            // Of the rows below -1, those with Quantity above 2 are pie b and pie c, so the ids
            // are -3 and -4.
            var ids = List.GetBagPage("sysTestItem", "sysTestItem.ItemId < -1", "sysTestItem.Quantity > 2");

            Assert.AreEqual("IsErpSearch", search.Template.TemplateType);
            CollectionAssert.AreEqual(new[] { "pie b", "pie a" }, search.Template.TableData.Select(row => (string)row["Name"]).ToArray());
            CollectionAssert.AreEquivalent(new object[] { -3, -4 }, ids);
        }
        [TestMethod]
        public void PageDesignerSavesALayoutAndPagesGiveHelpAndExternalApis()
        {
            Session.LogIn("admin");

            // Saves page testDesigned with layout "L2" and one module at position "P1", and the
            // call returns the page name.
            string saved = UI.Page.SavePageConfig("testDesigned", "L2", "#name#", new[] { new UI.Page.ConfigModuleHelper { ModuleName = "testDesignA", LayoutPositionId = "P1", Order = 1 } });
            var page = UI.Page.GetModuleManagerModules("testDesigned");
            var help = UI.Page.GetHelpById("testHelp", "en");
            var api = UI.Page.GetExternalAuth("testApi");

            Assert.AreEqual("testDesigned", saved);
            Assert.AreEqual("L2", page.LayoutName);
            CollectionAssert.AreEqual(new[] { "testDesignA" }, page.Modules.Keys.ToArray());
            Assert.IsFalse(page.Modules["testDesignA"].ShowWhenNew);
            Assert.AreEqual("Help", help.Title);
            Assert.AreEqual("http://127.0.0.1:18099/api", api.Url);
            Assert.AreEqual("token-1", api.AccessToken);
        }
        [TestMethod]
        public void GlobalSearchCountsEachCheckedObjectInTheUsersOrder()
        {
            var user = Session.LogIn("user").UserSecurity;

            // The user orders testFindUsers first and testFindPies second.
            Search.SaveUserSearchCriteriaOrder(user.UserId, new[] { new KeyValuePairs("testFindUsers", 1), new KeyValuePairs("testFindPies", 2) }.ArrayToDatatable());
            var ordered = Search.GetUserSearchCriteriaSettings(user.UserId).Keys.ToArray();
            var found = Search.GetSearchCriterias(user.UserId, "pie", "");
            // Unchecking testFindPies removes it from the next global search, which then lists
            // testFindUsers alone.
            Search.SaveUserSearchCriteriaCheck(user.UserId, "testFindPies", false);
            var afterUncheck = Search.GetSearchCriterias(user.UserId, "pie", "");

            CollectionAssert.AreEqual(new[] { "testFindUsers", "testFindPies" }, ordered);
            // The text "pie" is found in the three pies and in no user.
            Assert.AreEqual(3, ((SearchCriteria)found["testFindPies"]).Count);
            Assert.AreEqual(0, ((SearchCriteria)found["testFindUsers"]).Count);
            CollectionAssert.AreEqual(new[] { "testFindUsers" }, afterUncheck.Keys.ToArray());
        }
    }
}
