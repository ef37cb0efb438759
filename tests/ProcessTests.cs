/*
 * Runs test processes through ProcessManager.run and UI.Process.ExecProcessChain on sysTestItem
 * rows inserted by NewItem. It then checks the helper's Success, SuccessMessage, LastException and
 * Data, and rereads the row by KeyWhereString. Values reach a process as KeyValuePairs passed by
 * reference.
 */
using System;
using System.Collections.Generic;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class ProcessTests
    {
        /// <summary>
        /// Inserts a row with only Name set, so Quantity stays DBNull until a process writes it.
        /// The test fails right here if the insert does.
        /// </summary>
        private static EntityObject NewItem(Configuration.Tokens.ConfToken confToken, string name)
        {
            var item = new EntityObject("sysTestItem", confToken);
            item["Name"] = name;
            Assert.IsTrue(item.Insert(), item.LastException?.Message);
            return item;
        }

        [TestMethod]
        public void ANetProcessChangesTheEntity()
        {
            var confToken = Session.LogIn("admin");
            var item = NewItem(confToken, "old");
            var values = new[] { new KeyValuePairs("Name", "new") };

            var ret = new ProcessManager("sysTestRename", confToken).run(item, ref values);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("renamed", ret.SuccessMessage, "Ret passed ByRef is the helper returned");
            Assert.AreEqual("new", new EntityObject("sysTestItem", item.KeyWhereString, confToken)["Name"]);
        }

        [TestMethod]
        public void NamedValuesReachTheirParametersWhateverTheOrder()
        {
            var confToken = Session.LogIn("admin");
            var item = NewItem(confToken, "old");
            // "name" is in lower case and the pairs are not in parameter order. The string "7" is
            // read back from Quantity as the integer 7.
            var values = new[] { new KeyValuePairs("name", "renamed"), new KeyValuePairs("Quantity", "7") };

            var ret = new ProcessManager("sysTestRenameByVal", confToken).run(item, ref values);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            var read = new EntityObject("sysTestItem", item.KeyWhereString, confToken);
            Assert.AreEqual("renamed", read["Name"]);
            Assert.AreEqual(7, read["Quantity"]);
        }

        [TestMethod]
        public void AProcessChainRunsUpToItsLastProcess()
        {
            var confToken = Session.LogIn("admin");
            var values = new[] { new KeyValuePairs("Name", "chained"), new KeyValuePairs("Quantity", "3") };
            var whole = NewItem(confToken, "old");
            var cut = NewItem(confToken, "old");

            // Without a last process the whole chain runs, and the process after sysTestRename
            // sets Quantity to 3.
            Assert.IsTrue(UI.Process.ExecProcessChain("sysTestRename", "sysTestItem", whole.KeyWhereString, values).Success);
            // Naming sysTestRename as the last process stops the chain after it, so the name
            // changes but Quantity keeps the DBNull it had from NewItem.
            Assert.IsTrue(UI.Process.ExecProcessChain("sysTestRename", "sysTestItem", cut.KeyWhereString, values, "sysTestRename").Success);

            Assert.AreEqual(3, new EntityObject("sysTestItem", whole.KeyWhereString, confToken)["Quantity"], "the next process ran");
            var first = new EntityObject("sysTestItem", cut.KeyWhereString, confToken);
            Assert.AreEqual("chained", first["Name"]);
            Assert.AreEqual(DBNull.Value, first["Quantity"], "the chain stopped at its last process");
        }

        [TestMethod]
        public void AFailingProcessReturnsItsException()
        {
            var confToken = Session.LogIn("admin");

            var ret = new ProcessManager("sysTestFail", confToken).run(NewItem(confToken, "any"));

            Assert.IsFalse(ret.Success);
            // The exception the process throws comes back in LastException instead of reaching the
            // caller.
            Assert.IsInstanceOfType(ret.LastException, typeof(InvalidOperationException));
        }

        [TestMethod]
        public void AnUnknownProcessFails()
        {
            // Called with a null entity, and the failure comes back in the helper.
            var ret = new ProcessManager("noSuchProcess", Session.LogIn("admin")).run(null);

            Assert.IsFalse(ret.Success);
            Assert.IsNotNull(ret.LastException);
        }

        [TestMethod]
        public void AStoredProcedureProcessTakesItsParameterFromTheEntity()
        {
            var confToken = Session.LogIn("admin");
            string name = Guid.NewGuid().ToString("N");
            NewItem(confToken, name);

            // Two rows share the GUID name: the one inserted above and the one handed to the
            // process. The count is therefore 2, returned as a long.
            var ret = new ProcessManager("sysTestCount", confToken).run(NewItem(confToken, name));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual(2L, ((List<BaseCollection>)ret.Data["Result"])[0]["Total"]);
        }
    }
}
