/*
 * Exercises ImageRecognitionManager on the face images of user 2 in DSYS_USERS: it uploads
 * generated PNGs, runs the encoding pass, and reorders, zips and removes the images. Each test
 * starts with DSYS_IMAGES emptied and the user's Faces/2 folder deleted. Png builds the image
 * bytes, and Upload sends them with the config token given explicitly. List flattens each image
 * into "name order encoding error", sorted by orderNumber.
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
    /// <summary>ImageRecognitionManager on the face images of user 2 (db/74_images.sql: DSYS_USERS, png or jpg, Faces/ of the images folder).</summary>
    [TestClass]
    public class ImageRecognitionTests
    {
        [TestInitialize]
        public void NoImages()
        {
            Session.LogIn("admin");
            new DataManager("DataConnectionString").ExecuteSql("delete from DSYS_IMAGES");
            if (Directory.Exists(GlobalVars.ConfToken.MapImagePath("Faces/2")))
            {
                Directory.Delete(GlobalVars.ConfToken.MapImagePath("Faces/2"), true);
            }
        }

        /// <summary>
        /// Returns the base64 of a PNG of the given size filled with one color. The first test
        /// shows the size reaching the stored encoding.
        /// </summary>
        private static string Png(int width, int height, Color color)
        {
            using (var bitmap = new Bitmap(width, height))
            using (var stream = new MemoryStream())
            {
                using (var graphics = Graphics.FromImage(bitmap))
                {
                    graphics.Clear(color);
                }
                bitmap.Save(stream, ImageFormat.Png);
                return Convert.ToBase64String(stream.ToArray());
            }
        }

        private static ImageRecognitionManager.ImageResult Upload(string name, string base64)
        {
            // Passes false and the config token explicitly; the test without a token covers the
            // shorter overload.
            return ImageRecognitionManager.SetImage("DSYS_USERS", "2", name, base64, false, GlobalVars.ConfToken);
        }

        private static string[] List()
        {
            return ImageRecognitionManager.GetImages("2", "DSYS_USERS").OrderBy(i => i.orderNumber).Select(i => i.name + " " + i.orderNumber + " " + i.haveFaceEncoding + " " + i.lastError).ToArray();
        }

        [TestMethod]
        public void UploadedImagesGetTheirEncodingOrTheReasonTheyHaveNone()
        {
            // The space in the name is stored as an underscore, so this image is listed as
            // front_face.
            Upload("front face.png", Png(4, 3, Color.White));
            // Bytes that are not a real PNG still upload and get order 2. After the encoding pass,
            // this image is expected to have haveFaceEncoding 0 and a non-empty lastError.
            Upload("broken.png", "aGk=");

            // Runs the encoding pass over the stored images, and the checks below read its results
            // for both uploads.
            ImageRecognitionManager.GenerateEncodings(GlobalVars.ConfToken);

            var images = ImageRecognitionManager.GetImages("2", "DSYS_USERS").OrderBy(i => i.orderNumber).ToArray();
            // lastError is reduced to whether it is non-empty, so the check does not depend on the
            // error's wording.
            CollectionAssert.AreEqual(new[] { "front_face 1 1 False", "broken 2 0 True" }, images.Select(i => i.name + " " + i.orderNumber + " " + i.haveFaceEncoding + " " + (i.lastError != "")).ToArray());
            // The stored Face_encoding of the 4x3 image is read straight from the table and must
            // be exactly "4x3:255".
            Assert.AreEqual("4x3:255", new DataManager("DataConnectionString").GetValue("select Face_encoding from DSYS_IMAGES where IMG_Name = 'front_face'"));
        }

        [TestMethod]
        public void ImagesAreReorderedZippedAndRemoved()
        {
            var first = Upload("a.png", Png(2, 2, Color.Black));
            var second = Upload("b.png", Png(2, 2, Color.Gray));

            // Passing true and 0 moves b ahead of a. Here the result names the image just updated,
            // which is now first, unlike ImageManager, whose result names the main image.
            Assert.AreEqual(second.imageId, ImageRecognitionManager.UpdateImage(second.imageId, true, 0, "DSYS_USERS").imageId, "the answer names the first image");
            Assert.AreEqual("b a", string.Join(" ", ImageRecognitionManager.GetImages("2", "DSYS_USERS").OrderBy(i => i.orderNumber).Select(i => i.name)));

            string html = ImageRecognitionManager.DownloadAllImages("DSYS_USERS", "2").javacode;
            // Here javacode is HTML. The zip path is the text after the first href=" (the +6 skips
            // those six characters) up to the next double quote.
            string link = html.Substring(html.IndexOf("href=\"") + 6).Split('"')[0];
            using (var zip = ZipFile.OpenRead(GlobalVars.ConfToken.MapPath(link)))
            {
                CollectionAssert.AreEquivalent(new[] { "a.png", "b.png" }, zip.Entries.Select(e => e.Name).ToArray());
            }

            // Removing a deletes its file under Faces/2. RemoveAllImages then reports no error and
            // leaves nothing to list.
            Assert.IsFalse(ImageRecognitionManager.RemoveImage(first.imageId, "DSYS_USERS").imageError);
            Assert.IsFalse(System.IO.File.Exists(GlobalVars.ConfToken.MapImagePath("Faces/2/a.png")));
            Assert.IsFalse(ImageRecognitionManager.RemoveAllImages("DSYS_USERS", "2").imageError);
            Assert.AreEqual(0, List().Length);
        }

        [TestMethod]
        public void AnImageSetWithoutATokenIsSetWithTheSessions()
        {
            // With no token, the call runs under the session logged in by NoImages and still
            // stores the image, named without its extension.
            Assert.IsFalse(ImageRecognitionManager.SetImage("DSYS_USERS", "2", "c.png", Png(2, 2, Color.Black)).imageError);

            Assert.AreEqual("c", ImageRecognitionManager.GetImages("2", "DSYS_USERS").Single().name);
        }

        [TestMethod]
        public void ATypeTheObjectDoesNotAcceptIsRefused()
        {
            // The .gif upload throws, and its message begins with the Spanish text pinned here.
            var error = Assert.ThrowsException<LocalizedException>(() => Upload("x.gif", "R0lG"));

            StringAssert.StartsWith(error.Message, "Los ficheros de este objeto solo permiten");
        }
    }
}
