using System.IO;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Exceptions;
using OBRIVIA.Stubs.Market;
using OBRIVIA.UI;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    /// <summary>AddonMarket against the market stand-in (module testMarket), with a CRM product as the current one.</summary>
    [TestClass]
    public class AddonMarketTests
    {
        /// <summary>
        /// A fixed ICurrent shared with AddonsTests: MapPath returns the path unchanged, every URL
        /// is empty, the product is CRM, and lCheckValue throws UnauthorizedAccessException
        /// carrying the path.
        /// </summary>
        internal class CrmCurrent : ICurrent
        {
            public string MapPath(string path) => path;
            public string BaseUrl => "";
            public string FullUrl => "";
            public string AbsoluteUri => "";
            public bool IsMockContext => true;
            public object LGetValue(string key) => null;
            public string UserIp => "127.0.0.1";
            public string UserBrowser => "tests";
            public string LGetCurrentProduct() => "CRM";
            public void lCheckValue(string path) => throw new System.UnauthorizedAccessException(path);
        }

        [TestInitialize]
        public void RegisterCurrent() => ServiceProvider.Provider.AddService(typeof(ICurrent), new CrmCurrent());

        [TestMethod]
        public void GetAddonsListsTheProductsModulesMarkedFromModules()
        {
            Session.LogIn("admin");
            using (var market = new MarketStandIn("http://127.0.0.1:18095/"))
            {
                market.AddModule("mktNew", "New addon", "1.0", new[] { "CRM" });
                market.AddModule("mktBim", "Bim addon", "1.0", new[] { "bim" });
                market.AddModule("mktGlobal", "Global addon", "2.0", new[] { "global" });
                market.AddModule("mktCrm", "Crm addon", "1.1", new[] { "crm" });

                var addons = AddonMarket.GetAddons("testMarket").Addons;

                // The bim-only module is expected to be absent, while mktCrm, listed for
                // lower-case crm, is kept, and the list is expected sorted by id; nothing in this
                // test sets the Installed and Update flags.
                CollectionAssert.AreEqual(new[] { "mktCrm True True", "mktGlobal True False", "mktNew False False" },
                    addons.Select(a => $"{a.Id} {a.Installed} {a.Update}").ToArray());
            }
        }

        [TestMethod]
        public void DownloadAddonSavesTheZipUnderAddons()
        {
            Session.LogIn("admin");
            using (var market = new MarketStandIn("http://127.0.0.1:18095/"))
            {
                market.AddModule("mktCrm", "Crm addon", "1.1", new[] { "crm" }, new byte[] { 80, 75, 5, 6 });

                Assert.IsTrue(AddonMarket.DownloadAddon("testMarket", "mktCrm", "1.1"));

                // The download is expected under App_Data/Addons as id-version.zip, for example
                // mktCrm-1.1.zip.
                CollectionAssert.AreEqual(new byte[] { 80, 75, 5, 6 }, System.IO.File.ReadAllBytes(GlobalVars.ConfToken.MapPath("App_Data/Addons/mktCrm-1.1.zip")));
            }
        }

        [TestMethod]
        public void AModuleWithoutPathFailsControllerIsEmpty()
        {
            Session.LogIn("admin");

            var error = Assert.ThrowsException<LocalizedException>(() => AddonMarket.DownloadAddon("testScheduler", "mktCrm", "1.1"));

            StringAssert.Contains(error.Message, "Controller is Empty");
        }
    }
}
