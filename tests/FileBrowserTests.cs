/*
 * Tests FileBrowser on the module testFiles against one opportunity's document folder, which
 * EmptyFolder deletes before every test so each test starts from nothing. Browse turns GetData's
 * entries into sorted "name:type[:url]" strings so that listings compare in a fixed order. Type 1
 * entries are files and carry their URL; type 0 entries are folders. SetDocument and
 * AppendToDocument write files, and GetData's Get, Add, Zip and Remove actions list, create, pack
 * and delete entries relative to a path inside the folder. Paths that climb out of that folder are
 * expected to be refused with a LocalizedException.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Exceptions;
using OBRIVIA.UI;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    /// <summary>FileBrowser over the module testFiles: the folder ~/Documents/testFiles/{IdOportunidad} of opportunity -21.</summary>
    [TestClass]
    public class FileBrowserTests
    {
        /// <summary>
        /// This is the filter naming the record whose folder is browsed, and every call passes it
        /// together with the object crm_Oportunidad.
        /// </summary>
        private const string Where = "IdOportunidad=-21";

        /// <summary>
        /// This is the physical folder that the tests delete and then read files from directly on
        /// disk.
        /// </summary>
        private static string Folder => GlobalVars.ConfToken.MapDocumentPath("testFiles/-21");

        /// <summary>
        /// FileBrowser receives file contents as Base64 of UTF-8 text.
        /// </summary>
        private static string B64(string text) => Convert.ToBase64String(Encoding.UTF8.GetBytes(text));

        /// <summary>
        /// Sorting makes the assertions independent of the order GetData returns entries in. A null
        /// selection becomes an empty list, and an empty path means the folder root.
        /// </summary>
        private static string[] Browse(string action, List<string> selected = null, string newFolder = null, string path = "")
        {
            return FileBrowser.GetData("crm_Oportunidad", Where, "testFiles", action, selected ?? new List<string>(), newFolder, path)
                .Select(e => e.Name + ":" + e.Type + (e.Type == 1 ? ":" + e.Url : "")).OrderBy(e => e).ToArray();
        }

        [TestInitialize]
        public void EmptyFolder()
        {
            Session.LogIn("admin");
            // The delete is recursive, so it also clears subfolders and any Download.zip left by
            // an earlier test.
            if (Directory.Exists(Folder))
            {
                Directory.Delete(Folder, true);
            }
            // The browser is shown (its folder made) before anything is uploaded into it.
            Assert.AreEqual(0, Browse("Get").Length);
        }

        [TestMethod]
        public void UploadedAndAppendedFilesAreListedWithTheirLinks()
        {
            FileBrowser.SetDocument("crm_Oportunidad", Where, "testFiles", "a.txt", "Default", B64("one"), null, false, "/");
            FileBrowser.SetDocument("crm_Oportunidad", Where, "testFiles", "b.txt", "DataString", B64("two,"), null, true, "/");
            // The append adds "three" after the existing "two," content, which the on-disk check
            // below confirms.
            Assert.IsTrue(FileBrowser.AppendToDocument("crm_Oportunidad", Where, "testFiles", "b.txt", "/", B64("three"), true));

            CollectionAssert.AreEqual(new[] { "a.txt:1:~/Documents/testFiles/-21/a.txt", "b.txt:1:~/Documents/testFiles/-21/b.txt" }, Browse("Get"));
            Assert.AreEqual("two,three", System.IO.File.ReadAllText(Path.Combine(Folder, "b.txt")));
        }

        [TestMethod]
        public void AddMakesAFolderOnceAndRefusesItTwice()
        {
            CollectionAssert.AreEqual(new[] { "Sub:0" }, Browse("Add", newFolder: "Sub"));

            // A folder name that already exists is refused rather than reused.
            var error = Assert.ThrowsException<LocalizedException>(() => Browse("Add", newFolder: "Sub"));
            Assert.AreEqual("m219406_LocationCreated", error.Message);
        }

        [TestMethod]
        public void ZipPacksTheSelectedEntriesAndRemoveDeletesThem()
        {
            FileBrowser.SetDocument("crm_Oportunidad", Where, "testFiles", "a.txt", "Default", B64("one"), null, false, "/");
            Browse("Add", newFolder: "Sub");
            FileBrowser.SetDocument("crm_Oportunidad", Where, "testFiles", "c.txt", "Default", B64("three"), null, false, "/Sub/");

            // Zip writes Download.zip into the given path and returns the new listing, so the
            // archive itself appears as a file entry.
            CollectionAssert.AreEqual(new[] { "a.txt:1:~/Documents/testFiles/-21/a.txt", "Download.zip:1:~/Documents/testFiles/-21/Download.zip", "Sub:0" },
                Browse("Zip", new List<string> { "/a.txt", "/Sub" }, path: "/"));
            using (var zip = System.IO.Compression.ZipFile.OpenRead(Path.Combine(Folder, "Download.zip")))
            {
                // Backslashes are normalised so that the nested entry compares the same whichever
                // separator the archive used.
                CollectionAssert.AreEquivalent(new[] { "a.txt", "Sub/c.txt" }, zip.Entries.Select(e => e.FullName.Replace('\\', '/')).ToArray());
            }

            // Removing /Sub deletes the folder together with c.txt, so only the zip made above
            // remains.
            CollectionAssert.AreEqual(new[] { "Download.zip:1:~/Documents/testFiles/-21/Download.zip" }, Browse("Remove", new List<string> { "/a.txt", "/Sub" }));
        }

        [TestMethod]
        public void APathThatClimbsOutOfTheFolderIsRefused()
        {
            // "/../../x" resolves outside the opportunity folder, so it is refused before anything
            // is deleted.
            var error = Assert.ThrowsException<LocalizedException>(() => Browse("Remove", new List<string> { "/../../x" }));
            Assert.AreEqual("m219407_InvalidPathText", error.Message);
            error = Assert.ThrowsException<LocalizedException>(() => FileBrowser.SetDocument("crm_Oportunidad", Where, "testFiles", "x.txt", "Default", B64("x"), null, false, "/../"));
            // SetDocument wraps the path error, so the message key is read from the inner
            // exception.
            Assert.AreEqual("m219407_InvalidPathText", error.InnerException.Message);
        }
    }
}
