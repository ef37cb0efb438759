/*
 * Exercises ImageManager on one opportunity record, "-21" of crm_Oportunidad, by uploading tiny
 * generated PNGs and checking the listing, order numbers, main-image flag, zip download and
 * removal. Each test starts with GENIMAGEFLX emptied and the record's image folder deleted, so
 * names and order numbers begin fresh. Upload and List fix the object and record for every call,
 * and List flattens each image into one comparable string sorted by orderNumber.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.UI;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    /// <summary>ImageManager on opportunity -21 (db/74_images.sql: GENENTITY, png or jpg, Oportunidades/-21/ of the images folder).</summary>
    [TestClass]
    public class ImageManagerTests
    {
        /// <summary>
        /// Runs before each test. Rows or files left by an earlier test could shift the order
        /// numbers and suffixed names that the assertions expect, so both the table and the folder
        /// are cleared.
        /// </summary>
        [TestInitialize]
        public void NoImages()
        {
            Session.LogIn("admin");
            new DataManager("DataConnectionString").ExecuteSql("delete from GENIMAGEFLX");
            if (Directory.Exists(GlobalVars.ConfToken.MapImagePath("Oportunidades/-21")))
            {
                Directory.Delete(GlobalVars.ConfToken.MapImagePath("Oportunidades/-21"), true);
            }
        }

        /// <summary>
        /// Builds a 2x2 PNG filled with one color, base64-encodes its bytes and stores it as image
        /// name of record -21. An empty classId lets SetImage pick the class, which the first test
        /// shows as Fotos.
        /// </summary>
        private static ImageManager.ImageResult Upload(string name, Color color, string classId = "")
        {
            using (var bitmap = new Bitmap(2, 2))
            using (var stream = new MemoryStream())
            {
                using (var graphics = Graphics.FromImage(bitmap))
                {
                    graphics.Clear(color);
                }
                bitmap.Save(stream, ImageFormat.Png);
                return ImageManager.SetImage("crm_Oportunidad", "-21", name, Convert.ToBase64String(stream.ToArray()), imageClassId: classId);
            }
        }

        /// <summary>
        /// Each entry reads as "name class main order", for example "front Fotos True 1"; names
        /// come back without their extension.
        /// </summary>
        private static string[] List() => ImageManager.GetImages("-21", "crm_Oportunidad").OrderBy(i => i.orderNumber).Select(i => i.name + " " + i.classDescrip + " " + i.mainImage + " " + i.orderNumber).ToArray();

        [TestMethod]
        public void UploadedImagesAreListedInOrderTheFirstOneMain()
        {
            Upload("front.png", Color.Red);
            // The class id passed here yields the description Planos in the result.
            Assert.AreEqual("Planos", Upload("plan.png", Color.Blue, "00000000-0000-0000-0000-000000000002").classDescrip);
            // plan.png is already taken, so the test expects this copy stored as plan_1; with no
            // class id it lands in Fotos. Only the first upload is main, and orders run 1, 2, 3 in
            // upload order.
            Upload("plan.png", Color.Green);

            CollectionAssert.AreEqual(new[] { "front Fotos True 1", "plan Planos False 2", "plan_1 Fotos False 3" }, List());
            // GetClassification gives its descriptions upper-case and in this order, while
            // classDescrip above comes back as Planos.
            Assert.AreEqual("FOTOS PLANOS GENERAL", string.Join(" ", ImageManager.GetClassification().Select(c => c.Descrip)));
        }

        [TestMethod]
        public void ImagesAreReorderedZippedAndRemoved()
        {
            var front = Upload("front.png", Color.Red);
            var plan = Upload("plan.png", Color.Blue);

            // Passing false for main and 0 for order moves plan to order 0, ahead of front at 1,
            // but front stays main. The result's imageId names the main image, not the image that
            // was updated.
            Assert.AreEqual(front.imageId, ImageManager.UpdateImage(plan.imageId, false, 0, "crm_Oportunidad").imageId, "the answer names the main image");
            CollectionAssert.AreEqual(new[] { "plan Fotos False 0", "front Fotos True 1" }, List());
            // Making plan main takes the flag off front, so exactly one image stays main.
            Assert.AreEqual(plan.imageId, ImageManager.UpdateImage(plan.imageId, true, 0, "crm_Oportunidad").imageId, "the image made main is the only one");
            CollectionAssert.AreEqual(new[] { "plan Fotos True 0", "front Fotos False 1" }, List());

            // The returned javacode holds the zip's relative path between its first pair of single
            // quotes. Split('\'')[1] takes that path, and MapPath turns it into a file path. The
            // zip entries keep the uploaded names with their extensions.
            string script = ImageManager.DownloadAllImages("crm_Oportunidad", "-21").javacode;
            using (var zip = ZipFile.OpenRead(GlobalVars.ConfToken.MapPath(script.Split('\'')[1])))
            {
                CollectionAssert.AreEquivalent(new[] { "front.png", "plan.png" }, zip.Entries.Select(e => e.Name).ToArray());
            }
            // A second call returns a different script, so each download writes its own zip.
            Assert.AreNotEqual(script, ImageManager.DownloadAllImages("crm_Oportunidad", "-21").javacode, "each download has its own file");

            // Removing one image deletes its file from the record's folder as well as its listing.
            Assert.IsFalse(ImageManager.RemoveImage(plan.imageId, "crm_Oportunidad").imageError);
            Assert.IsFalse(System.IO.File.Exists(GlobalVars.ConfToken.MapImagePath("Oportunidades/-21/plan.png")));
            ImageManager.RemoveAllImages("crm_Oportunidad", "-21");
            Assert.AreEqual(0, List().Length);
        }

        [TestMethod]
        public void AnExtensionTheObjectDoesNotAcceptIsRefused()
        {
            // The extension .gif is refused for this object, and the exception message carries the
            // key ImageManager.NotAuthorizedExtension.
            var error = Assert.ThrowsException<LocalizedException>(() => ImageManager.SetImage("crm_Oportunidad", "-21", "x.gif", "R0lG", false, GlobalVars.ConfToken));

            StringAssert.Contains(error.Message, "ImageManager.NotAuthorizedExtension");
        }
    }
}
