// The common part of the HTTP stand-ins (Graph, RSS, add-on market, SMS, Sendinblue, Azure, push, Google
// Translate): an HttpListener on a 127.0.0.1 prefix that hands each request to the stand-in's Answer.
using System;
using System.Net;
using System.Text;

namespace OBRIVIA.Stubs
{
    public abstract class ListenerStandIn : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();

        /// <summary>Starts listening on the prefix, e.g. http://127.0.0.1:5081/.</summary>
        protected void Listen(string prefix)
        {
            listener.Prefixes.Add(prefix);
            listener.Start();
            listener.BeginGetContext(Serve, null);
        }

        private void Serve(IAsyncResult result)
        {
            HttpListenerContext context;
            try { context = listener.EndGetContext(result); } catch (Exception) { return; }
            listener.BeginGetContext(Serve, null);
            Answer(context);
        }

        /// <summary>Answers one request and closes its response.</summary>
        protected abstract void Answer(HttpListenerContext context);

        /// <summary>Writes the text as UTF-8 with its content type and closes the response.</summary>
        protected static void Reply(HttpListenerResponse response, string contentType, string text)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            response.ContentType = contentType;
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.Close();
        }

        public void Dispose() => listener.Close();
    }
}
