// Routes the requests that the code sends to an outside service's fixed address (an https URL written in
// the code, e.g. https://api.sendinblue.com) to that service's stand-in on this machine: each setting
// "StandIn:" + an address gives the stand-in's base URL, before which the request's path and query go.
// Register() (called by the web start and by the tests that use the stand-ins) routes every such address.
using System;
using System.Net;

namespace OBRIVIA.Stubs.Routing
{
    public class StandInRoute : IWebRequestCreate
    {
        private const string Prefix = "StandIn:";

        public static void Register()
        {
            foreach (string key in Config.AppSettings.Keys)
            {
                if (key.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase))
                {
                    WebRequest.RegisterPrefix(key.Substring(Prefix.Length), new StandInRoute());
                }
            }
        }

        public WebRequest Create(Uri uri)
        {
            string address = uri.GetLeftPart(UriPartial.Authority);
            string standIn = Config.AppSettings[Prefix + address].Value;
            if (string.IsNullOrEmpty(standIn))
            {
                throw new WebException("No stand-in is set for " + address + " (setting " + Prefix + address + ")");
            }
            return WebRequest.CreateHttp(standIn.TrimEnd('/') + uri.PathAndQuery);
        }
    }
}
