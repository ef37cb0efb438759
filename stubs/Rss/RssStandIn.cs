// Stand-in for an RSS feed on the web, which can't be reached here: an HttpListener on 127.0.0.1 that
// answers every GET with an RSS 2.0 document built from the items it was given, but {product}/versions.json:
// the versions it was given for that product (404 for another product).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.Stubs.Rss
{
    public class RssStandIn : ListenerStandIn
    {
        private readonly string[] titles;
        private readonly Dictionary<string, string[]> versions = new Dictionary<string, string[]>();

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:5082/, serving one item per title.</summary>
        public RssStandIn(string prefix, params string[] titles)
        {
            this.titles = titles;
            Listen(prefix);
        }

        /// <summary>Serves the product's versions at {product}/versions.json, each with the product's icon.</summary>
        public void AddVersions(string product, params string[] productVersions)
        {
            versions[product] = productVersions;
        }

        protected override void Answer(HttpListenerContext context)
        {
            var segments = context.Request.Url.AbsolutePath.Trim('/').Split('/');
            if (segments.Last() == "versions.json")
            {
                string product = segments.Length > 1 ? segments[segments.Length - 2] : "";
                context.Response.StatusCode = versions.ContainsKey(product) ? 200 : 404;
                var list = versions.ContainsKey(product) ? versions[product] : new string[0];
                var json = new JObject
                {
                    ["Current"] = new JArray(new JObject
                    {
                        ["Current"] = new JArray(list.Select(v => new JObject
                        {
                            ["Version"] = new JObject { ["StringValue"] = v, ["Product"] = product, ["IconUrl"] = "/" + product + ".png" }
                        }))
                    })
                };
                Reply(context.Response, "application/json", json.ToString());
                return;
            }
            var feed = new XElement("rss", new XAttribute("version", "2.0"),
                new XElement("channel", new XElement("title", "Stand-in feed"), titles.Select(title => new XElement("item", new XElement("title", title)))));
            Reply(context.Response, "application/rss+xml", feed.ToString());
        }
    }
}
