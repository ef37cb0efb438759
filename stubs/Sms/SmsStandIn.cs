// Stand-in for an SMS gateway, which can't be had here: an HttpListener on 127.0.0.1 that records each
// message POSTed to it as JSON {"to", "text"} (a message without "to" is refused with 400) and lists the
// recorded messages back on GET, in the order received.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.Stubs.Sms
{
    public class SmsStandIn : ListenerStandIn
    {
        private readonly List<JObject> messages = new List<JObject>();

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:5083/.</summary>
        public SmsStandIn(string prefix)
        {
            Listen(prefix);
        }

        /// <summary>The messages received so far.</summary>
        public List<JObject> Messages
        {
            get { lock (messages) { return new List<JObject>(messages); } }
        }

        protected override void Answer(HttpListenerContext context)
        {
            string answer;
            if (context.Request.HttpMethod == "POST")
            {
                JObject message;
                using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                {
                    message = JObject.Parse(reader.ReadToEnd());
                }
                if (string.IsNullOrWhiteSpace((string)message["to"]))
                {
                    context.Response.StatusCode = 400;
                    answer = "{\"error\": \"no recipient\"}";
                }
                else
                {
                    lock (messages) { messages.Add(message); }
                    answer = "{\"status\": \"recorded\"}";
                }
            }
            else
            {
                answer = new JArray(Messages).ToString();
            }
            Reply(context.Response, "application/json", answer);
        }
    }
}
