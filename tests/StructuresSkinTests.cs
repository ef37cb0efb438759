/*
 * Drives skin saves through an entity's Insert and two structure processes through ProcessManager,
 * each after Session.LogIn has set up the mocked context and the user's global token. The skin
 * tests save the same kind of record as an admin and as a plain user. Each then reads the CORE
 * database for the new row and checks whether the "skinLayout" cache entry was cleared. The
 * structure tests pass a StructureId of 7 and expect the run to end with one exact exception
 * message.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Caching;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>OBRIVIA.Processes' Skin (ObjectProcesses) and StructuresObjects (db/93_sysprocess.sql), each run by its process row.</summary>
    [TestClass]
    public class StructuresSkinTests
    {
        /// <summary>
        /// Reads one scalar from the CORE connection, so a count is compared as whatever boxed
        /// value GetValue returns.
        /// </summary>
        private static object Value(string sql) => new DataManager("CORE").GetValue(sql);

        /// <summary>Saves a new skin as a form does (Entity.InsertEntity): the object's insert process, sysInsertSkin, saves it.</summary>
        private static void InsertSkin(string userName, string name)
        {
            // The entity takes the token of the user just logged in, so the insert runs with that
            // user's rights.
            var skin = new EntityObject("sysSkin", Session.LogIn(userName));
            skin["Name"] = name;
            skin["Css"] = "body { color: navy; }";
            // Insert reports failure by returning false, so LastException's message, if any,
            // becomes the assertion text.
            Assert.IsTrue(skin.Insert(), skin.LastException?.Message);
        }

        [TestMethod]
        public void InsertSkinSavesTheSkinAndADesignerReloadsTheCache()
        {
            // Seeds the cache so the test can tell whether the insert cleared it.
            MyCache.AddItem("skinLayout", "old", -1);

            InsertSkin("admin", "Navy");

            Assert.AreEqual(1, Value("select count(*) from sysSkin where Name = 'Navy'"));
            Assert.IsNull(MyCache.GetItem("skinLayout"));
        }

        [TestMethod]
        public void InsertSkinOfAUserKeepsTheCache()
        {
            MyCache.AddItem("skinLayout", "old", -1);

            InsertSkin("user", "Plain");

            // A plain user's insert leaves the seeded "old" entry in place.
            Assert.AreEqual("old", MyCache.GetItem("skinLayout"));
        }

        [TestMethod]
        public void CreateObjectStopsAtItsSourceConnection()
        {
            var values = new[] { new KeyValuePairs("StructureId", "7") };

            // run takes the values by ref, so they are held in a local array.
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
