// Stand-in for an RSS feed on the web, which can't be reached here: an HttpListener on 127.0.0.1 that
// answers every GET with an RSS 2.0 document built from the items it was given.
using System;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace OBRIVIA.Stubs.Rss
{
    public class RssStandIn : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly string[] titles;

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:5082/, serving one item per title.</summary>
        public RssStandIn(string prefix, params string[] titles)
        {
            this.titles = titles;
            listener.Prefixes.Add(prefix);
            listener.Start();
            listener.BeginGetContext(Serve, null);
        }

        private void Serve(IAsyncResult result)
        {
            HttpListenerContext context;
            try { context = listener.EndGetContext(result); } catch (Exception) { return; }
            listener.BeginGetContext(Serve, null);
            var feed = new XElement("rss", new XAttribute("version", "2.0"),
                new XElement("channel", new XElement("title", "Stand-in feed"), titles.Select(title => new XElement("item", new XElement("title", title)))));
            byte[] body = Encoding.UTF8.GetBytes(feed.ToString());
            context.Response.ContentType = "application/rss+xml";
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }

        public void Dispose() => listener.Close();
    }
}
