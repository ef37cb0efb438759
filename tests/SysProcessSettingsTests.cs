using System;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Caching;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Stubs.GoogleTranslate;
using OBRIVIA.UI;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    /// <summary>SysProcess.Settings.cs's jobs (db/93_sysprocess.sql, rows in tests/test_data.sql), each run by its process row.</summary>
    [TestClass]
    public class SysProcessSettingsTests
    {

        /// <summary>
        /// Shared by every test in the class: it is created once in Start and disposed once in
        /// Stop, not per test.
        /// </summary>
        private static TranslateStandIn translate;

        [ClassInitialize]
        public static void Start(TestContext context)
        {
            // Started before any test so that mail sent by sysSendSelectedDocuments ends up as
            // .eml files in MailPickup.Folder, where the last test reads it.
            MailPickup.Start();
            translate = new TranslateStandIn("http://127.0.0.1:18094/");
            // These entries are what the translation tests expect back; for example, Hello in es
            // gives the Hola asserted in TranslateTextToGivesTheTranslation.
            translate.AddTranslation("Hello", "es", "Hola");
            // Only Save gets fr and de entries, and Close gets none, which the TranslateTo test
            // relies on when it expects Close to stay as it is in de.
            translate.AddTranslation("Save", "fr", "Enregistrer");
            translate.AddTranslation("Save", "de", "Speichern");
        }

        [ClassCleanup]
        public static void Stop() => translate.Dispose();

        /// <summary>
        /// Returns the raw scalar, and tests compare it with Assert.AreEqual, so its type matters:
        /// a count is compared with the int 2 or 0, and a bit column with the bool false.
        /// </summary>
        private static object Value(string sql) => new DataManager("CORE").GetValue(sql);

        /// <summary>
        /// Passes the entity (null when the process needs none) and the pairs to run; values goes
        /// by ref so a process can write back into it, but this wrapper drops the updated array.
        /// </summary>
        private static ProcessManager.ProcessHelper Run(string processName, IEntity entity, params KeyValuePairs[] values)
            => new ProcessManager(processName, GlobalVars.ConfToken).run(entity, ref values);

        [TestMethod]
        public void UpdateQuickSettingKeepsTheSettingOfTheProperty()
        {
            Session.LogIn("admin");

            // The setting is keyed by ObjectName, PropertyName and SettingName, the same three
            // columns the assertion below filters on.
            var ret = Run("sysUpdateQuickSetting", null, new KeyValuePairs("ObjectName", "sysTestProject"), new KeyValuePairs("PropertyName", "Name"),
                new KeyValuePairs("SettingName", "Visible"), new KeyValuePairs("BitValue", false), new KeyValuePairs("IsBoolean", true));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual(false, Value("select BitValue from sysQuickSetting where ObjectName = 'sysTestProject' and PropertyName = 'Name' and SettingName = 'Visible'"));
        }

        [TestMethod]
        public void ReloadCacheClearsTheCachesAndKeepsTheUserLoggedIn()
        {
            Session.LogIn("admin");
            // Seeds a cache entry so the null check after the run can only pass if the process
            // cleared it.
            MyCache.AddItem("sp3", "cached", -1);

            var ret = Run("sysReloadCache", null);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("Cache Cleared", ret.SuccessMessage);
            Assert.IsNull(MyCache.GetItem("sp3"));
            // Clearing the caches must not drop the configuration token the logged-in session
            // uses.
            Assert.IsNotNull(GlobalVars.ConfToken);
        }

        [TestMethod]
        public void ReloadQuietCacheClearsTheCachesSilently()
        {
            Session.LogIn("admin");
            MyCache.AddItem("sp3q", "cached", -1);

            var ret = Run("sysReloadQuietCache", null);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // Unlike sysReloadCache, which returns "Cache Cleared", the quiet variant leaves
            // SuccessMessage null.
            Assert.IsNull(ret.SuccessMessage);
            Assert.IsNull(MyCache.GetItem("sp3q"));
        }

        [TestMethod]
        public void SetTelemetryStoresTheValueAndAsksToReload()
        {
            Session.LogIn("admin");

            // The apostrophe checks quoting: the value is stored unchanged, but inside the
            // single-quoted askYesNo argument in JSCode it has to appear escaped as \'.
            var ret = Run("sysSetTelemetry", null, new KeyValuePairs("Value", "Off's"));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("Off's", Value("select SettingValue from Settings where SettingName = 'Telemetry'"));
            StringAssert.Contains(ret.JSCode, "askYesNo('Off\\'s'");
        }

        [TestMethod]
        public void UpdateContextVarSetsTheSessionsVariable()
        {
            var confToken = Session.LogIn("admin");

            var ret = Run("sysUpdateContextVar", null, new KeyValuePairs("contextName", "Company"), new KeyValuePairs("Value", "001"));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // ParseDefaultVars replaces {Company} with the value the process set on this token, so
            // "select {Company}" becomes "select 001".
            Assert.AreEqual("select 001", confToken.UserSecurity.ParseDefaultVars("select {Company}"));
            // In the JS, the context name and the value are joined with the ||| separator.
            StringAssert.Contains(ret.JSCode, "'Company|||'+'001'");
        }

        [TestMethod]
        public void SetDbDevelopModeLogsTheLoginThenStopsAtTheLicenceCheck()
        {
            Session.LogIn("admin");
            // The process needs an ICurrent service, and TestCurrent is registered for it here.
            ServiceProvider.Provider.AddService(typeof(ICurrent), new TestCurrent());
            // Empties the login log so the row asserted below can only come from this run.
            new DataManager("CORE").ExecuteSql("delete from _xSys_LogLogin");

            var ret = Run("sysSetDbDevelopMode", null, new KeyValuePairs("IdUser", "42"));

            // The process writes its login log row and only then fails on the licence lookup, so
            // the test asserts both the failure and the row.
            Assert.IsFalse(ret.Success);
            StringAssert.StartsWith(ret.LastException.Message, "No licence value at ");
            // The row is found by its login name and DevelopMode 1, and its Culture column holds
            // the IdUser passed in, 42.
            Assert.AreEqual("42", Value("select Culture from _xSys_LogLogin where Login = 'ReportViewer' and DevelopMode = 1"));
        }

        [TestMethod]
        public void CloneObjectCopiesTheObjectWithWhatIsAskedAndOpensIt()
        {
            var confToken = Session.LogIn("admin");
            // Removes clones left by earlier runs so the new object and collection names are free.
            new DataManager("CORE").ExecuteSql("delete from sysObject where ObjectName in ('sp3Clone', 'sp3Clones')");

            // Relationships true and Properties false choose what is copied; the count of 2 below
            // is the number of relations the clone receives from sysTestProject.
            var ret = Run("sysCloneObject", new EntityObject("sysTestProject", "ProjectId = -1", confToken), new KeyValuePairs("ObjID", "sysTestProject"),
                new KeyValuePairs("NewObjID", "sp3Clone"), new KeyValuePairs("NewObjDescrip", "Clone"), new KeyValuePairs("NewCollectionID", "sp3Clones"),
                new KeyValuePairs("NewCollectionDescrip", "Clones"), new KeyValuePairs("Relationships", true), new KeyValuePairs("Properties", false));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("Object Cloned", ret.SuccessMessage);
            // JSCode carries the new object name followed by the entity's key, -1, between pipes.
            StringAssert.Contains(ret.JSCode, "|sp3Clone|-1|");
            Assert.AreEqual("Clone", Value("select Description from sysObject where ObjectName = 'sp3Clone'"));
            // The new collection object's DefaultChild points at the cloned object.
            Assert.AreEqual("sp3Clone", Value("select DefaultChild from sysObject where ObjectName = 'sp3Clones'"));
            Assert.AreEqual(2, Value("select count(*) from sysObjectRelation where ObjectName = 'sp3Clone'"));
        }

        [TestMethod]
        public void SyrovoTestAdd3GivesTheNumberBackPlusThree()
        {
            Session.LogIn("admin");
            // This test keeps the array in a local instead of calling Run, because the process
            // writes its result back into values[0] through the ref parameter: 1.5 + 3 gives 4.5.
            var values = new[] { new KeyValuePairs("FirstNumber", 1.5m) };

            var ret = new ProcessManager("sysSyrovoTestAdd3", GlobalVars.ConfToken).run(null, ref values);

            Assert.IsTrue(ret.Success);
            Assert.AreEqual(4.5m, values[0].Value);
        }

        [TestMethod]
        public void ChangeAdminProfileMovesTheUserToTheProfile()
        {
            var confToken = Session.LogIn("admin");

            var ret = Run("sysChangeAdminProfile", null, new KeyValuePairs("NewProfile", "Mobile"));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The new profile shows on the same token through ActiveInterface, and the only JS
            // returned is a page reload.
            Assert.AreEqual("Mobile", confToken.UserSecurity.Profile.ActiveInterface().InterfaceName);
            Assert.AreEqual("ReloadLocation();", ret.JSCode);
        }

        [TestMethod]
        public void ChangeCurrentUserLangStoresTheCulture()
        {
            var confToken = Session.LogIn("admin");

            var ret = Run("sysChangeCurrentUserLang", null, new KeyValuePairs("NewCultureId", "es-ES"));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The culture is stored on the user's own row in _xSys_SecUsers, looked up by the
            // token's UserId.
            Assert.AreEqual("es-ES", Value("select Culture from _xSys_SecUsers where IdUser = " + confToken.UserSecurity.UserId));
        }

        [TestMethod]
        public void ChangeCurrentUserModeGivesDesignersTheirModeAndOthersUserMode()
        {
            // The process runs first as user, who is no designer, so the stored Mode is User.
            var user = Session.LogIn("user");

            var ret = Run("sysChangeCurrentUserMode", null);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("User", Value("select Mode from _xSys_SecUsers where IdUser = " + user.UserSecurity.UserId));
            // Logging in as admin changes GlobalVars.ConfToken, which Run reads, so the second run
            // acts for admin, and its Mode is stored as an empty string.
            var admin = Session.LogIn("admin");
            Assert.IsTrue(Run("sysChangeCurrentUserMode", null).Success);
            Assert.AreEqual("", Value("select Mode from _xSys_SecUsers where IdUser = " + admin.UserSecurity.UserId));
        }

        [TestMethod]
        public void TranslateToTranslatesTheTextsEachLanguageLacks()
        {
            Session.LogIn("admin");
            // Removes the fr and de rows for Save so the process has them to add again.
            new DataManager("CORE").ExecuteSql("delete from sysTranslation where Language in ('fr', 'de') and Text = 'Save'");

            // Lang lists several target languages separated by |, and each one is filled in turn.
            var ret = Run("sysTranslateTo", null, new KeyValuePairs("Lang", "fr|de"), new KeyValuePairs("OriginId", 0));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("Enregistrer", Value("select Translation from sysTranslation where Text = 'Save' and Language = 'fr'"));
            Assert.AreEqual("Close", Value("select Translation from sysTranslation where Text = 'Close' and Language = 'de'"), "no translation known: the text stays");
            Assert.AreEqual("Fermer", Value("select Translation from sysTranslation where Text = 'Close' and Language = 'fr'"));
            // The message starts with the number of translations written, 3 here.
            StringAssert.StartsWith(ret.SuccessMessage, "3 Translations");
        }

        [TestMethod]
        public void TranslateTextToGivesTheTranslation()
        {
            Session.LogIn("admin");

            var ret = Run("sysTranslateTextTo", null, new KeyValuePairs("Text", "Hello"), new KeyValuePairs("Lang", "es"));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The translated text comes back in JSCode, not in SuccessMessage.
            Assert.AreEqual("Hola", ret.JSCode);
        }

        [TestMethod]
        public void UpdateObjSavesTheEntity()
        {
            var confToken = Session.LogIn("admin");
            // The change is made only in memory on the loaded entity; sysUpdateObj is what writes
            // it to the table.
            var entity = new EntityObject("sysTestProject", "ProjectId = -2", confToken);
            entity["Name"] = "Beta 2";

            var ret = Run("sysUpdateObj", entity);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("Beta 2", Value("select Name from sysTestProject where ProjectId = -2"));
        }

        [TestMethod]
        public void InsertOrUpdateProcessSavesADesignersProcessAndRefusesOthers()
        {
            var confToken = Session.LogIn("admin");
            // Removes a row left by an earlier run so this save inserts a new one.
            new DataManager("CORE").ExecuteSql("delete from sysProcess where ProcessName = 'sp3New'");
            var entity = new EntityObject("IMP_PROCESSES", confToken);
            entity["ProcessName"] = "sp3New";
            entity["ProcessType"] = 0;
            entity["AssemblyName"] = "OBRIVIA.Processes";
            entity["ClassName"] = "OBRIVIA.SysProcess";
            // ProcessType 0 with assembly, class and method names points the new process at an
            // existing method, so it can be run right after saving, as below.
            entity["MethodName"] = "ReloadQuietCache";

            var ret = Run("sysInsertOrUpdateProcess", entity);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.IsTrue(new ProcessManager("sp3New", confToken).run(null).Success);
            var user = Session.LogIn("user");
            // The same save under user's token is refused, and the error message is the
            // LS_INSUFFICIENT_PRIVILEGES key itself.
            ret = new ProcessManager("sysInsertOrUpdateProcess", user).run(new EntityObject("IMP_PROCESSES", "sp3New", user));
            Assert.AreEqual("LS_INSUFFICIENT_PRIVILEGES", ret.LastException.Message);
        }

        [TestMethod]
        public void InsertOrUpdateProcessCompilesACSharpProcessIntoTheBinFolder()
        {
            var confToken = Session.LogIn("admin");
            new DataManager("CORE").ExecuteSql("delete from sysProcess where ProcessName = 'sp3Code'");
            var entity = new EntityObject("IMP_PROCESSES", confToken);
            entity["ProcessName"] = "sp3Code";
            // ProcessType 6 takes SourceCode instead of an assembly and a method; saving compiles
            // it into bin as a DLL named after the class, Sp3CodeProcess.dll.
            entity["ProcessType"] = 6;
            entity["SourceCode"] = "public class Sp3CodeProcess { public static bool Run() { return true; } }";

            var ret = Run("sysInsertOrUpdateProcess", entity);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.IsTrue(System.IO.File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bin", "Sp3CodeProcess.dll")));
            // Reloads the saved row by its name and puts source that does not compile in it, so
            // this second save has to fail.
            entity = new EntityObject("IMP_PROCESSES", "sp3Code", confToken);
            entity["SourceCode"] = "public class Sp3CodeProcess { not C# }";
            Assert.IsFalse(Run("sysInsertOrUpdateProcess", entity).Success, "code that does not compile is not saved");
        }

        [TestMethod]
        public void CreateProcessParametersWritesACodeProcesssParameters()
        {
            var confToken = Session.LogIn("admin");
            // Clears the parameters so the process must write them again.
            new DataManager("CORE").ExecuteSql("delete from IMP_PROCESS_PARAMS where ProcessName = 'sysSyrovoTestAdd3'");

            var ret = Run("sysCreateProcessParameters", new EntityObject("IMP_PROCESSES", "sysSyrovoTestAdd3", confToken));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // sysSyrovoTestAdd3 has the single decimal parameter FirstNumber, and its ParamId
            // joins the process name and the parameter name with _.
            Assert.AreEqual("Parameters Synchronized! (1 Parameters)", ret.SuccessMessage);
            Assert.AreEqual("Decimal", Value("select ParamDataType from IMP_PROCESS_PARAMS where ParamId = 'sysSyrovoTestAdd3_FirstNumber'"));
        }

        [TestMethod]
        public void UpdateImageMakesItTheDefaultAndShiftsTheOthersPriorities()
        {
            var confToken = Session.LogIn("admin");
            // Loads the sp3A3 image and makes it priority 1 and the default.
            var entity = new EntityObject("sysImage", "Area = 'sp3A3'", confToken);
            entity["Priority"] = 1;
            entity["Default"] = 1;

            var ret = Run("sysUpdateImage", entity);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // After the save, sp3A3 is first and the only default, and sp3A1 and sp3A2 have moved
            // down to 2 and 3.
            Assert.AreEqual("sp3A3:1:1,sp3A1:2:0,sp3A2:3:0", Value("select string_agg(Area || ':' || Priority || ':' || \"default\", ',' order by Priority) from _xSys_ImgImages where IdObject = 'sp3Obj'"));
        }

        [TestMethod]
        public void RemoveImageTakesTheImageOffTheRecord()
        {
            var confToken = Session.LogIn("admin");
            // Images for this record are on the DataConnectionString database, not on CORE, and
            // are cleared first.
            new DataManager("DataConnectionString").ExecuteSql("delete from GENIMAGEFLX where ObjectId = '-22'");
            // Stores an image on record -22 from an inline base64 payload; the returned imageId
            // then serves as the link entity's Area filter.
            var image = ImageManager.SetImage("crm_Oportunidad", "-22", "sp3.png", "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg==", false, confToken);

            var ret = Run("sysRemoveImage", new EntityObject("sysImageLink", "Area = '" + image.imageId + "'", confToken));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual(0, Value("select count(*) from GENIMAGEFLX where ObjectId = '-22'"));
        }

        /// <summary>
        /// Stores a document on crm_Oportunidad record -21, using the file name itself, UTF-8 and
        /// base64 encoded, as its content.
        /// </summary>
        private static UI.DocumentManager.DocumentResult Upload(string name)
            => DocumentManager.SetDocument("crm_Oportunidad", "-21", name, "I", Convert.ToBase64String(Encoding.UTF8.GetBytes(name)), null, null, null, "True", false, false, GlobalVars.ConfToken, "");

        [TestMethod]
        public void RemoveDocumentTakesTheDocumentOffTheRecord()
        {
            var confToken = Session.LogIn("admin");
            // Clears the record's documents so the count below sees only this test's two uploads.
            new DataManager("DataConnectionString").ExecuteSql("delete from sysDocument where Origin = 'crm_Oportunidad'");
            Upload("keep.txt");
            var removed = Upload("drop.txt");

            var ret = Run("sysRemoveDocument", new EntityObject("sysDocumentLink", "IdDocument = '" + removed.docGuid + "'", confToken));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // Of the two uploads, only keep.txt is still referenced on record -21.
            Assert.AreEqual(1, Value("select count(*) from sysDocReferenceView where ObjectName = 'crm_Oportunidad' and ObjectId = '-21'"));
            Assert.AreEqual(0, Value("select count(*) from sysDocReferenceView where DocGuid = '" + removed.docGuid + "'"));
        }

        [TestMethod]
        public void SendSelectedDocumentsMailsThemAttached()
        {
            Session.LogIn("admin");
            new DataManager("DataConnectionString").ExecuteSql("delete from sysDocument where Origin = 'crm_Oportunidad'");
            var sent = Upload("sent.txt");

            // WithAppConfig wraps the run so the mail is written to the pickup folder; Attachments
            // carries the uploaded document's guid.
            var ret = MailPickup.WithAppConfig(() => Run("sysSendSelectedDocuments", null, new KeyValuePairs("ObjectName", "crm_Oportunidad"), new KeyValuePairs("ObjectId", "-21"),
                new KeyValuePairs("Attachments", sent.docGuid), new KeyValuePairs("mailTo", "docs@example.com"), new KeyValuePairs("mailSubject", "sp3 docs"), new KeyValuePairs("mailBody", "Attached")));

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // Earlier runs may have left other mails in the folder, so the test takes the last one
            // with this subject and checks that it names the attached file.
            StringAssert.Contains(Directory.GetFiles(MailPickup.Folder, "*.eml").Select(System.IO.File.ReadAllText).Last(m => m.Contains("sp3 docs")), "sent.txt");
        }
    }
}
