using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Caching;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>003's Skin (ObjectProcesses) and StructuresObjects (db/93_sysprocess.sql), each run by its process row.</summary>
    [TestClass]
    public class StructuresSkinTests
    {
        private static object Value(string sql) => new DataManager("CORE").GetValue(sql);

        private static ProcessManager.ProcessHelper InsertSkin(string userName, string name)
        {
            var confToken = Session.LogIn(userName);
            var skin = new EntityObject("sysSkin", confToken);
            skin["Name"] = name;
            skin["Css"] = "body { color: navy; }";
            return new ProcessManager("sysInsertSkin", confToken).run(skin);
        }

        [TestMethod]
        public void InsertSkinSavesTheSkinAndADesignerReloadsTheCache()
        {
            MyCache.AddItem("skinLayout", "old", -1);

            var ret = InsertSkin("admin", "Navy");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual(1, Value("select count(*) from sysSkin where Name = 'Navy'"));
            Assert.IsNull(MyCache.GetItem("skinLayout"));
        }

        [TestMethod]
        public void InsertSkinOfAUserKeepsTheCache()
        {
            MyCache.AddItem("skinLayout", "old", -1);

            var ret = InsertSkin("user", "Plain");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("old", MyCache.GetItem("skinLayout"));
        }

        [TestMethod]
        public void CreateObjectStopsAtItsSourceConnection()
        {
            var values = new[] { new KeyValuePairs("StructureId", "7") };

            var ret = new ProcessManager("sysCreateObject", Session.LogIn("admin")).run(null, ref values);

            Assert.AreEqual("hidden string oi.x is not part of the project", ret.LastException.Message);
        }

        [TestMethod]
        public void AddStrucutresRelationsStopsAtItsSourceConnection()
        {
            var values = new[] { new KeyValuePairs("StructureId", "7") };

            var ret = new ProcessManager("sysAddStrucutresRelations", Session.LogIn("admin")).run(null, ref values);

            Assert.AreEqual("hidden string oi.x is not part of the project", ret.LastException.Message);
        }
    }
}
