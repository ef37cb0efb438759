/*
 * Sets up the application once and checks each request's end. At start it loads configuration,
 * creates the images folder, registers the current-request, SignalR and push services and the
 * routes, and starts the job scheduler. At the end of each request, a 200 response to a link that
 * Download offers marks that download as done. Current answers ICurrent from HttpContext.Current.
 */
using System;
using System.Runtime.CompilerServices;
using System.Web;
using System.Web.Hosting;
using OBRIVIA.Data;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Interfaces.Push;
using OBRIVIA.PushService;
using OBRIVIA.QuartzSheduler;
using OBRIVIA.Stubs.Routing;
using OBRIVIA.Stubs.SignalR;
using OBRIVIA.Utilities;

namespace OBRIVIA.WebStart
{
    public class Global : HttpApplication
    {
        protected void Application_Start(object sender, EventArgs e)
        {
            // Runs Config's static constructor now, before any HTTP context exists, as its own
            // comment requires.
            RuntimeHelpers.RunClassConstructor(typeof(Config).TypeHandle);
            // CreateDirectory does nothing if the folder already exists.
            System.IO.Directory.CreateDirectory(HostingEnvironment.MapPath(Config.AppSettings["ImagesPath"].Value));
            ServiceProvider.Provider.AddService(typeof(ICurrent), new Current());
            ServiceProvider.Provider.AddService(typeof(ISignalRProvider), new InMemorySignalRProvider());
            ServiceProvider.Provider.AddService(typeof(IPush), new AhoraPush(Config.AppSettings["PushServiceUrl"].Value));
            StandInRoute.Register();
            JobScheduler.AsyncHelper.Sync(() => JobScheduler.Start(new DataManager("CORE")));
        }

        /// <summary>
        /// A file that Download offers to be removed after its download goes once it is sent (the static files' handler
        /// sends it whole, DownloadHandler from memory).
        /// </summary>
        protected void Application_EndRequest(object sender, EventArgs e)
        {
            // AppRelativeCurrentExecutionFilePath starts with "~/", and dropping it gives the same
            // form DownloadHandler builds: "~/download.axd" plus "?id=7" becomes
            // "download.axd?id=7".
            string link = Request.AppRelativeCurrentExecutionFilePath.Substring(2) + Request.Url.Query;
            // Only a successful response counts, so a 404 from DownloadHandler leaves the offer
            // standing.
            if (Response.StatusCode == 200)
            {
                Download.Offered(link)?.Downloaded(link);
            }
        }
    }

    /// <summary>The current request of HttpContext.Current.</summary>
    public class Current : ICurrent
    {
        /// <summary>
        /// HttpContext.Current is read on each use, so the single instance registered at start
        /// follows whichever request is running on the thread.
        /// </summary>
        static HttpRequest Request => HttpContext.Current.Request;

        public string MapPath(string path) => HostingEnvironment.MapPath(path);
        public string BaseUrl => Request.Url.GetLeftPart(UriPartial.Authority) + Request.ApplicationPath.TrimEnd('/') + "/";
        public string FullUrl => Request.Url.AbsoluteUri;
        public string AbsoluteUri => Request.Url.AbsoluteUri;
        public bool IsMockContext => false;
        /// <summary>
        /// The session is tried first, and it is null where the handler takes no session; otherwise
        /// the request's own indexer is used.
        /// </summary>
        public object LGetValue(string key) => HttpContext.Current.Session?[key] ?? Request[key];
        public string UserIp => Request.UserHostAddress;
        public string UserBrowser => Request.UserAgent;
        public string LGetCurrentProduct() => Config.AppSettings["ProductName"].Value;
        /// <summary>No licence is part of the project: the check always refuses.</summary>
        public void lCheckValue(string path) => throw new UnauthorizedAccessException("No licence value can be checked at " + path + ": no licence is part of the project.");
    }
}
