// Stand-in for Azure Form Recognizer, which can't be reached here: an HttpListener on 127.0.0.1 (the
// endpoint setting points at it) that analyses the documents it is pointed at in the Blob Storage stand-in:
// it reads a document's text (a PDF's text strings, else its lines) and takes each "Name: Value" line as a
// field. Training a model on a container keeps the field names of its documents; a custom model's analysis
// gives those fields, a prebuilt model's gives every field. It serves the routes OBRIVIA.Processes' FormRecognizer calls,
// v2.1 (custom/train, custom/models, custom/models/{id}/analyze, prebuilt/invoice/analyze, layout/analyze) and
// documentModels (list, {id}:analyze, :build), each POST answering 202 with an Operation-Location to poll.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.Stubs.Azure
{
    /// <summary>
    /// Answers each request under one lock on the models, so the model and operation tables are
    /// shared safely across requests. A request must carry a subscription key. A GET is served from
    /// the stored operations and model lists. A POST goes to Post, which either builds an analysis
    /// result from the blob's "Name: Value" lines or records a model trained on a container. In
    /// both cases Post stores the finished operation under a new path, which a later GET of that
    /// path returns.
    /// </summary>
    public class FormRecognizerStandIn : ListenerStandIn
    {
        private readonly BlobStorageStandIn storage;
        private readonly Dictionary<string, JObject> models = new Dictionary<string, JObject>();
        private readonly Dictionary<string, JObject> operations = new Dictionary<string, JObject>();

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:5092/, reading documents from storage.</summary>
        public FormRecognizerStandIn(string prefix, BlobStorageStandIn storage)
        {
            this.storage = storage;
            Listen(prefix);
        }

        protected override void Answer(HttpListenerContext context)
        {
            var request = context.Request;
            string body = new StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd();
            string path = Uri.UnescapeDataString(request.Url.AbsolutePath).TrimEnd('/');
            string v3 = request.QueryString["api-version"];
            KeyValuePair<int, JToken> answer;
            try
            {
                lock (models)
                {
                    // Any non-empty key is accepted here, while the real service also refuses,
                    // with 401, a key that is not valid for the resource.
                    if (string.IsNullOrEmpty(request.Headers["Ocp-Apim-Subscription-Key"])) answer = Error(401, "401", "Access denied due to missing subscription key.");
                    else if (request.HttpMethod == "GET" && operations.TryGetValue(path, out var operation)) answer = new KeyValuePair<int, JToken>(200, operation);
                    else if (request.HttpMethod == "GET" && path == "/formrecognizer/v2.1/custom/models")
                        answer = new KeyValuePair<int, JToken>(200, new JObject { ["summary"] = new JObject { ["count"] = models.Count }, ["modelList"] = new JArray(models.Values.Select(m => m["modelInfo"])) });
                    else if (request.HttpMethod == "GET" && path == "/formrecognizer/documentModels")
                        answer = new KeyValuePair<int, JToken>(200, new JObject { ["value"] = new JArray(models.Values.Select(m => m["modelInfo"])) });
                    else if (request.HttpMethod != "POST") answer = Error(404, "404", "Resource not found");
                    else answer = Post(path, v3, JObject.Parse(body), request.Url.GetLeftPart(UriPartial.Authority), context.Response);
                }
            }
            catch (Exception e)
            {
                answer = Error(400, "InvalidRequest", e.Message);
            }
            context.Response.StatusCode = answer.Key;
            Reply(context.Response, "application/json", answer.Value?.ToString() ?? "");
        }

        private KeyValuePair<int, JToken> Post(string path, string v3, JObject body, string endpoint, HttpListenerResponse response)
        {
            Match analyze = Regex.Match(path, @"^/formrecognizer/(?:v2\.1/custom/models/(?<model>[^/]+)/analyze|v2\.1/(?:prebuilt/)?(?<prebuilt>invoice|layout)/analyze|documentModels/(?<model>[^/:]+):analyze)$");
            string operationPath;
            JObject operation;
            if (analyze.Success)
            {
                string modelId = analyze.Groups["prebuilt"].Success ? "prebuilt-" + analyze.Groups["prebuilt"].Value : analyze.Groups["model"].Value;
                models.TryGetValue(modelId, out var model);
                if (model == null && !modelId.StartsWith("prebuilt-")) return Error(404, "1022", "Model with 'id=" + modelId + "' not found.");
                var fields = Fields(Document((string)(body["source"] ?? body["urlSource"])));
                var known = model?["trainResult"]["fields"].Select(f => (string)f["fieldName"]).ToList() ?? fields.Keys.ToList();
                var values = new JObject();
                foreach (string name in known)
                {
                    string value = fields.TryGetValue(name, out var v) ? v : null;
                    values[name] = value == null ? null : new JObject { ["type"] = "string", ["valueString"] = value, [v3 == null ? "text" : "content"] = value, ["confidence"] = 1.0 };
                }
                string docType = model == null ? modelId : (v3 == null ? "custom:" : "") + modelId;
                operationPath = (v3 == null ? analyze.Value.Replace("/analyze", "") : "/formrecognizer/documentModels/" + modelId) + "/analyzeResults/" + Guid.NewGuid().ToString("N");
                string content = string.Join("\n", fields.Select(f => f.Key + ": " + f.Value));
                // The operation is stored as succeeded at once, so the first poll gets the result,
                // where the real service may first answer notStarted or running. Every field is
                // typed string with confidence 1.0, unlike the real service, which gives typed
                // values and varying confidence.
                operation = v3 == null
                    ? new JObject { ["status"] = "succeeded", ["createdDateTime"] = Now(), ["lastUpdatedDateTime"] = Now(), ["analyzeResult"] = new JObject {
                        ["version"] = "2.1.0", ["readResults"] = new JArray(new JObject { ["page"] = 1, ["lines"] = new JArray(fields.Select(f => new JObject { ["text"] = f.Key + ": " + f.Value })) }),
                        ["documentResults"] = new JArray(new JObject { ["docType"] = docType, ["modelId"] = modelId, ["fields"] = values }) } }
                    : new JObject { ["status"] = "succeeded", ["createdDateTime"] = Now(), ["lastUpdatedDateTime"] = Now(), ["analyzeResult"] = new JObject {
                        ["apiVersion"] = v3, ["modelId"] = modelId, ["content"] = content,
                        ["documents"] = new JArray(new JObject { ["docType"] = docType, ["fields"] = values }) } };
            }
            else if (path == "/formrecognizer/v2.1/custom/train" || path == "/formrecognizer/documentModels:build")
            {
                string container = (string)(body["source"] ?? body["azureBlobSource"]?["containerUrl"]);
                string modelId = (string)body["modelId"] ?? Guid.NewGuid().ToString();
                if (models.ContainsKey(modelId)) return Error(409, "ModelExists", "A model with id " + modelId + " already exists.");
                var blob = Parse(container);
                var documents = storage.Names(blob[0], blob[1], (string)body["sourceFilter"]?["prefix"] ?? "");
                if (documents.Count == 0) return Error(400, "2014", "No valid blobs found in the specified Azure blob container.");
                var fieldNames = documents.SelectMany(d => Fields(storage.Read(blob[0], blob[1], d)).Keys).Distinct().ToList();
                var info = new JObject { ["modelId"] = modelId, ["status"] = "ready", ["description"] = body["description"], ["createdDateTime"] = Now(), ["lastUpdatedDateTime"] = Now() };
                // The model is ready as soon as the request is answered and counts every training
                // document as one page, whereas real training takes time and reports the true page
                // count.
                models[modelId] = operation = new JObject { ["modelInfo"] = info,
                    ["trainResult"] = new JObject { ["trainingDocuments"] = new JArray(documents.Select(d => new JObject { ["documentName"] = d, ["pages"] = 1, ["status"] = "succeeded" })),
                        ["fields"] = new JArray(fieldNames.Select(f => new JObject { ["fieldName"] = f })) } };
                operationPath = v3 == null ? "/formrecognizer/v2.1/custom/models/" + modelId : "/formrecognizer/operations/" + Guid.NewGuid().ToString("N");
                if (v3 != null) operation = new JObject { ["status"] = "succeeded", ["result"] = info };
            }
            else
            {
                return Error(404, "404", "Resource not found");
            }
            operations[operationPath] = operation;
            response.AddHeader("Operation-Location", endpoint + operationPath + (v3 == null ? "" : "?api-version=" + v3));
            return new KeyValuePair<int, JToken>(202, null);
        }

        /// <summary>The document at a blob URL (https://{account}.blob.core.windows.net/{container}/{name}?...).</summary>
        private byte[] Document(string url)
        {
            var blob = Parse(url);
            return (blob.Length == 3 ? storage.Read(blob[0], blob[1], blob[2]) : null) ?? throw new ArgumentException("Could not download the file from the given URL.");
        }

        /// <summary>Account, container and blob name of a blob URL.</summary>
        private static string[] Parse(string url)
        {
            string address = Regex.Replace(url ?? "", "^https?://", "").Split('?')[0];
            var parts = address.Split(new[] { '/' }, 3);
            return new[] { parts[0].Split('.')[0] }.Concat(parts.Skip(1).Select(Uri.UnescapeDataString)).ToArray();
        }

        /// <summary>The "Name: Value" lines of a document's text, by name.</summary>
        private static Dictionary<string, string> Fields(byte[] document)
        {
            string text = Encoding.UTF8.GetString(document);
            if (text.StartsWith("%PDF"))
            {
                text = string.Join("\n", Regex.Matches(text, @"\(((?:\\.|[^\\)])*)\)\s*Tj").Cast<Match>().Select(m => Regex.Replace(m.Groups[1].Value, @"\\(.)", "$1")));
            }
            var fields = new Dictionary<string, string>();
            foreach (Match line in Regex.Matches(text, @"^\s*([^:\r\n]+?)\s*:\s*(.*?)\s*$", RegexOptions.Multiline))
            {
                fields[line.Groups[1].Value] = line.Groups[2].Value;
            }
            return fields;
        }

        private static string Now() => DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ");

        private static KeyValuePair<int, JToken> Error(int status, string code, string message)
        {
            return new KeyValuePair<int, JToken>(status, new JObject { ["error"] = new JObject { ["code"] = code, ["message"] = message } });
        }
    }
}
