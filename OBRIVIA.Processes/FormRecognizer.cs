/*
 * Sends documents to a form-recognition REST service through Azure Blob Storage, and manages
 * models and blobs there. GetJsonDocument takes the first file from a JSON array and uploads it as
 * a block blob signed with the storage account's shared key. It then builds a read URL for that
 * blob, asks the service to analyze the URL with the prebuilt layout model or a given model id,
 * polls the returned Operation-Location, and finally deletes the blob. Every HTTP call goes
 * through APIActions, which blocks until the response arrives. Every storage call signs its
 * request through GetSharedKey and GetSignFormat, so the headers sent and the headers signed must
 * stay in step. Results come back through the ref Response, whose Content holds the last body
 * received; failures land in Ret.LastException or are thrown as LocalizedException, depending on
 * the method.
 */
using RestSharp;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OBRIVIA.Objects;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;
using OBRIVIA.Interfaces.SignalR.Events;

namespace OBRIVIA
{
    /// <summary>
    /// Holds only static members and two nested name/value types, so it keeps no state between
    /// calls; configuration and results travel through parameters and the ref ProcessHelper and
    /// RestResponse arguments.
    /// </summary>
    public class FormRecognizer
    {
        /// <summary>
        /// Name/value pair that APIActions adds as a request header after its own Content-Type
        /// header, so a caller-supplied Content-Type is added on top of the default one.
        /// </summary>
        public class HeaderApi
        {
            private string _name;
            public string Name { get { return _name; } set { _name = value; } }
            private string _value;
            public string Value { get { return _value; } set { _value = value; } }
        }

        /// <summary>
        /// Request parameter whose Name doubles as a switch in APIActions: "application/json" sends
        /// Value as the raw body, "application/pdf" sends ValueBytes as the raw body, and any other
        /// name sends Name=Value as an ordinary parameter. ValueBytes is read only in the pdf case.
        /// </summary>
        public class ParamApi
        {
            private string _name;
            public string Name { get { return _name; } set { _name = value; } }
            private string _value;
            public string Value { get { return _value; } set { _value = value; } }
            private byte[] _valueBytes;
            public byte[] ValueBytes { get { return _valueBytes; } set { _valueBytes = value; } }
        }

        /// <summary>
        /// Reads the endpoint, subscription key, storage account, storage key and container from
        /// the client settings and hands them to GetJsonDocument. When the api version key is
        /// absent, the default constant is used, which makes the read methods take their v2.1
        /// routes. Ret.Success mirrors the result, and an exception escaping GetJsonDocument is
        /// stored in Ret rather than rethrown.
        /// </summary>
        public static bool CreateAndReadDocument(EntityObject Entity, ref ProcessHelper Ret, object Files, object ModelId, ref RestSharp.RestResponse Response)
        {
            var Endpoint = Config.AppSettings[AppSettingsData.TAG.key_FORMRECOGNIZER_ENDPOINT].Value;
            var SubscriptionKey = Config.AppSettings[AppSettingsData.TAG.key_FORMRECOGNIZER_SUBSCRIPTIONKEY].Value;
            var storageName = Config.AppSettings[AppSettingsData.TAG.key_FORMRECOGNIZER_STORAGENAME].Value;
            var storageKey = Config.AppSettings[AppSettingsData.TAG.key_FORMRECOGNIZER_STORAGEKEY].Value;
            var containerName = Config.AppSettings[AppSettingsData.TAG.key_FORMRECOGNIZER_CONTAINERNAME].Value;
            string apiVersion;
            if (!Config.AppSettings.Contains(AppSettingsData.TAG.key_FORMRECOGNIZER_APIVERSION))
                apiVersion = AppSettingsData.TAG.key_FORMRECOGNIZER_APIVERSION_DEFAULT;
            else
                apiVersion = Config.AppSettings[AppSettingsData.TAG.key_FORMRECOGNIZER_APIVERSION].Value;
            try
            {
                Ret.Success = GetJsonDocument(Files, ModelId, ref Response, Endpoint, SubscriptionKey, storageName, storageKey, containerName, apiVersion, ref Ret);
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
            }
            return Ret.Success;
        }

        /// <summary>
        /// Expects Files as the JSON text of an array whose entries carry FileName, FileExtension
        /// and FileContents (base64, optionally with a data-URL prefix). All five connection values
        /// must be non-blank. Otherwise a LocalizedException is raised and caught below, so the
        /// method returns false with Ret.LastException set instead of throwing. On success Response
        /// ends up holding the last analysis poll body: the upload writes Response first, the
        /// analysis then overwrites it, and the delete writes only its own variable.
        /// </summary>
        public static bool GetJsonDocument(object Files, object ModelId, ref RestSharp.RestResponse Response, string Endpoint, string SubscriptionKey, string storageName, string storageKey, string containerName, string apiVersion, ref ProcessHelper Ret)
        {
            // Stays empty until the upload succeeds; it is then the URL the recognition service
            // fetches the file from.
            string SasUrl = "";
            try
            {
                // Resolved once and used for both progress notifications sent to the current user.
                ISignalRProvider events = (ISignalRProvider)ServiceProvider.Provider.GetService(typeof(ISignalRProvider));
                // Any blank connection value skips straight to the "missing information" exception
                // at the end of this block.
                if (!(Util.IsBlank(Endpoint) || Util.IsBlank(SubscriptionKey) || Util.IsBlank(storageName) || Util.IsBlank(storageKey) || Util.IsBlank(containerName)))
                {
                    if (!Util.IsBlank(Files))
                    {
                        JsonSerializerSettings settings = new JsonSerializerSettings();
                        // The cast needs a JSON array; an object or scalar here throws
                        // InvalidCastException, which the catch below turns into a false result.
                        JArray FilesObject = (JArray)JsonConvert.DeserializeObject(Files.ToString(), settings);
                        var FileNameExtFinal = "";
                        var FileContentsLength = "";
                        // Set to 1 by the first non-blank entry, after which every later entry is
                        // skipped, so one call uploads and analyzes a single file. Example:
                        // entries [null, A, B] process only A.
                        int flag = 0;
                        Regex reg = new Regex(@"^.*?;base64,"); //Expresión para quitar tipo de multimedia al texto B64
                        for (int i = 0; i < FilesObject.Count; i++)
                        {
                            if (!Util.IsBlank(FilesObject[i]) && flag == 0)
                            {
                                flag++;
                                // Name and extension are joined as they are, so the extension must
                                // carry its own dot: "scan" + ".pdf" gives "scan.pdf". The result
                                // is the blob name, part of the read URL, and the notification's
                                // module value.
                                FileNameExtFinal = FilesObject[i]["FileName"].ToString() + FilesObject[i]["FileExtension"].ToString();
                                // Checked before any upload, so a rejected name never reaches
                                // storage.
                                if (!IsPlainBlobName(FileNameExtFinal))
                                    throw new LocalizedException("Nombre de archivo no válido: " + FileNameExtFinal, LocalizedException.SeverityTypes.Error);
                                // The lazy pattern removes everything up to the first ";base64,",
                                // so "data:application/pdf;base64,<data>" becomes "<data>", and
                                // text without that prefix passes unchanged. Text that is not
                                // valid base64 throws FormatException and the method returns
                                // false.
                                byte[] FileContents = Convert.FromBase64String(reg.Replace(FilesObject[i]["FileContents"].ToString(), string.Empty));
                                // Kept as a string because CreateFileInAzureStorage signs it as
                                // the Content-Length; it must equal the number of bytes actually
                                // sent.
                                FileContentsLength = FileContents.Length.ToString();
                                // First notification, with formType "createGet", goes out before
                                // the upload; the second, "analyze", goes out only when a ModelId
                                // is given.
                                EventHelper _event = new EventHelper(eEventClass.Push, eEventType.Notify);
                                Dictionary<string, object> details = new Dictionary<string, object>() { { "module", FileNameExtFinal }, { "formType", "createGet" }};
                                _event.sender = details;
                                _event.masterIdentity = "LINK-EVENT-SENDER-USER";
                                events.FireGenericUserEvent(_event, Ret.ConfToken.UserSecurity.UserName);
                                // CreateFileInAzureStorage returns true or throws, so a failed
                                // upload reaches the catch below rather than the else branch.
                                if (CreateFileInAzureStorage(FileContents, FileContentsLength, FileNameExtFinal, storageName, storageKey, containerName, ref Response))
                                {
                                    SasUrl = $"https://{storageName}.blob.core.windows.net/{containerName}/{FileNameExtFinal}{GetSASToken(storageKey, storageName, containerName, FileNameExtFinal)}";
                                    // Receives the delete response so that Response keeps the
                                    // analysis body for the caller.
                                    RestSharp.RestResponse responseFile = new RestSharp.RestResponse();
                                    // A blank ModelId selects the prebuilt layout analysis; any
                                    // other value is passed as the custom model id.
                                    if (!Util.IsBlank(ModelId))
                                    {
                                        EventHelper _event2 = new EventHelper(eEventClass.Push, eEventType.Notify);
                                        Dictionary<string, object> details2 = new Dictionary<string, object>() { { "module", FileNameExtFinal }, { "formType", "analyze" } };
                                        _event2.sender = details2;
                                        _event2.masterIdentity = "LINK-EVENT-SENDER-USER";
                                        events.FireGenericUserEvent(_event2, Ret.ConfToken.UserSecurity.UserName);
                                        if (!ReadDocumentWithModelId(Endpoint, SubscriptionKey, SasUrl, ModelId.ToString(), ref Response, apiVersion)) //If there's modelId
                                            return false;
                                        else
                                            DeleteFileInAzureStorage(storageName, storageKey, containerName, FileNameExtFinal, ref responseFile);
                                    }
                                    else
                                    {
                                        if (!ReadDocument(Endpoint, SubscriptionKey, SasUrl, ref Response, apiVersion)) //If there isn't any modeLid
                                            return false;
                                        else
                                            DeleteFileInAzureStorage(storageName, storageKey, containerName, FileNameExtFinal, ref responseFile);
                                    }
                                }
                                else
                                {
                                    return false;
                                }

                            }
                        }
                        // Also reached when the array is empty or every entry is blank; then
                        // nothing is uploaded, Response is untouched, and the result is still
                        // true.
                        return true;
                    }
                    // Reached when Files is blank.
                    throw new LocalizedException("No hay archivos a procesar.", LocalizedException.SeverityTypes.Error);
                }
                throw new LocalizedException("Falta información vital para la extracción del documento, validar en settings del cliente.", LocalizedException.SeverityTypes.Error);
            }
            catch (Exception e)
            {
                // Every failure above ends here, including the LocalizedExceptions and the
                // exceptions thrown by the read and storage methods. A failure after the upload
                // returns before DeleteFileInAzureStorage runs, so that blob stays in the
                // container.
                Ret.LastException = e;
                return false;
            }

        }

        /// <summary>
        /// The name goes unescaped into the blob URL path, the signed canonical resource and the
        /// read URL. A '/' or '\' would address a different path, '?' or '#' would end the path
        /// early, and "." or ".." would be taken as path segments. Example: "scan.pdf" passes,
        /// while "in/scan.pdf" and "a?b.pdf" fail.
        /// </summary>
        private static bool IsPlainBlobName(string name)
        {
            return !string.IsNullOrEmpty(name) && name != "." && name != ".." && name.IndexOfAny(new[] { '/', '\\', '?', '#' }) < 0;
        }

        #region Process
        /** Ejecutar ayuda de modelo **/
        public static bool HelpDemo(EntityObject Entity, ref ProcessHelper Ret, object Files, object ModelId = null)
        {
            // Runs the whole upload, analyze and delete cycle through CreateAndReadDocument. On
            // success it places a client script call carrying the result body in Ret.JSCode; on
            // failure it keeps the LastException the callee recorded.
            var Response = new RestSharp.RestResponse();
            try
            {
                if (CreateAndReadDocument(Entity, ref Ret, Files, ModelId, ref Response))
                {
                    if (!Util.IsBlank(Response))
                    {
                        // SerializeObject on the content string produces a quoted, escaped string
                        // literal, so the client callback receives raw JSON text and must parse
                        // it. Example: a body {"a":1} appears as "{\"a\":1}" inside the
                        // parentheses.
                        Ret.JSCode = "PostProcessController.CommitAndSelectFormRecognizerResult(" + JsonConvert.SerializeObject(Response.Content) + ");";
                    }
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = Ret.LastException;
                    return false;
                }
                // Also reached when Response is blank, in which case JSCode is left as it was.
                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.LastException = ex;
                Ret.LastException = ex;
                return false;
            }
        }
        #endregion
        #region Methods

        /** Métodos de uso frecuente**/
        public static RestResponse APIActions(string API_URL, List<HeaderApi> Headers, List<ParamApi> Params, string MethodType = "GET")
        {
            // Builds one RestSharp request for API_URL and blocks on ExecuteAsync(...).Result
            // until it completes. HTTP status is not checked here; each caller inspects StatusCode
            // or the response headers itself.
            var client = new RestClient(API_URL);
            var request = new RestSharp.RestRequest();
            // MethodType is compared case-sensitively. Any value other than POST, PUT, HEAD or
            // DELETE, including "post", falls back to GET.
            if (MethodType == "POST")
            {
                request.Method = RestSharp.Method.POST;
                request.AddHeader("Content-Type", "application/json");
            }
            else if (MethodType == "PUT")
            {
                request.Method = RestSharp.Method.PUT;
                // Only the blob upload uses PUT, so PUT gets application/pdf and every other verb
                // gets application/json. The storage methods sign these same values, so changing
                // either one breaks their signatures.
                request.AddHeader("Content-Type", "application/pdf");
            }
            else if (MethodType == "HEAD")
            {
                request.Method = RestSharp.Method.HEAD;
                request.AddHeader("Content-Type", "application/json");
            }
            else if (MethodType == "DELETE")
            {
                request.Method = RestSharp.Method.DELETE;
                request.AddHeader("Content-Type", "application/json");
            }
            else
            {
                request.Method = RestSharp.Method.GET;
                request.AddHeader("Content-Type", "application/json");
            }
            // Caller headers come after the default Content-Type, and the subscription key and
            // Shared Key Authorization headers arrive through this loop.
            foreach (HeaderApi hd in Headers)
            {

                request.AddHeader(hd.Name, hd.Value);
            }
            if (Params.ToString() != "[]")
            {
                // An empty list adds nothing, which is how the poll GETs and the storage reads
                // send no parameters.
                foreach (ParamApi pr in Params)
                {
                    if (pr.Name == "application/json")
                    {
                        request.AddParameter(pr.Name, pr.Value, RestSharp.ParameterType.RequestBody);
                    }
                    else if (pr.Name == "application/pdf")
                    {
                        request.AddParameter(pr.Name, pr.ValueBytes, RestSharp.ParameterType.RequestBody);
                    }
                    else
                    {
                        request.AddParameter(pr.Name, pr.Value);
                    }
                }
            }
            RestSharp.IRestResponse response = client.ExecuteAsync(request).Result;
            // The cast assumes RestSharp's concrete response type behind the interface.
            return (RestSharp.RestResponse)response;
        }
        /** Leer documento en base a modelo pre-diseñado **/
        public static bool ReadDocument(string EndPoint, string SubscriptionKey, string SasUrl, ref RestResponse Response, string apiVersion)
        {
            // Starts a prebuilt layout analysis of the document at SasUrl and polls it, leaving
            // the final poll body in Response. This method does not catch: a missing
            // Operation-Location throws, and the caller's catch records the exception.
            JObject obj;
            string operationLocation = "";
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            ParamApi parameter;
            // Empty list reused for every poll GET, so the polls send only the subscription key
            // header.
            List<ParamApi> param = new List<ParamApi>();
            var count = 0;
            header = new HeaderApi { Name = "Ocp-Apim-Subscription-Key", Value = SubscriptionKey };
            headers.Add(header);
            // A blank apiVersion or the default constant selects the v2.1 route, whose body field
            // is "source". Any other value selects the documentModels route with "urlSource" and
            // the api-version fixed in the query string. apiVersion only chooses the branch; its
            // own value is never sent.
            if (Util.IsBlank(apiVersion) || apiVersion == AppSettingsData.TAG.key_FORMRECOGNIZER_APIVERSION_DEFAULT)
            {
                // SasUrl is inserted into the JSON text as it is.
                parameter = new ParamApi { Name = "application/json", Value = "{\"source\":\"" + SasUrl + "\"}" };
                parameters.Add(parameter);
                Response = APIActions(EndPoint + "/formrecognizer/v2.1/layout/analyze", headers, parameters, "POST");
            }
            else
            {
                parameter = new ParamApi { Name = "application/json", Value = "{\"urlSource\":\"" + SasUrl + "\"}" };
                parameters.Add(parameter);
                Response = APIActions(EndPoint + "/formrecognizer/documentModels/prebuilt-layout:analyze?api-version=2022-08-31", headers, parameters, "POST");
            }
            // Every header is scanned and the last one named exactly "Operation-Location" wins.
            // The comparison is case-sensitive, so a header in another casing is not picked up.
            for (int i = 0; i <= Response.Headers.Count - 1; i++)
            {
                if (Response.Headers.ElementAt(i).Name.ToString() == "Operation-Location")
                {
                    operationLocation = (Response.Headers.ElementAt(i).Value).ToString();
                }
            }

            // A blank location means the POST did not start an operation; the response body goes
            // into the exception message for diagnosis.
            if (!Util.IsBlank(operationLocation))
            {
                JsonSerializerSettings settings = new JsonSerializerSettings();
                Response = APIActions(operationLocation, headers, param, "GET");
                // The body is deserialized, turned back into text and parsed as a JObject, so an
                // empty or non-object body throws here.
                obj = JObject.Parse((JsonConvert.DeserializeObject(Response.Content, settings)).ToString());
                // One GET runs at once, then at most 10 more, each after a 3-second sleep: 11 GETs
                // and about 30 seconds of waiting at most. The loop stops only on "succeeded" or
                // on that cap.
                while (((obj.GetValue("status")).ToString()) != "succeeded" && count < 10)
                {
                    count++;
                    Thread.Sleep(3000);
                    Response = APIActions(operationLocation, headers, param, "GET");
                    obj = JObject.Parse((JsonConvert.DeserializeObject(Response.Content, settings)).ToString());
                }
                // Returns true whatever the last status was, so callers have to read the status in
                // Response.Content.
                return true;
            }
            else
            {
                throw new LocalizedException("No existió una URI para la petición o algún mensaje de error en la api/Content de la response: " + Response.Content, LocalizedException.SeverityTypes.Error);
            }
        }

        /** Leer documento en base a modelo pre-diseñado y arrojar resultados en Ret**/
        public static bool ReadDocumentTypeInvoice(EntityObject Entity, ref ProcessHelper Ret, string EndPoint, string SubscriptionKey, string SasUrl, ref RestResponse Response, string apiVersion)
        {
            // Same flow as ReadDocument but with the prebuilt invoice model. Exceptions are caught
            // into Ret.LastException with a false result, and a completed poll sets Ret.Success.
            JObject obj;
            string operationLocation = "";
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            ParamApi parameter;
            List<ParamApi> param = new List<ParamApi>();
            var count = 0;
            try
            {
                header = new HeaderApi { Name = "Ocp-Apim-Subscription-Key", Value = SubscriptionKey };
                headers.Add(header);
                // Same branch rule as ReadDocument: a blank or default apiVersion picks the v2.1
                // invoice route, and any other value picks the documentModels route.
                if (Util.IsBlank(apiVersion) || apiVersion == AppSettingsData.TAG.key_FORMRECOGNIZER_APIVERSION_DEFAULT)
                {
                    parameter = new ParamApi { Name = "application/json", Value = "{\"source\":\"" + SasUrl + "\"}" };
                    parameters.Add(parameter);
                    Response = APIActions(EndPoint + "/formrecognizer/v2.1/prebuilt/invoice/analyze", headers, parameters, "POST");
                }
                else
                {
                    parameter = new ParamApi { Name = "application/json", Value = "{\"urlSource\":\"" + SasUrl + "\"}" };
                    parameters.Add(parameter);
                    Response = APIActions(EndPoint + "/formrecognizer/documentModels/prebuilt-invoice:analyze?api-version=2022-08-31", headers, parameters, "POST");
                }
                // Last exactly named Operation-Location header wins, as in ReadDocument.
                for (int i = 0; i <= Response.Headers.Count - 1; i++)
                {
                    if (Response.Headers.ElementAt(i).Name.ToString() == "Operation-Location")
                    {
                        operationLocation = (Response.Headers.ElementAt(i).Value).ToString();
                    }
                }

                if (!Util.IsBlank(operationLocation))
                {
                    JsonSerializerSettings settings = new JsonSerializerSettings();
                    Response = APIActions(operationLocation, headers, param, "GET");
                    obj = JObject.Parse((JsonConvert.DeserializeObject(Response.Content, settings)).ToString());
                    // Same cap as ReadDocument: up to 11 GETs with 3-second pauses, ending early
                    // only on "succeeded".
                    while (((obj.GetValue("status")).ToString()) != "succeeded" && count < 10)
                    {
                        count++;
                        Thread.Sleep(3000);
                        Response = APIActions(operationLocation, headers, param, "GET");
                        obj = JObject.Parse((JsonConvert.DeserializeObject(Response.Content, settings)).ToString());
                    }
                    Ret.Success = true;
                    return true;
                }
                else
                {
                    Ret.LastException = new LocalizedException("No existió una URI para la petición o algún mensaje de error en la api/Content de la response: " + Response.Content, LocalizedException.SeverityTypes.Error);
                    Ret.Success = false;
                    return true;
                }
            }
            catch (Exception ex)
            {
                Ret.LastException = ex;
                return false;
            }
        }

        /** Leer documento en base a modelo custom propio y detallado **/
        public static bool ReadDocumentWithModelId(string EndPoint, string SubscriptionKey, string SasUrl, string ModelId, ref RestResponse Response, string apiVersion)
        {
            // Same flow as ReadDocument, but the analysis uses the caller's model. ModelId is
            // placed into the path with string.Format and is not escaped, so "m1" on the v2.1
            // branch gives EndPoint + "/formrecognizer/v2.1/custom/models/m1/analyze". A missing
            // Operation-Location throws.
            JObject obj;
            string operationLocation = "";
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            ParamApi parameter;
            List<ParamApi> param = new List<ParamApi>();
            var count = 0;
            header = new HeaderApi { Name = "Ocp-Apim-Subscription-Key", Value = SubscriptionKey };
            headers.Add(header);
            // Same branch rule as the other read methods; the two routes differ in path shape and
            // in the body field name ("source" versus "urlSource").
            if (Util.IsBlank(apiVersion) || apiVersion == AppSettingsData.TAG.key_FORMRECOGNIZER_APIVERSION_DEFAULT)
            {
                parameter = new ParamApi { Name = "application/json", Value = "{\"source\":\"" + SasUrl + "\"}" };
                parameters.Add(parameter);
                Response = APIActions(EndPoint + string.Format("/formrecognizer/v2.1/custom/models/{0}/analyze", ModelId), headers, parameters, "POST");
            }
            else
            {
                parameter = new ParamApi { Name = "application/json", Value = "{\"urlSource\":\"" + SasUrl + "\"}" };
                parameters.Add(parameter);
                Response = APIActions(EndPoint + string.Format("/formrecognizer/documentModels/{0}:analyze?api-version=2022-08-31", ModelId), headers, parameters, "POST");
            }
            for (int i = 0; i <= Response.Headers.Count - 1; i++)
            {
                if (Response.Headers.ElementAt(i).Name.ToString() == "Operation-Location")
                {
                    operationLocation = (Response.Headers.ElementAt(i).Value).ToString();
                }
            }

            if (!Util.IsBlank(operationLocation))
            {
                JsonSerializerSettings settings = new JsonSerializerSettings();
                Response = APIActions(operationLocation, headers, param, "GET");
                obj = JObject.Parse((JsonConvert.DeserializeObject(Response.Content, settings)).ToString());
                // Polls as ReadDocument does and returns true once the loop ends, whatever the
                // final status.
                while (((obj.GetValue("status")).ToString()) != "succeeded" && count < 10)
                {
                    count++;
                    Thread.Sleep(3000);
                    Response = APIActions(operationLocation, headers, param, "GET");
                    obj = JObject.Parse((JsonConvert.DeserializeObject(Response.Content, settings)).ToString());
                }
                return true;
            }
            else
            {
                throw new LocalizedException("No existió una URI para la petición o algún mensaje de error en la api/Content de la response: " + Response.Content, LocalizedException.SeverityTypes.Error);
            }
        }

        /** Entrenar modelo **/
        public static bool TrainModel(EntityObject Entity, ref ProcessHelper Ret, string EndPoint, string SubscriptionKey, string SasUrl, ref RestResponse Response, string apiVersion, bool UseLabelFile = false)
        {
            // Starts a model build from the storage location at SasUrl, a container URL on the
            // newer route as its "containerUrl" field shows, and polls until the training is no
            // longer running. The outcome is reported through Ret.Success and Ret.LastException,
            // and no exception leaves the method.
            string operationLocation = "";
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            ParamApi parameter;
            List<ParamApi> param = new List<ParamApi>();
            var count = 0;
            try
            {
                header = new HeaderApi { Name = "Ocp-Apim-Subscription-Key", Value = SubscriptionKey };
                headers.Add(header);
                if (Util.IsBlank(apiVersion) || apiVersion == AppSettingsData.TAG.key_FORMRECOGNIZER_APIVERSION_DEFAULT)
                {
                    // UseLabelFile matters only on the v2.1 branch. When true, the body limits
                    // training to blobs under the literal prefix, subfolders included, and asks
                    // for label files; when false, the whole source is used.
                    if (UseLabelFile)
                    {
                        parameter = new ParamApi { Name = "application/json", Value = "{\"source\":\"" + SasUrl + "\",\"sourceFilter\":{\"prefix\":\"formA\",\"includeSubFolders\":true},\"useLabelFile\":true}" };
                    }
                    else
                    {
                        parameter = new ParamApi { Name = "application/json", Value = "{\"source\":\"" + SasUrl + "\"}" };
                    }
                    parameters.Add(parameter);
                    Response = APIActions(EndPoint + "/formrecognizer/v2.1/custom/train", headers, parameters, "POST");
                }
                else
                {
                    // On the newer route the description, model id and template build mode are
                    // fixed literals, so every call requests the same model id whatever the caller
                    // wants.
                    parameter = new ParamApi { Name = "application/json", Value = "{\"description\":\"Model RENRALOR\",\"modelId\":\"renralor-v43\",\"buildMode\":\"template\",\"azureBlobSource\":{\"containerUrl\":\"" + SasUrl + "\"}}" };
                    parameters.Add(parameter);
                    Response = APIActions(EndPoint + "/formrecognizer/documentModels:build?api-version=2022-08-31", headers, parameters, "POST");
                }
                // Last exactly named Operation-Location header wins, as in the read methods.
                for (int i = 0; i <= Response.Headers.Count - 1; i++)
                {
                    if (Response.Headers.ElementAt(i).Name.ToString() == "Operation-Location")
                    {
                        operationLocation = (Response.Headers.ElementAt(i).Value).ToString();
                    }
                }

                if (!Util.IsBlank(operationLocation))
                {
                    JsonSerializerSettings settings = new JsonSerializerSettings();
                    Response = APIActions(operationLocation, headers, param, "GET");
                    JObject obj = JObject.Parse((JsonConvert.DeserializeObject(Response.Content, settings)).ToString());
                    // Training is polled on the model's status (v2.1, modelInfo) or the build
                    // operation's, while it is still running, at most 10 more times. It succeeds
                    // only once the model is ready or the build has succeeded.
                    while (new[] { "creating", "notStarted", "running" }.Contains((string)(obj["status"] ?? obj["modelInfo"]?["status"])) && count < 10)
                    {
                        count++;
                        Thread.Sleep(3000);
                        Response = APIActions(operationLocation, headers, param, "GET");
                        obj = JObject.Parse((JsonConvert.DeserializeObject(Response.Content, settings)).ToString());
                    }
                    // Example: if the status is still "running" at the eleventh GET, the loop ends
                    // on the cap and the result is failure, with the body as the message. If
                    // neither status field exists, the cast yields null, the loop stops at once
                    // and the outcome is also failure.
                    Ret.Success = new[] { "ready", "succeeded" }.Contains((string)(obj["status"] ?? obj["modelInfo"]?["status"]));
                    if (!Ret.Success)
                        Ret.LastException = new LocalizedException(Response.Content, LocalizedException.SeverityTypes.Error);
                    return Ret.Success;
                }
                else
                {
                    // No location means no operation to poll, so the method fails without any GET.
                    Ret.LastException = new LocalizedException("No existió una URI para la petición o algún mensaje de error en la api/Content de la response: " + Response.Content, LocalizedException.SeverityTypes.Error);
                    Ret.Success = false;
                    return false;
                }
            }
            catch (Exception e)
            {
                Ret.LastException = e;
                return false;
            }
        }

        /** Obtener modelos**/
        public static bool GetListOfModels(EntityObject Entity, ref ProcessHelper Ret, string EndPoint, string SubscriptionKey, ref RestResponse Response, string apiVersion)
        {
            // A single GET with no polling that fetches the model list for the selected route.
            // Success means exactly status 200, and the list body stays in Response.Content either
            // way.
            List<HeaderApi> headers = new List<HeaderApi>();
            List<ParamApi> parameters = new List<ParamApi>();
            HeaderApi header;
            List<ParamApi> param = new List<ParamApi>();
            try
            {
                header = new HeaderApi { Name = "Ocp-Apim-Subscription-Key", Value = SubscriptionKey };
                headers.Add(header);
                if (Util.IsBlank(apiVersion) || apiVersion == AppSettingsData.TAG.key_FORMRECOGNIZER_APIVERSION_DEFAULT)
                {
                    Response = APIActions(EndPoint + "/formrecognizer/v2.1/custom/models", headers, param, "GET");
                }
                else
                {
                    Response = APIActions(EndPoint + "/formrecognizer/documentModels", headers, param, "GET");
                }
                // Converting the HttpStatusCode enum gives the numeric code (OK becomes 200), so
                // any other code, even another 2xx, counts as failure.
                if (Convert.ToInt32(Response.StatusCode) == 200)
                {
                    Ret.Success = true;
                    return true;
                }
                else
                {
                    Ret.LastException = new LocalizedException("No existió una URI para la petición", LocalizedException.SeverityTypes.Error);
                    Ret.Success = false;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Ret.LastException = ex;
                return false;
            }
        }
        #endregion
        #region Azure Store

        #region Azure Blobs

        /** Crear (cargar) archivos a Azure Storage **/
        public static bool CreateFileInAzureStorage(byte[] FileContents, string FileContentsLength, string FileName, string StorageName, string StorageKey, string ContainerName, ref RestResponse Response)
        {
            // Uploads FileContents as a block blob authorized with a Shared Key header. The method
            // returns true only on 201 and otherwise throws, so it never returns false.
            var dt = DateTime.Now.AddMonths(1);
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            ParamApi parameter;
            var blobName = FileName;
            var blobType = "BlockBlob";
            // The 'R' format gives the RFC1123 pattern ending in "GMT". The same variable feeds
            // both the x-ms-date header and the signed header block, which keeps the sent and
            // signed values equal.
            var releaseDate = dt.GetDateTimeFormats('R')[0];
            var version = "2011-08-18";
            // Canonical resource "/account/container/blob" with '&' written as "%26"; for account
            // "acct", container "docs" and blob "a&b.pdf" it is "/acct/docs/a%26b.pdf".
            var urlResource = "/" + StorageName + "/" + ContainerName + "/" + Regex.Replace(blobName, "&", "%26");
            // Signed x-ms headers, one "name:value" per line in alphabetical order, matching
            // exactly the x-ms headers added below. Adding or changing one means updating this
            // string in the same order.
            var heatherResource = $"x-ms-blob-type:{blobType}{System.Environment.NewLine}x-ms-date:{releaseDate}{System.Environment.NewLine}x-ms-version:{version}";
            header = new HeaderApi { Name = "x-ms-blob-type", Value = blobType };
            headers.Add(header);
            header = new HeaderApi { Name = "x-ms-date", Value = releaseDate };
            headers.Add(header);
            header = new HeaderApi { Name = "x-ms-version", Value = version };
            headers.Add(header);
            // APIActions also adds application/pdf for PUT, and the signature below uses that same
            // type.
            header = new HeaderApi { Name = "Content-Type", Value = "application/pdf" };
            headers.Add(header);
            // Signs the verb PUT, FileContentsLength as the length and application/pdf as the
            // type; for a 2048-byte file the length field is "2048".
            header = new HeaderApi { Name = "Authorization", Value = string.Format("SharedKey {0}:{1}", StorageName, GetSharedKey(StorageKey, "PUT", FileContentsLength, "application/pdf", heatherResource, urlResource)) };
            headers.Add(header);
            // The pdf-named parameter makes APIActions send the bytes as the raw request body.
            parameter = new ParamApi { Name = "application/pdf", ValueBytes = FileContents };
            parameters.Add(parameter);
            Response = APIActions(string.Format("https://{0}.blob.core.windows.net/{1}/{2}", StorageName, ContainerName, blobName), headers, parameters, "PUT");
            // Checks both the numeric code and the enum name; 201 is named Created, so the two
            // agree.
            if (Convert.ToInt32(Response.StatusCode) == 201)
            {
                if (Response.StatusCode.ToString() == "Created")
                {
                    return true;
                }
            }
            // Any other status throws with the blob name, and the storage error body stays in
            // Response.
            throw new LocalizedException("No existió una URI para la petición del Archivo: " + blobName, LocalizedException.SeverityTypes.Error);
        }

        /** Eliminar archivos de Azure Storage **/
        public static bool DeleteFileInAzureStorage(string StorageName, string StorageKey, string ContainerName, string FileName, ref RestResponse Response)
        {
            // Removes the blob together with its snapshots. The method returns true only on 202
            // and otherwise throws; GetJsonDocument calls it after a successful analysis.
            var dt = DateTime.Now.AddMonths(1);
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            var blobName = FileName;
            var releaseDate = dt.GetDateTimeFormats('R')[0];
            var version = "2011-08-18";
            var urlResource = "/" + StorageName + "/" + ContainerName + "/" + Regex.Replace(blobName, "&", "%26");
            // Signed headers in alphabetical order (date, delete-snapshots, version), matching the
            // three x-ms headers sent.
            var heatherResource = $"x-ms-date:{releaseDate}{System.Environment.NewLine}x-ms-delete-snapshots:include{System.Environment.NewLine}x-ms-version:{version}";
            header = new HeaderApi { Name = "x-ms-date", Value = releaseDate };
            headers.Add(header);
            header = new HeaderApi { Name = "x-ms-version", Value = version };
            headers.Add(header);
            header = new HeaderApi { Name = "x-ms-delete-snapshots", Value = "include" };
            headers.Add(header);
            // Signed with an empty length because DELETE carries no body, and with
            // application/json because that is the Content-Type APIActions sends for DELETE.
            header = new HeaderApi { Name = "Authorization", Value = string.Format("SharedKey {0}:{1}", StorageName, GetSharedKey(StorageKey, "DELETE", "", "application/json", heatherResource, urlResource)) };
            headers.Add(header);
            Response = APIActions(string.Format("https://{0}.blob.core.windows.net/{1}/{2}", StorageName, ContainerName, blobName), headers, parameters, "DELETE");
            if (Convert.ToInt32(Response.StatusCode) == 202)
            {
                if (Response.StatusCode.ToString() == "Accepted")
                {
                    return true;
                }
            }
            throw new LocalizedException("No existió una URI para la petición del Archivo: " + blobName, LocalizedException.SeverityTypes.Error);
        }

        /** Obtener archivos de la Container de Azure Storage **/
        public static bool GetFilesOfAzureStorage(EntityObject Entity, ref ProcessHelper Ret, string StorageName, string StorageKey, string ContainerName, ref RestResponse Response)
        {
            // Lists the blobs of one container; the listing body is left in Response.Content, and
            // only status 200 counts as success.
            var dt = DateTime.Now.AddMonths(1);
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            try
            {
                var releaseDate = dt.GetDateTimeFormats('R')[0];
                var version = "2011-08-18";
                // For a query, the canonical resource lists each parameter as "name:value" on its
                // own line in alphabetical order, so comp comes before restype even though the URL
                // has them the other way round. Example: "/acct/docs", then "comp:list", then
                // "restype:container".
                var urlResource = "/" + StorageName + "/" + ContainerName + System.Environment.NewLine + "comp:list" + System.Environment.NewLine + "restype:container";
                var heatherResource = $"x-ms-date:{releaseDate}{System.Environment.NewLine}x-ms-version:{version}";
                header = new HeaderApi { Name = "x-ms-date", Value = releaseDate };
                headers.Add(header);
                header = new HeaderApi { Name = "x-ms-version", Value = version };
                headers.Add(header);
                // GET with no body, so the length is empty and the type is the application/json
                // that APIActions adds for GET.
                header = new HeaderApi { Name = "Authorization", Value = string.Format("SharedKey {0}:{1}", StorageName, GetSharedKey(StorageKey, "GET", "", "application/json", heatherResource, urlResource)) };
                headers.Add(header);
                Response = APIActions(string.Format("https://{0}.blob.core.windows.net/{1}?restype=container&comp=list", StorageName, ContainerName), headers, parameters, "GET");
                if (Convert.ToInt32(Response.StatusCode) == 200)
                {
                    Ret.Success = true;
                    return true;
                }
                else
                {
                    Ret.LastException = new LocalizedException("No hay archivos a procesar.", LocalizedException.SeverityTypes.Error);
                    Ret.Success = false;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }
        #endregion

        #region Azure Containers
        /** Obtener containers de la Cuenta/Name de Azure Storage **/
        public static bool GetContainersOfAzureStorage(EntityObject Entity, ref ProcessHelper Ret, string StorageName, string StorageKey, ref RestResponse Response)
        {
            // Lists the containers of the storage account; the listing body is left in
            // Response.Content, and only status 200 counts as success.
            var dt = DateTime.Now.AddMonths(1);
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            try
            {
                var releaseDate = dt.GetDateTimeFormats('R')[0];
                var version = "2011-08-18";
                // The account-level resource keeps a trailing "/" after the account name before
                // the query line, giving "/acct/" and then "comp:list".
                var urlResource = "/" + StorageName + "/" + System.Environment.NewLine + "comp:list";
                var heatherResource = $"x-ms-date:{releaseDate}{System.Environment.NewLine}x-ms-version:{version}";
                header = new HeaderApi { Name = "x-ms-date", Value = releaseDate };
                headers.Add(header);
                header = new HeaderApi { Name = "x-ms-version", Value = version };
                headers.Add(header);
                header = new HeaderApi { Name = "Authorization", Value = string.Format("SharedKey {0}:{1}", StorageName, GetSharedKey(StorageKey, "GET", "", "application/json", heatherResource, urlResource)) };
                headers.Add(header);
                // The URL has no container segment, matching the account-level canonical resource
                // above.
                Response = APIActions(string.Format("https://{0}.blob.core.windows.net?comp=list", StorageName), headers, parameters, "GET");
                if (Convert.ToInt32(Response.StatusCode) == 200)
                {
                    Ret.Success = true;
                    return true;
                }
                else
                {
                    Ret.LastException = new LocalizedException("No existió una URI.", LocalizedException.SeverityTypes.Error);
                    Ret.Success = false;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }
        #endregion

        #region Azure Archivo
        /** Obtener información de un archivo de Azure Storage **/
        public static bool GetFileOfAzureStorage(EntityObject Entity, ref ProcessHelper Ret, string StorageName, string StorageKey, string ContainerName, string BlobName, ref RestResponse Response, bool BlobData = false)
        {
            // Reads one blob. BlobData true downloads its content with GET; false sends HEAD,
            // which returns only headers and properties.
            var dt = DateTime.Now.AddMonths(1);
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            // The same verb is both signed and sent, so the two cannot drift apart.
            var typeRequest = BlobData ? "GET" : "HEAD";
            try
            {
                var blobType = "BlockBlob";
                var releaseDate = dt.GetDateTimeFormats('R')[0];
                var version = "2011-08-18";
                // Same '&' to "%26" rule as the upload, so a name such as "a&b.pdf" is signed as
                // "a%26b.pdf".
                var urlResource = "/" + StorageName + "/" + ContainerName + "/" + Regex.Replace(BlobName, "&", "%26");
                var heatherResource = $"x-ms-blob-type:{blobType}{System.Environment.NewLine}x-ms-date:{releaseDate}{System.Environment.NewLine}x-ms-version:{version}";
                header = new HeaderApi { Name = "x-ms-blob-type", Value = blobType };
                headers.Add(header);
                header = new HeaderApi { Name = "x-ms-date", Value = releaseDate };
                headers.Add(header);
                header = new HeaderApi { Name = "x-ms-version", Value = version };
                headers.Add(header);
                header = new HeaderApi { Name = "Authorization", Value = string.Format("SharedKey {0}:{1}", StorageName, GetSharedKey(StorageKey, typeRequest, "", "application/json", heatherResource, urlResource)) };
                headers.Add(header);
                Response = APIActions(string.Format("https://{0}.blob.core.windows.net/{1}/{2}", StorageName, ContainerName, BlobName), headers, parameters, typeRequest);
                // Both GET and HEAD answer 200 on success.
                if (Convert.ToInt32(Response.StatusCode) == 200)
                {
                    Ret.Success = true;
                    return true;
                }
                else
                {
                    Ret.LastException = new LocalizedException("No existió una URI.", LocalizedException.SeverityTypes.Error);
                    Ret.Success = false;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }
        #endregion

        #region Steps
        /** Codigo para convertir APIKey --> primer step para auth **/
        public static string GetSharedKey(string StorageKey, string Method, string ContentLength, string ContentType, string HeaderResource, string UrlResource)
        {
            // Decodes StorageKey from base64 into the HMAC key, hashes the UTF-8 string to sign
            // with HMAC-SHA256 and returns the base64 digest. Callers place it in "SharedKey
            // account:signature". A key that is not base64 throws FormatException.
            string stringToSign = GetSignFormat(Method, ContentLength, ContentType, HeaderResource, UrlResource);
            using (HMACSHA256 hmac = new HMACSHA256 { Key = Convert.FromBase64String(StorageKey) })
            {
                //Generar hash/clave para Azure
                return Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(stringToSign)));
            }
        }

        /** Preparar información para firmar a Azure - Se requiere el formato exacto **/
        public static string GetSignFormat(string Method, object ContentLength, object ContentType, string HeaderResource, string UrlResource)
        {
            // Lays out the string to sign one field per line: verb, two blank fields, content
            // length, one blank, content type, six blank fields, then the canonical headers and
            // the canonical resource. A blank length or type becomes an empty line, so every field
            // keeps its position. Example: PUT, "2048" and "application/pdf" give PUT, two empty
            // lines, 2048, an empty line, application/pdf, six empty lines, then headers and
            // resource. The service builds the same string, and any difference makes the signature
            // mismatch.
            return Method + System.Environment.NewLine + System.Environment.NewLine + System.Environment.NewLine +
            (Util.IsBlank(ContentLength) ? "" : ContentLength.ToString()) + System.Environment.NewLine + System.Environment.NewLine +
            (Util.IsBlank(ContentType) ? "" : ContentType.ToString()) + System.Environment.NewLine + System.Environment.NewLine +
            System.Environment.NewLine + System.Environment.NewLine + System.Environment.NewLine + System.Environment.NewLine + System.Environment.NewLine +
            (Util.IsBlank(HeaderResource) ? "" : HeaderResource.ToString()) + System.Environment.NewLine + UrlResource;
        }

        /** Codigo para convertir el Storage y Container en Sas token **/
        public static string GetSASToken(string StorageKey, string StorageAccount, string ContainerName, string BlobName)
        {
            // Builds the query string that GetJsonDocument appends to a blob URL: read permission
            // (sp=r), start at the current time, expiry one day later, HTTPS only and blob scope
            // (sr=b). The result starts with "?", so it is appended directly after the blob name.
            var startdateTime = DateTime.Now;
            var enddateTime = DateTime.Now.AddDays(1);
            var version = "2011-08-18";
            return string.Format("?sp=r&st={0}&se={1}&spr=https&sv={2}&sr=b&sig=<SAS_SIGNATURE>", startdateTime.ToString("yyyy-MM-ddTHH:mm:ssZ"), enddateTime.ToString("yyyy-MM-ddTHH:mm:ssZ"), version);
        }
        #endregion
        #endregion
    }
}
