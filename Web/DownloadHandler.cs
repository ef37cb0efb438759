/*
 * Serves the file that Download offers under the requested download.axd link, which is rebuilt
 * from the query string. An unknown link, or a file no longer on disk, gets 404; otherwise the
 * file is written with a MIME type taken from its extension.
 */
using System.Web;
using OBRIVIA.Utilities;

namespace OBRIVIA.WebStart
{
    /// <summary>GET /download.axd?id=... serves the file outside the application that Download offers under that link.</summary>
    public class DownloadHandler : IHttpHandler
    {
        public bool IsReusable => true;

        public void ProcessRequest(HttpContext context)
        {
            var download = Download.Offered("download.axd" + context.Request.Url.Query);
            if (download == null || !System.IO.File.Exists(download.Path))
            {
                context.Response.StatusCode = 404;
                return;
            }
            context.Response.ContentType = MimeMapping.GetMimeMapping(download.Path);
            context.Response.WriteFile(download.Path, true);
        }
    }
}
