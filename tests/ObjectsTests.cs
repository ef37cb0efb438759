/*
 * Exercises EntityObject and EntityCollection directly on the sysTestItem and sysTestSaved
 * objects: insert, read back, update, delete, rights checks and the processes that run around a
 * save. Each test logs in to get the ConfToken that every entity is built with. Rows are reread
 * through a fresh EntityObject built from KeyWhereString, so the checks see the stored row rather
 * than the object in memory.
 */
using System;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class ObjectsTests
    {
        [TestMethod]
        public void AnEntityIsInsertedUpdatedAndDeleted()
        {
            var confToken = Session.LogIn("admin");
            // Built without a where string, the entity starts out new, and a successful Insert
            // clears IsNew.
            var item = new EntityObject("sysTestItem", confToken);
            Assert.IsTrue(item.IsNew);
            item["Name"] = "pen";
            item["Quantity"] = 3;
            Assert.IsTrue(item.Insert(), item.LastException?.Message);
            Assert.IsFalse(item.IsNew);

            var read = new EntityObject("sysTestItem", item.KeyWhereString, confToken);
            // The read uses "itemid" in lower case, so the test expects property names to match
            // regardless of case; the ItemId value is the one the insert filled in.
            Assert.AreEqual(item["ItemId"], read["itemid"], "the identity key holds the new value");
            Assert.AreEqual("pen", read["Name"]);

            read["Quantity"] = 5;
            Assert.IsTrue(read.Update(), read.LastException?.Message);
            Assert.AreEqual(5, new EntityObject("sysTestItem", item.KeyWhereString, confToken)["Quantity"]);

            Assert.IsTrue(read.Delete(), read.LastException?.Message);
            Assert.IsTrue(new EntityObject("sysTestItem", item.KeyWhereString, confToken).IsNew);
        }

        [TestMethod]
        public void ACollectionHoldsTheRowsThatMatch()
        {
            var confToken = Session.LogIn("admin");
            // A fresh GUID as the name keeps rows from earlier runs out of the filter, so exactly
            // the two rows inserted here match.
            string name = Guid.NewGuid().ToString("N");
            for (int i = 1; i <= 2; i++)
            {
                var item = new EntityObject("sysTestItem", confToken);
                item["Name"] = name;
                item["Quantity"] = i;
                Assert.IsTrue(item.Insert(), item.LastException?.Message);
            }

            var items = new EntityCollection("sysTestItem", "Name = '" + name + "'", confToken);
            Assert.AreEqual(2, items.Count);
            // The loop stored quantities 1 and 2, and their order in the collection is not
            // checked.
            CollectionAssert.AreEquivalent(new[] { 1, 2 }, items.Select(item => (int)item["Quantity"]).ToArray());
        }

        [TestMethod]
        public void AUserWithoutUpdateRightsIsRefused()
        {
            var confToken = Session.LogIn("user");
            var item = new EntityObject("sysTestItem", confToken);
            item["Name"] = "cup";
            // The "user" role may insert but, as the following checks show, may neither update nor
            // delete.
            Assert.IsTrue(item.Insert(), "the role may insert");

            item["Name"] = "mug";
            Assert.IsFalse(item.CanUpdate);
            Assert.IsFalse(item.Update());
            Assert.IsNotNull(item.LastException);
            // The refused update left "cup" in the database, although the object in memory holds
            // "mug".
            Assert.AreEqual("cup", new EntityObject("sysTestItem", item.KeyWhereString, confToken)["Name"]);
            Assert.IsFalse(item.Delete());
        }

        [TestMethod]
        public void SavingARowRunsTheObjectsProcessesBeforeAndAfter()
        {
            var confToken = Session.LogIn("admin");
            var item = new EntityObject("sysTestSaved", confToken);
            item["Name"] = "saved " + Guid.NewGuid().ToString("N");
            item["Quantity"] = 2;

            Assert.IsTrue(item.Insert(), item.LastException?.Message);
            // The after-insert process of sysTestSaved logs one sysTestSavedLog row with the same
            // name.
            Assert.AreEqual(1, new DataManager().GetValue("select count(*) from sysTestSavedLog where Name = @Name", new BaseCollection { { "@Name", item["Name"] } }), "the after-insert process logs the row");

            var negative = new EntityObject("sysTestSaved", confToken);
            negative["Name"] = "negative";
            negative["Quantity"] = -1;
            // A before-insert process refuses a negative quantity with a "below zero" message. No
            // row named "negative" reaches sysTestItem, the table this object's rows are read back
            // from.
            Assert.IsFalse(negative.Insert());
            StringAssert.Contains(negative.LastException.Message, "below zero");
            Assert.AreEqual(0, new DataManager().GetValue("select count(*) from sysTestItem where Name = 'negative'"));

            item["Quantity"] = 3;
            // While sysTestAsk hands back browser code, Update still returns true but the save
            // pauses, so the stored quantity stays 2.
            Assert.IsTrue(item.Update(), "a process that asks the browser pauses the save");
            Assert.AreEqual("confirm('Save?')", item.LastReturnvalues.JSCode);
            Assert.AreEqual("sysTestAsk", item.LastReturnvalues.LastProcessName);
            Assert.AreEqual(2, new EntityObject("sysTestItem", item.KeyWhereString, confToken)["Quantity"]);
            // Passing true with the asking process's name resumes the chain after that process,
            // and the quantity of 3 is stored.
            Assert.IsTrue(item.Update(true, "sysTestAsk"), "the save goes on after the process that asked");
            Assert.AreEqual(3, new EntityObject("sysTestItem", item.KeyWhereString, confToken)["Quantity"]);
        }
    }
}
