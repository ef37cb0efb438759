// Stand-in for the add-on market, which can't be reached here: an HttpListener on 127.0.0.1 that lists the
// modules it was given at /api/modules and serves the zip it holds at /api/module/{id}/{version}/{id}-{version}.zip.
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.Stubs.Market
{
    public class MarketStandIn : ListenerStandIn
    {
        private readonly JArray modules = new JArray();
        private readonly Dictionary<string, byte[]> zips = new Dictionary<string, byte[]>();

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:18095/.</summary>
        public MarketStandIn(string prefix)
        {
            Listen(prefix);
        }

        public void AddModule(string id, string name, string version, string[] tags, byte[] zip = null)
        {
            modules.Add(new JObject { ["id"] = id, ["name"] = name, ["description"] = name, ["version"] = version,
                ["authors"] = new JArray("Stand-in"), ["tags"] = new JArray(tags), ["iconUrl"] = "" });
            if (zip != null)
                zips[$"/api/module/{id}/{version}/{id}-{version}.zip"] = zip;
        }

        protected override void Answer(HttpListenerContext context)
        {
            string path = context.Request.Url.AbsolutePath;
            byte[] body = null;
            if (path == "/api/modules")
                body = Encoding.UTF8.GetBytes(new JObject { ["modules"] = modules }.ToString());
            else
                zips.TryGetValue(path, out body);
            if (body == null)
                context.Response.StatusCode = 404;
            else
                context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }
    }
}
