/*
 * Checks three DataManager behaviours and one ConfToken refusal. A failing statement returns false
 * or null and keeps its exception in LastException instead of throwing. A procedure's result sets
 * take their names from a comma-separated list. A token for a user the connection pair does not
 * know throws UnauthorizedAccessException.
 */
using System;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class CoreTests
    {
        [TestMethod]
        public void AFailingStatementIsKeptInLastExceptionInsteadOfThrown()
        {
            Session.LogIn("admin");
            var dm = new DataManager("DataConnectionString");

            Assert.IsFalse(dm.ExecuteSql("update NoSuchTable set x = 1"));
            Assert.IsNotNull(dm.LastException);
            Assert.IsNull(dm.DataTable("select * from NoSuchTable"));

            // The parameterised count must return 1 for admin. Because this call succeeds, it must
            // also reset the LastException left by the two failed calls above.
            Assert.AreEqual(1, Convert.ToInt32(dm.GetValue("select count(*) from sysUser where UserName = @UserName", new Utilities.General.BaseCollection { { "@UserName", "admin" } })));
            Assert.IsNull(dm.LastException, "a later success clears the failure");
        }

        [TestMethod]
        public void EachResultSetOfAProcedureFillsATableNamedInOrder()
        {
            Session.LogIn("admin");
            var dm = new DataManager("DataConnectionString");
            var result = new System.Data.DataSet();

            Assert.IsTrue(dm.ExecuteStoredResult("sysTestTwoSets", new Utilities.General.BaseCollection { { "Top", 2 } }, ref result, "users,numbers"), dm.LastException?.Message);
            Assert.AreEqual(1, result.Tables["users"].Select("UserName = 'admin'").Length);
            Assert.AreEqual(2, result.Tables["numbers"].Rows.Count);
            // With no name list, the second result set of the batch is expected under Table1,
            // holding its two columns b and c.
            Assert.AreEqual(2, dm.DataSet("select 1 as a; select 2 as b, 3 as c").Tables["Table1"].Columns.Count);
        }

        [TestMethod]
        public void ATokenForAnUnknownUserFails()
        {
            Assert.ThrowsException<UnauthorizedAccessException>(() =>
                new ConfToken(new UserConnectionCollection("ConfConnectionString", "DataConnectionString"), "nobody"));
        }
    }
}
