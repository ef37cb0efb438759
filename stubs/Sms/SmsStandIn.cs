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
    public class SmsStandIn : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly List<JObject> messages = new List<JObject>();

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:5083/.</summary>
        public SmsStandIn(string prefix)
        {
            listener.Prefixes.Add(prefix);
            listener.Start();
            listener.BeginGetContext(Serve, null);
        }

        /// <summary>The messages received so far.</summary>
        public List<JObject> Messages
        {
            get { lock (messages) { return new List<JObject>(messages); } }
        }

        private void Serve(IAsyncResult result)
        {
            HttpListenerContext context;
            try { context = listener.EndGetContext(result); } catch (Exception) { return; }
            listener.BeginGetContext(Serve, null);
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
            byte[] body = Encoding.UTF8.GetBytes(answer);
            context.Response.ContentType = "application/json";
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }

        public void Dispose() => listener.Close();
    }
}
