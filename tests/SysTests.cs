using System;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.UI;

namespace OBRIVIA.Tests
{
    /// <summary>002's administration API: Sys and the REST API's definition (WA_ApiDefinition).</summary>
    [TestClass]
    public class SysTests
    {
        private class ApiRequest : ICurrent
        {
            public string MapPath(string path) => path;
            public string BaseUrl => "http://127.0.0.1/app/";
            public string FullUrl => "http://127.0.0.1/app/api/WA_ApiDefinition/GetApiGenericDefinition";
            public string AbsoluteUri => FullUrl;
            public bool IsMockContext => true;
            public object LGetValue(string key) => null;
            public string UserIp => "127.0.0.1";
            public string UserBrowser => "tests";
            public string LGetCurrentProduct() => "CRM";
            public void lCheckValue(string path) => throw new UnauthorizedAccessException(path);
        }

        [TestMethod]
        public void TheApiDefinitionStopsAtItsHiddenLogTag()
        {
            Session.LogIn("admin");
            ServiceProvider.Provider.AddService(typeof(ICurrent), new ApiRequest());

            var e = Assert.ThrowsException<NotSupportedException>(() => WA_ApiDefinition.GetApiGenericDefinition());
            Assert.AreEqual("hidden string oc.kZ is not part of the project", e.Message);
        }
    }
}
