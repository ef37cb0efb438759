using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Filtering;
using OBRIVIA.Objects;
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
    }
}
