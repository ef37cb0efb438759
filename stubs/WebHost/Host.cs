// Part of the IIS stand-in: lives in the app domain that ApplicationHost.CreateApplicationHost makes
// and runs each request through HttpRuntime.ProcessRequest.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace OBRIVIA.Stubs.WebHost
{
    [Serializable]
    public class RequestData
    {
        public string Method, Path, RawUrl, Query, HttpVersion, RemoteAddress;
        public int RemotePort, LocalPort;
        public List<string[]> Headers = new List<string[]>();
        public byte[] Body;

        public static RequestData From(HttpListenerRequest r, int port)
        {
            var data = new RequestData
            {
                Method = r.HttpMethod,
                Path = Uri.UnescapeDataString(r.Url.AbsolutePath),
                RawUrl = r.RawUrl,
                Query = r.Url.Query.TrimStart('?'),
                HttpVersion = "HTTP/" + r.ProtocolVersion,
                RemoteAddress = r.RemoteEndPoint.Address.ToString(),
                RemotePort = r.RemoteEndPoint.Port,
                LocalPort = port,
            };
            foreach (string name in r.Headers.AllKeys)
                data.Headers.Add(new[] { name, r.Headers[name] });
            var body = new MemoryStream();
            if (r.HasEntityBody) r.InputStream.CopyTo(body);
            data.Body = body.ToArray();
            return data;
        }
    }

    [Serializable]
    public class ResponseData
    {
        public int Status = 200;
        public string StatusDescription = "OK";
        public List<string[]> Headers = new List<string[]>();
        public MemoryStream Body = new MemoryStream();
    }

    public class Host : MarshalByRefObject
    {
        // Lives as long as the process: no remoting lease.
        public override object InitializeLifetimeService() => null;

        // IIS lets the requests in flight end before it recycles the application; ASP.NET under Mono unloads
        // the domain at once (web.config, Global.asax or bin/ changed). So the unloading waits here for the
        // requests that this domain runs (up to 90 s, IIS's shutdownTimeout), and one that comes meanwhile is
        // refused as by an unloaded domain, for which the launcher makes a new one.
        static int running;
        static readonly System.Reflection.PropertyInfo unloading = typeof(HttpRuntime).GetProperty("DomainUnloading", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);

        public Host()
        {
            AppDomain.CurrentDomain.DomainUnload += (sender, e) => SpinWait.SpinUntil(() => running == 0, 90000);
        }

        public ResponseData ProcessRequest(RequestData request)
        {
            if ((bool)unloading.GetValue(null))
                throw new AppDomainUnloadedException();
            Interlocked.Increment(ref running);
            try
            {
                var worker = new WorkerRequest(request);
                HttpRuntime.ProcessRequest(worker);
                // The whole response is buffered in memory and handed back only once ASP.NET
                // signals the end, so Response.Flush sends nothing early, unlike IIS, which
                // streams flushed output to the client.
                worker.Done.WaitOne();
                return worker.Response;
            }
            finally
            {
                Interlocked.Decrement(ref running);
            }
        }
    }

    class WorkerRequest : SimpleWorkerRequest
    {
        readonly RequestData request;
        public readonly ResponseData Response = new ResponseData();
        public readonly ManualResetEvent Done = new ManualResetEvent(false);

        public WorkerRequest(RequestData request) : base(request.Path.TrimStart('/'), request.Query, TextWriter.Null)
        {
            this.request = request;
        }

        public override string GetHttpVerbName() => request.Method;
        public override string GetHttpVersion() => request.HttpVersion;
        public override string GetUriPath() => request.Path;
        public override string GetFilePath() => request.Path;
        /// <summary>
        /// Path info is always empty and GetFilePath returns the whole path, so /page.aspx/extra is
        /// not split into a file path and path info as IIS splits it.
        /// </summary>
        public override string GetPathInfo() => "";
        public override string GetRawUrl() => request.RawUrl;
        public override string GetRemoteAddress() => request.RemoteAddress;
        public override int GetRemotePort() => request.RemotePort;
        public override int GetLocalPort() => request.LocalPort;
        public override string GetServerName() => "127.0.0.1";

        string Header(string name) => request.Headers.FirstOrDefault(h => h[0].Equals(name, StringComparison.OrdinalIgnoreCase))?[1];

        public override string GetKnownRequestHeader(int index) => Header(GetKnownRequestHeaderName(index));

        public override string GetUnknownRequestHeader(string name) => Header(name);

        public override string[][] GetUnknownRequestHeaders() =>
            request.Headers.Where(h => GetKnownRequestHeaderIndex(h[0]) < 0).ToArray();

        public override byte[] GetPreloadedEntityBody() => request.Body;
        public override int GetPreloadedEntityBodyLength() => request.Body.Length;
        public override int GetTotalEntityBodyLength() => request.Body.Length;
        public override bool IsEntireEntityBodyIsPreloaded() => true;
        public override int ReadEntityBody(byte[] buffer, int size) => 0;

        public override void SendStatus(int statusCode, string statusDescription)
        {
            Response.Status = statusCode;
            Response.StatusDescription = statusDescription;
        }

        public override void SendKnownResponseHeader(int index, string value) =>
            Response.Headers.Add(new[] { GetKnownResponseHeaderName(index), value });

        public override void SendUnknownResponseHeader(string name, string value) =>
            Response.Headers.Add(new[] { name, value });

        public override void SendResponseFromMemory(byte[] data, int length) => Response.Body.Write(data, 0, length);

        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (var file = File.OpenRead(filename))
                SendFromStream(file, offset, length);
        }

        public override void SendResponseFromFile(IntPtr handle, long offset, long length)
        {
            using (var file = new FileStream(new Microsoft.Win32.SafeHandles.SafeFileHandle(handle, false), FileAccess.Read))
                SendFromStream(file, offset, length);
        }

        void SendFromStream(Stream file, long offset, long length)
        {
            if (length < 0) length = file.Length - offset;
            file.Seek(offset, SeekOrigin.Begin);
            var buffer = new byte[length];
            var read = file.Read(buffer, 0, buffer.Length);
            Response.Body.Write(buffer, 0, read);
        }

        public override void EndOfRequest() => Done.Set();

        // A request that ASP.NET answers by itself (an error at the application's start, 503) only closes the connection.
        public override void CloseConnection() => Done.Set();
    }
}
