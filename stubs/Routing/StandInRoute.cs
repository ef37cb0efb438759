// Routes the requests that the code sends to an outside service's fixed address (an https URL written in
// the code, e.g. https://api.sendinblue.com) to that service's stand-in on this machine. The config file
// registers it for the address (<system.net><webRequestModules>); the setting "StandIn:" + the address
// gives the stand-in's base URL, before which the request's path and query go.
using System;
using System.Net;

namespace OBRIVIA.Stubs.Routing
{
    public class StandInRoute : IWebRequestCreate
    {
        public WebRequest Create(Uri uri)
        {
            string address = uri.GetLeftPart(UriPartial.Authority);
            string standIn = Config.AppSettings["StandIn:" + address].Value;
            if (string.IsNullOrEmpty(standIn))
            {
                throw new WebException("No stand-in is set for " + address + " (setting StandIn:" + address + ")");
            }
            return WebRequest.CreateHttp(standIn.TrimEnd('/') + uri.PathAndQuery);
        }
    }
}
