using System.IO;
using System.Web;
using System.Web.SessionState;

namespace OBRIVIA.Mocks
{
    /// <summary>An HTTP context with a session of its own, for code that runs outside a request.</summary>
    public static class MockHelper
    {
        public static HttpContext GetMockedHttpContext()
        {
            // The config file is read before System.Web takes over the config system (see Config).
            System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(Config).TypeHandle);
            var context = new HttpContext(new HttpRequest(string.Empty, "http://localhost/", string.Empty), new HttpResponse(new StringWriter()));
            var session = new HttpSessionStateContainer(System.Guid.NewGuid().ToString("N"), new SessionStateItemCollection(),
                new HttpStaticObjectsCollection(), 20, true, HttpCookieMode.UseCookies, SessionStateMode.InProc, false);
            SessionStateUtility.AddHttpSessionStateToContext(context, session);
            return context;
        }
    }
}
