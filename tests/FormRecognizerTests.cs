/*
 * Runs the FormRecognizer processes through Process.ExecProcessChain against local HTTP listeners
 * for blob storage and the recognizer. Both listeners are started once per class and disposed at
 * class cleanup. Each test logs in and registers a fresh InMemorySignalRProvider so that events
 * can be read per user. Run pairs its arguments into name/value parameters, and Upload writes a
 * blob directly through CreateFileInAzureStorage. Train uploads a document under a prefix, trains
 * a model on the container and returns the model's id. The tests then read the RestResponse that a
 * process leaves in Data["Response"], and check storage directly to see which blobs were kept or
 * deleted.
 */
using System.Linq;
using System.Text;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Newtonsoft.Json.Linq;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Processing;
using OBRIVIA.Stubs.Azure;
using OBRIVIA.Stubs.Routing;
using OBRIVIA.Stubs.SignalR;
using OBRIVIA.Utilities.General;
using RestSharp;

namespace OBRIVIA.Tests
{
    /// <summary>
    /// FormRecognizer's processes (db/96_outside.sql) through Process.ExecProcessChain, against the Blob
    /// Storage and Form Recognizer stand-ins at the addresses of tests/App.config.
    /// </summary>
    [TestClass]
    public class FormRecognizerTests
    {
        /// <summary>
        /// This is the account key used with the account name obrivia on every storage call,
        /// whether made through Upload or passed as the StorageKey process parameter.
        /// </summary>
        private const string Key = "c3RhbmQtaW4ta2V5";
        private const string Endpoint = "http://127.0.0.1:5192";
        /// <summary>
        /// This is the SAS URL of the whole container and is used for training; the single-blob
        /// reads build their own SAS URL that names the blob.
        /// </summary>
        private const string Container = "https://obrivia.blob.core.windows.net/documents?sp=rl";
        /// <summary>
        /// These are static because class initialisation and cleanup are static. All tests share
        /// them, so each test uses its own blob names or prefixes.
        /// </summary>
        private static BlobStorageStandIn storage;
        private static FormRecognizerStandIn recognizer;
        private InMemorySignalRProvider signalR;

        [ClassInitialize]
        public static void StartStandIns(TestContext context)
        {
            StandInRoute.Register();
            storage = new BlobStorageStandIn("http://127.0.0.1:5191/");
            // The recognizer is given the storage object so it reads the same blobs that the tests
            // upload.
            recognizer = new FormRecognizerStandIn(Endpoint + "/", storage);
        }

        [ClassCleanup]
        public static void StopStandIns()
        {
            // They are disposed in reverse order of creation, recognizer first, because it was
            // built on the storage object.
            recognizer.Dispose();
            storage.Dispose();
        }

        [TestInitialize]
        public void LogIn()
        {
            Session.LogIn("admin");
            signalR = new InMemorySignalRProvider();
            // Each test registers its own provider, and that provider's Events are what the
            // assertions read.
            ServiceProvider.Provider.AddService(typeof(ISignalRProvider), signalR);
        }

        internal static ProcessManager.ProcessHelper Run(string process, params object[] namesAndValues)
        {
            // namesAndValues alternates names and values: ("A", 1, "B", 2) yields the two pairs
            // A=1 and B=2. A trailing unpaired item is dropped by the integer division.
            var values = Enumerable.Range(0, namesAndValues.Length / 2).Select(i => new KeyValuePairs((string)namesAndValues[2 * i], namesAndValues[2 * i + 1])).ToArray();
            return UI.Process.ExecProcessChain(process, null, null, values);
        }

        private static JObject Content(ProcessManager.ProcessHelper ret) => JObject.Parse(((RestResponse)ret.Data["Response"]).Content);

        private static void Upload(string name, string text)
        {
            var response = new RestResponse();
            var bytes = Encoding.UTF8.GetBytes(text);
            // The length is passed as text, and the response filled through ref is not looked at.
            FormRecognizer.CreateFileInAzureStorage(bytes, bytes.Length.ToString(), name, "obrivia", Key, "documents", ref response);
        }

        private static string Train(string prefix)
        {
            Upload(prefix + "/one.txt", "Vendor: ACME\nTotal: 10");
            // With an empty apiVersion the training result carries the new model's id under
            // modelInfo.modelId, which is returned below.
            var ret = Run("FormRecognizer_TrainModel", "EndPoint", Endpoint, "SubscriptionKey", "k", "SasUrl", Container, "apiVersion", "", "UseLabelFile", false);
            return (string)Content(ret)["modelInfo"]["modelId"];
        }

        [TestMethod]
        public void HelpDemoAnalysesTheFirstFileWithTheModelThenDeletesItsBlob()
        {
            string model = Train("demo");
            // The PDF text escapes its parentheses as \( and \), and the expected vendor value
            // shows they come back unescaped. Notes is not one of the model's fields, so it is
            // expected to be absent. FileContents here carries a data URI prefix.
            string files = new JArray(new JObject { ["FileName"] = "invoice 7", ["FileExtension"] = ".pdf",
                ["FileContents"] = "data:application/pdf;base64," + System.Convert.ToBase64String(Encoding.UTF8.GetBytes("%PDF-1.4 BT (Vendor: Bolt \\(Spain\\)) Tj (Total: 42) Tj (Notes: x) Tj ET")) }, null).ToString();

            var ret = Run("FormRecognizer_HelpDemo", "Files", files, "ModelId", model);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            StringAssert.StartsWith(ret.JSCode, "PostProcessController.CommitAndSelectFormRecognizerResult(");
            // JSCode is a call whose single argument is a JSON string literal. The text after the
            // first "(" has its trailing ";" and ")" trimmed and is parsed as a string, and that
            // string is then parsed as the result object.
            var fields = JObject.Parse((string)JToken.Parse(ret.JSCode.Substring(ret.JSCode.IndexOf('(') + 1).TrimEnd(';', ')')))["analyzeResult"]["documentResults"][0]["fields"];
            Assert.AreEqual("Bolt (Spain)|42|", $"{fields["Vendor"]?["valueString"]}|{fields["Total"]?["valueString"]}|{fields["Notes"]}");
            // The blob is named from FileName plus FileExtension, here "invoice 7.pdf", and is
            // removed once the analysis finishes.
            Assert.IsNull(storage.Read("obrivia", "documents", "invoice 7.pdf"), "deleted after the analysis");
            // Each event's sender is a dictionary carrying formType, and createGet is expected to
            // come before analyze.
            CollectionAssert.AreEqual(new[] { "createGet", "analyze" }, signalR.Events("admin").Select(e => ((System.Collections.Generic.Dictionary<string, object>)e.sender)["formType"]).ToArray());
        }

        [TestMethod]
        public void CreateAndReadDocumentWithoutAModelReadsTheLayoutAndWithAnUnknownModelFailsLeavingTheBlob()
        {
            // The name has a space and a non-ASCII letter, and FileContents is bare Base64 with no
            // data URI prefix.
            string files = "[{\"FileName\":\"plain año\",\"FileExtension\":\".txt\",\"FileContents\":\"" + System.Convert.ToBase64String(Encoding.UTF8.GetBytes("Total: 1")) + "\"}]";

            // Without ModelId the document is read with the layout model; the same file is then
            // sent again with a ModelId that does not exist.
            var read = Run("FormRecognizer_CreateAndReadDocument", "Files", files, "Response", null);
            var unknown = Run("FormRecognizer_CreateAndReadDocument", "Files", files, "ModelId", "nomodel", "Response", null);

            Assert.IsTrue(read.Success, read.LastException?.Message);
            Assert.AreEqual("prebuilt-layout", (string)Content(read)["analyzeResult"]["documentResults"][0]["docType"]);
            Assert.IsFalse(unknown.Success);
            // The recognizer's error text is kept in Response even though the process failed.
            StringAssert.Contains(((RestResponse)unknown.Data["Response"]).Content, "Model with 'id=nomodel' not found.");
            Assert.IsNotNull(storage.Read("obrivia", "documents", "plain año.txt"), "the blob stays when the analysis fails");
        }

        [TestMethod]
        public void GetJsonDocumentWithoutAllSettingsOrWithAnInvalidNameReadsNothing()
        {
            string files = "[{\"FileName\":\"a/b\",\"FileExtension\":\".txt\",\"FileContents\":\"QQ==\"}]";

            // Omitting a container name is enough to make the run fail.
            Assert.IsFalse(Run("FormRecognizer_GetJsonDocument", "Files", files, "Endpoint", Endpoint, "SubscriptionKey", "k", "storageName", "obrivia", "storageKey", Key, "containerName", "").Success);
            var invalid = Run("FormRecognizer_GetJsonDocument", "Files", files, "Endpoint", Endpoint, "SubscriptionKey", "k", "storageName", "obrivia", "storageKey", Key, "containerName", "documents");
            Assert.IsFalse(invalid.Success);
            // The message shows the name with its extension appended.
            Assert.AreEqual("Nombre de archivo no válido: a/b.txt", invalid.LastException?.Message, "the cause is kept");
            // No blob was written for the rejected name.
            Assert.IsFalse(storage.Names("obrivia", "documents").Any(n => n.Contains("b.txt")));
        }

        [TestMethod]
        public void ReadDocumentWithoutAModelReadsTheLayout()
        {
            Upload("read-nomodel.txt", "Total: 3");

            // With apiVersion 2022-08-31 the result has analyzeResult.modelId and
            // documents[].fields[].content. An empty apiVersion instead gives documentResults with
            // valueString.
            var ret = Run("FormRecognizer_ReadDocument", "EndPoint", Endpoint, "SubscriptionKey", "k", "SasUrl", "https://obrivia.blob.core.windows.net/documents/read-nomodel.txt?sp=r", "apiVersion", "2022-08-31");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("prebuilt-layout 3", $"{Content(ret)["analyzeResult"]["modelId"]} {Content(ret)["analyzeResult"]["documents"][0]["fields"]["Total"]["content"]}");
        }

        [TestMethod]
        public void ReadDocumentTypeInvoiceGivesEveryFieldOfTheDocument()
        {
            Upload("inv.txt", "Invoice Id: F-1\nAmount Due: 99");

            var ret = Run("FormRecognizer_ReadDocumentTypeInvoice", "EndPoint", Endpoint, "SubscriptionKey", "k", "SasUrl", "https://obrivia.blob.core.windows.net/documents/inv.txt?sp=r&sig=x", "apiVersion", "");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            var result = Content(ret)["analyzeResult"]["documentResults"][0];
            Assert.AreEqual("prebuilt-invoice F-1 99", $"{result["docType"]} {result["fields"]["Invoice Id"]["valueString"]} {result["fields"]["Amount Due"]["valueString"]}");
            // The same blob read with 2022-08-31 gives the newer shape, with the model id at
            // analyzeResult.modelId.
            var v3 = Run("FormRecognizer_ReadDocumentTypeInvoice", "EndPoint", Endpoint, "SubscriptionKey", "k", "SasUrl", "https://obrivia.blob.core.windows.net/documents/inv.txt?sp=r&sig=x", "apiVersion", "2022-08-31");
            Assert.AreEqual("prebuilt-invoice", (string)Content(v3)["analyzeResult"]["modelId"]);
            // none.txt is never uploaded.
            var missing = Run("FormRecognizer_ReadDocumentTypeInvoice", "EndPoint", Endpoint, "SubscriptionKey", "k", "SasUrl", "https://obrivia.blob.core.windows.net/documents/none.txt?sp=r", "apiVersion", "");
            Assert.IsFalse(missing.Success, "a missing blob is an error");
        }

        [TestMethod]
        public void ReadDocumentWithModelIdOnTheDocumentModelsRouteGivesTheModelsFields()
        {
            // The model is trained with an empty apiVersion but analysed through the 2022-08-31
            // route, and it still gives its fields there.
            string model = Train("v3");
            // Other was not in the training document, which held only Vendor and Total.
            Upload("v3doc.txt", "Vendor: Zeta\nOther: 1");

            var ret = Run("FormRecognizer_ReadDocumentWithModelId", "EndPoint", Endpoint, "SubscriptionKey", "k", "SasUrl", "https://obrivia.blob.core.windows.net/documents/v3doc.txt?sp=r", "ModelId", model, "apiVersion", "2022-08-31", "Response", null);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            var fields = (JObject)Content(ret)["analyzeResult"]["documents"][0]["fields"];
            Assert.AreEqual("Zeta", (string)fields["Vendor"]["content"]);
            Assert.IsFalse(fields.ContainsKey("Other"), "only the model's fields");
        }

        [TestMethod]
        public void TrainModelWithTheLabelFileTakesTheFormADocumentsAndTheBuildRouteBuildsTheModel()
        {
            // Only the formA document is expected to shape the labelled model. Its field names
            // come back in order, and other/2.txt's Unrelated field is absent.
            Upload("formA/1.txt", "Date: 1/1\nClient: C");
            Upload("other/2.txt", "Unrelated: u");

            var ret = Run("FormRecognizer_TrainModel", "EndPoint", Endpoint, "SubscriptionKey", "k", "SasUrl", Container, "apiVersion", "", "UseLabelFile", true);
            // Without UseLabelFile and with 2022-08-31 the build route is used, and only its
            // success is checked.
            var build = Run("FormRecognizer_TrainModel", "EndPoint", Endpoint, "SubscriptionKey", "k", "SasUrl", Container, "apiVersion", "2022-08-31");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            CollectionAssert.AreEqual(new[] { "Date", "Client" }, Content(ret)["trainResult"]["fields"].Select(f => (string)f["fieldName"]).ToArray());
            Assert.IsTrue(build.Success, build.LastException?.Message);
        }

        [TestMethod]
        public void GetListOfModelsListsTheTrainedModels()
        {
            string model = Train("list");

            var ret = Run("FormRecognizer_GetListOfModels", "EndPoint", Endpoint, "SubscriptionKey", "k", "apiVersion", "");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The list may also hold models trained by other tests, so the check looks for this id
            // among them.
            Assert.IsTrue(Content(ret)["modelList"].Any(m => (string)m["modelId"] == model));
        }

        [TestMethod]
        public void CreateFileInAzureStorageStoresTheBlob()
        {
            // FileContents is Base64 and FileContentsLength is its decoded byte count. The stored
            // bytes are expected to read "Hello", matching the length 5.
            var ret = Run("FormRecognizer_CreateFileInAzureStorage", "FileContents", "SGVsbG8=", "FileContentsLength", "5", "FileName", "hello.pdf",
                "StorageName", "obrivia", "StorageKey", Key, "ContainerName", "documents");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("Hello", Encoding.UTF8.GetString(storage.Read("obrivia", "documents", "hello.pdf")));
        }

        [TestMethod]
        public void DeleteFileInAzureStorageRemovesTheBlobAndFailsOnAMissingOne()
        {
            Upload("gone.txt", "x");

            var ret = Run("FormRecognizer_DeleteFileInAzureStorage", "StorageName", "obrivia", "StorageKey", Key, "ContainerName", "documents", "FileName", "gone.txt");
            // Deleting the same blob a second time is expected to fail because it no longer
            // exists.
            var again = Run("FormRecognizer_DeleteFileInAzureStorage", "StorageName", "obrivia", "StorageKey", Key, "ContainerName", "documents", "FileName", "gone.txt");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.IsNull(storage.Read("obrivia", "documents", "gone.txt"));
            Assert.IsFalse(again.Success);
        }

        [TestMethod]
        public void GetFilesOfAzureStorageListsTheContainersBlobsAndFailsOnAnUnknownContainer()
        {
            Upload("listed.txt", "x");

            var ret = Run("FormRecognizer_GetFilesOfAzureStorage", "StorageName", "obrivia", "StorageKey", Key, "ContainerName", "documents");
            // A container that nothing was uploaded to is expected to fail rather than return an
            // empty list.
            var none = Run("FormRecognizer_GetFilesOfAzureStorage", "StorageName", "obrivia", "StorageKey", Key, "ContainerName", "nothing");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            StringAssert.Contains(((RestResponse)ret.Data["Response"]).Content, "<Name>listed.txt</Name>");
            Assert.IsFalse(none.Success);
        }

        [TestMethod]
        public void GetContainersOfAzureStorageListsTheAccountsContainers()
        {
            Upload("c.txt", "x");

            var ret = Run("FormRecognizer_GetContainersOfAzureStorage", "StorageName", "obrivia", "StorageKey", Key);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The content is the account's container list as XML.
            StringAssert.Contains(((RestResponse)ret.Data["Response"]).Content, "<Name>documents</Name>");
        }

        [TestMethod]
        public void GetFileOfAzureStorageReadsTheBlobOrItsPropertiesOnly()
        {
            Upload("read.txt", "content");

            // With BlobData true the content is returned. Without it only the properties are
            // fetched and the content is empty, which gives "content|".
            var data = Run("FormRecognizer_GetFileOfAzureStorage", "StorageName", "obrivia", "StorageKey", Key, "ContainerName", "documents", "BlobName", "read.txt", "BlobData", true);
            var head = Run("FormRecognizer_GetFileOfAzureStorage", "StorageName", "obrivia", "StorageKey", Key, "ContainerName", "documents", "BlobName", "read.txt");

            Assert.IsTrue(data.Success && head.Success);
            Assert.AreEqual("content|", ((RestResponse)data.Data["Response"]).Content + "|" + ((RestResponse)head.Data["Response"]).Content);
        }
    }
}
