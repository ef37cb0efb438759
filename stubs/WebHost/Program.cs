// Stand-in for IIS (Debian's xsp4 does not start on this Mono): serves an ASP.NET application
// folder through System.Web.Hosting.ApplicationHost over an HttpListener on 127.0.0.1.
// Usage: mono OBRIVIA.WebHost.exe <physical folder of the web app> <port>
using System;
using System.IO;
using System.Net;
using System.Reflection;
using System.Threading;
using System.Web.Hosting;

namespace OBRIVIA.Stubs.WebHost
{
    public static class Program
    {
        static string folder;
        static Host host;

        public static void Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: mono OBRIVIA.WebHost.exe <physical folder of the web app> <port>");
                Environment.Exit(2);
            }
            folder = Path.GetFullPath(args[0]).TrimEnd('/') + "/";
            var port = int.Parse(args[1]);

            // CreateApplicationHost loads the host type in the new domain from the app's bin/ folder.
            var exe = Assembly.GetExecutingAssembly().Location;
            var inBin = Path.Combine(folder, "bin", Path.GetFileName(exe));
            if (Path.GetFullPath(exe) != Path.GetFullPath(inBin))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(inBin));
                File.Copy(exe, inBin, true);
            }
            host = (Host)ApplicationHost.CreateApplicationHost(typeof(Host), "/", folder);

            var prefix = "http://127.0.0.1:" + port + "/";
            var listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            listener.Start();
            Console.WriteLine("Listening on " + prefix);
            while (true)
            {
                var context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Serve(context, port));
            }
        }

        // ASP.NET unloads the app's domain when web.config, Global.asax or bin/ change, as IIS
        // recycles it: then a new one is made.
        static ResponseData Process(RequestData request)
        {
            var current = host;
            try { return current.ProcessRequest(request); }
            catch (AppDomainUnloadedException) { }
            lock (typeof(Program))
                if (host == current)
                    host = (Host)ApplicationHost.CreateApplicationHost(typeof(Host), "/", folder);
            return host.ProcessRequest(request);
        }

        static void Serve(HttpListenerContext context, int port)
        {
            var response = context.Response;
            try
            {
                var reply = Process(RequestData.From(context.Request, port));
                response.StatusCode = reply.Status;
                response.StatusDescription = reply.StatusDescription;
                foreach (var h in reply.Headers)
                {
                    if (h[0].Equals("Content-Length", StringComparison.OrdinalIgnoreCase)) continue;
                    if (h[0].Equals("Content-Type", StringComparison.OrdinalIgnoreCase)) response.ContentType = h[1];
                    else response.Headers.Add(h[0], h[1]);
                }
                var body = reply.Body.ToArray();
                response.ContentLength64 = body.Length;
                response.OutputStream.Write(body, 0, body.Length);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e);
                try { response.StatusCode = 500; } catch { }
            }
            finally
            {
                try { response.Close(); } catch { }
            }
        }
    }
}
