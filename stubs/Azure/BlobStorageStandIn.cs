// Stand-in for Azure Blob Storage, which can't be reached here: an HttpListener on 127.0.0.1 that keeps, in
// memory, each account's containers and their blobs (content and type). The code's blob address
// https://{account}.blob.core.windows.net reaches it as /{account} (stubs/Routing). It serves the calls of
// OBRIVIA.Processes' FormRecognizer: PUT, HEAD, GET and DELETE of a blob, the list of a container's blobs
// (?restype=container&comp=list) and of the account's containers (?comp=list). A request must carry a
// SharedKey authorization naming the account; a container is made by the first blob put in it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace OBRIVIA.Stubs.Azure
{
    public class BlobStorageStandIn : ListenerStandIn
    {
        private readonly Dictionary<string, Blob> blobs = new Dictionary<string, Blob>();

        private class Blob
        {
            public byte[] Content;
            public string ContentType;
            public DateTime Modified;
        }

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:5091/.</summary>
        public BlobStorageStandIn(string prefix)
        {
            Listen(prefix);
        }

        /// <summary>The content of the blob account/container/name, or null.</summary>
        public byte[] Read(string account, string container, string name)
        {
            lock (blobs) { return blobs.TryGetValue(account + "/" + container + "/" + name, out var blob) ? blob.Content : null; }
        }

        /// <summary>The names of the blobs of account/container whose names start with prefix.</summary>
        public List<string> Names(string account, string container, string prefix = "")
        {
            string start = account + "/" + container + "/";
            lock (blobs) { return blobs.Keys.Where(k => k.StartsWith(start + prefix)).Select(k => k.Substring(start.Length)).ToList(); }
        }

        protected override void Answer(HttpListenerContext context)
        {
            var request = context.Request;
            var response = context.Response;
            var body = new MemoryStream();
            request.InputStream.CopyTo(body);
            string[] path = Uri.UnescapeDataString(request.Url.AbsolutePath).Trim('/').Split(new[] { '/' }, 3);
            byte[] answer = null;
            lock (blobs)
            {
                // This stub checks only that the header starts with the account's name and never
                // verifies the signature after the colon, unlike Azure, which recomputes the key's
                // HMAC and rejects a wrong one with 403.
                if (!(request.Headers["Authorization"] ?? "").StartsWith("SharedKey " + path[0] + ":"))
                {
                    response.StatusCode = 403;
                    answer = Error("AuthenticationFailed", "The request is not signed with the account's shared key.");
                }
                else if (path.Length == 1 && request.QueryString["comp"] == "list")
                {
                    answer = List("Containers", blobs.Keys.Where(k => k.StartsWith(path[0] + "/")).Select(k => k.Split('/')[1]).Distinct()
                        .Select(c => new XElement("Container", new XElement("Name", c))));
                }
                else if (path.Length == 2 && request.QueryString["comp"] == "list")
                {
                    // This stub ignores the prefix query parameter and lists every blob of the
                    // container, whereas Azure filters the list by it.
                    var names = Names(path[0], path[1]);
                    // Here a container exists only while it holds a blob, so listing an empty
                    // container gives 404, whereas Azure returns an empty list for an existing
                    // container.
                    if (names.Count == 0)
                    {
                        response.StatusCode = 404;
                        answer = Error("ContainerNotFound", "The specified container does not exist.");
                    }
                    else
                    {
                        answer = List("Blobs", names.Select(n => blobs[path[0] + "/" + path[1] + "/" + n] is var b ? new XElement("Blob", new XElement("Name", n),
                            new XElement("Properties", new XElement("Last-Modified", b.Modified.ToString("R")), new XElement("Content-Length", b.Content.Length),
                            new XElement("Content-Type", b.ContentType), new XElement("BlobType", "BlockBlob"))) : null));
                    }
                }
                else if (path.Length < 3)
                {
                    response.StatusCode = 400;
                    answer = Error("InvalidUri", "The requested URI does not represent any resource on the server.");
                }
                else if (request.HttpMethod == "PUT")
                {
                    if (request.Headers["x-ms-blob-type"] != "BlockBlob")
                    {
                        response.StatusCode = 400;
                        answer = Error("MissingRequiredHeader", "x-ms-blob-type must be BlockBlob.");
                    }
                    else
                    {
                        // A PUT into a container that has not been made succeeds here, whereas
                        // Azure answers 404 ContainerNotFound.
                        blobs[string.Join("/", path)] = new Blob { Content = body.ToArray(), ContentType = request.ContentType ?? "application/octet-stream", Modified = DateTime.UtcNow };
                        response.StatusCode = 201;
                    }
                }
                else if (!blobs.TryGetValue(string.Join("/", path), out var blob))
                {
                    response.StatusCode = 404;
                    answer = request.HttpMethod == "HEAD" ? null : Error("BlobNotFound", "The specified blob does not exist.");
                }
                else if (request.HttpMethod == "DELETE")
                {
                    blobs.Remove(string.Join("/", path));
                    response.StatusCode = 202;
                }
                else
                {
                    response.ContentType = blob.ContentType;
                    response.AddHeader("x-ms-blob-type", "BlockBlob");
                    response.AddHeader("Last-Modified", blob.Modified.ToString("R"));
                    if (request.HttpMethod == "HEAD")
                    {
                        response.ContentLength64 = blob.Content.Length;
                    }
                    else
                    {
                        answer = blob.Content;
                    }
                }
            }
            if (answer != null)
            {
                response.OutputStream.Write(answer, 0, answer.Length);
            }
            response.Close();
        }

        private static byte[] List(string name, IEnumerable<XElement> items)
        {
            return Encoding.UTF8.GetBytes(new XDocument(new XElement("EnumerationResults", new XElement(name, items))).ToString());
        }

        private static byte[] Error(string code, string message)
        {
            return Encoding.UTF8.GetBytes(new XElement("Error", new XElement("Code", code), new XElement("Message", message)).ToString());
        }
    }
}
