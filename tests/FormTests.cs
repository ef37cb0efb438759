/*
 * Tests the opportunity form's server side. Edit builds edit and process-parameter templates,
 * reads drop-down lists by page, evaluates dependencies and validations, and lists table columns
 * that have no property yet. View builds a read-only template with an access check. File, Image
 * and Upload save Base64 contents under folders built from the record's values. Each test logs in
 * first, and the switches to the user login show calls that succeed for admin being refused for
 * user. The assertions rely on the seeded records -91 and -92 and the clients ACT and CBR, and
 * saved files are read back from disk through the login's confToken path mapping.
 */
using System;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Stubs.SignalR;
using OBRIVIA.UI;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>The opportunity's form (db/91_crm_seed.sql) through OBRIVIA.UI's Edit, View, File, Image and Upload.</summary>
    [TestClass]
    public class FormTests
    {
        /// <summary>
        /// This is Base64 of "minutes", the contents that every save below reads back.
        /// </summary>
        static readonly string Text = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("minutes"));

        [TestMethod]
        public void EditOpensANewOpportunityWithItsDefaultsListsAndLoadProcess()
        {
            Session.LogIn("admin");

            // Descrip comes from the initial values passed in; the other defaults come from the
            // object's configuration.
            var form = Edit.GetEditTemplate("crm_Oportunidad", null, null, new[] { new KeyValuePairs("Descrip", "New deal") }, null, false);

            var data = form.Template.Data;
            Assert.AreEqual("New deal", data["Descrip"].Value);
            // The value is compared with DateTime.Today, so the default carries no time part.
            Assert.AreEqual(DateTime.Today, data["FechaEstamadCierre"].Value, "@today");
            Assert.AreEqual("1", data["AssignadoaId"].Value, "{Reference}: the admin's employee");
            CollectionAssert.AreEqual(new[] { "Open", "Won", "Lost" }, form.Properties["IdEstado"].DropDownValues.Select(row => row["text"]).ToArray());
            Assert.IsFalse(form.Properties["IdCliente"].Locked, "a new opportunity's client can be chosen");
            Assert.IsTrue(form.Properties["MotivoEstado"].Hide, "an open opportunity has no reason");
        }

        [TestMethod]
        public void EditOpensAnExistingOpportunityAndItsClone()
        {
            Session.LogIn("admin");

            // A saved record is opened with a where clause, a process and a template id, and
            // "compact" must come back as the template used.
            var form = Edit.GetEditTemplate("crm_Oportunidad", "IdOportunidad = -91", "crm_OportunidadEdicion", null, "compact", false);
            Assert.AreEqual("Opportunity -91: Maintenance", form.Title);
            Assert.AreEqual("Follow Maintenance", form.Buttons["seguir"].Text);
            Assert.AreEqual("compact", form.Template.Id);
            Assert.AreEqual("Best price", form.Template.Data["MotivoEstado"].Value);
            Assert.IsTrue(form.Properties["IdCliente"].Locked, "the load process locks the client of a saved opportunity");
            Assert.IsFalse(form.Properties["MotivoEstado"].Hide);

            // Cloning keeps the data but not the key: ObjectWhere is empty and IdOportunidad is
            // null.
            var clone = Edit.GetEditTemplate("crm_Oportunidad", "IdOportunidad = -91", null, null, null, true);
            Assert.AreEqual("", clone.ObjectWhere);
            Assert.IsNull(clone.Template.Data["IdOportunidad"].Value);
            Assert.AreEqual("Maintenance", clone.Template.Data["Descrip"].Value);
        }

        [TestMethod]
        public void AProcesssParametersFormTakesItsDefaultsAndLists()
        {
            Session.LogIn("admin");

            var form = Edit.GetProcessParamsTemplate(null, null, "crm_OportunidadEdicion", "crm_EmpleadoBaja", null);

            Assert.AreEqual("Employee leaves", form.Title);
            Assert.AreEqual("Register", form.RunButtonText);
            Assert.AreEqual("1", form.Properties["IdEmpleado"].DefaultValue, "{Reference}: the user's employee");
            Assert.AreEqual("Admin", form.Properties["IdEmpleado"].DropDownValues.Single(row => Convert.ToInt32(row["value"]) == 1)["text"]);
            // Here the default is a yyyy-MM-dd string, not a DateTime as in the edit form.
            Assert.AreEqual(DateTime.Now.ToString("yyyy-MM-dd"), form.Properties["Fecha"].DefaultValue);
            Assert.IsTrue(form.Properties["IdMotivo"].IsRequired);
        }

        [TestMethod]
        public void AListIsReadByPagesAndAValueFindsItsText()
        {
            Session.LogIn("admin");
            // The property's SQL sentence is taken from a fresh edit form and passed back as the
            // list's source.
            string sql = Edit.GetEditTemplate("crm_Oportunidad", null, null, null, null, false).Properties["IdCliente"].SQLSentence;

            // The filter is encrypted before it is passed, and an encrypted filter is applied,
            // restricting the list to ACT and CBR.
            string two = new Utilities.Cryptography.Encryption().Encrypt("IdCliente in ('ACT', 'CBR')");
            CollectionAssert.AreEqual(new[] { "ACT", "CBR" }, Edit.GetComboData("eo", "crm_Oportunidad", "IdCliente", sql, null, null, 1, two).Select(row => row["value"]).ToArray());
            // With only two rows, page 2 is empty.
            Assert.AreEqual(0, Edit.GetComboData("eo", "crm_Oportunidad", "IdCliente", sql, null, null, 2, two).Count, "20 rows a page");
            // An unencrypted filter is ignored, so "1 = 0" still returns rows.
            Assert.AreNotEqual(0, Edit.GetComboData("eo", "crm_Oportunidad", "IdCliente", sql, null, null, 1, "1 = 0").Count, "a plain filter from the browser is not applied");
            // GetComboText looks up the text of one value and also ignores the plain filter. It
            // returns a list when the value is found and DBNull.Value when it is not.
            var text = (System.Collections.Generic.List<BaseCollection>)Edit.GetComboText("eo", "crm_Oportunidad", "IdCliente", sql, null, "CBR", 1, "1 = 0", "IdCliente");
            Assert.AreEqual("Cobros Otro SL", text.Single()["text"]);
            Assert.AreEqual(DBNull.Value, Edit.GetComboText("eo", "crm_Oportunidad", "IdCliente", sql, null, "NOPE", 1, null, "IdCliente"));
        }

        [TestMethod]
        public void AViewsListGivesTheRowsOfTheValueTypedThroughItsFilter()
        {
            Session.LogIn("admin");

            // The filter lowers Caption before comparing it with the typed "bu", so BUILD matches.
            // The row comes back under the lower-case key caption.
            var rows = Edit.GetComboDataView("sysTestTask", "taskCards", "Caption", "bu", 0, "10", null, "lower(Caption) like @filter", null);

            CollectionAssert.AreEqual(new[] { "BUILD" }, rows.Select(row => row["caption"]).ToArray());
        }

        [TestMethod]
        public void TheDesignerIsOfferedTheTableColumnsThatHaveNoProperty()
        {
            Session.LogIn("admin");

            var columns = Edit.GetNewProperties("crm_Oportunidad");

            // idempresa is a table column with no property, while Descrip already has one.
            CollectionAssert.Contains(columns, "idempresa");
            CollectionAssert.DoesNotContain(columns, "Descrip");
        }

        [TestMethod]
        public void DependenciesAndTheOnChangeProcessAnswerTheFormsChanges()
        {
            Session.LogIn("admin");

            // State 2 makes MotivoEstado visible and required, and state 0 hides it and drops the
            // requirement. Each call returns only the dependency it changes.
            var lost = Edit.ProcessDependencies("crm_Oportunidad", null, null, "IdEstado", new[] { new KeyValuePairs("IdEstado", "2"), new KeyValuePairs("MotivoEstado", "") }).Single();
            Assert.AreEqual("MotivoEstado", lost.PropertyName);
            Assert.IsTrue(lost.changeVisibility && lost.newVisibility && lost.changeRequired && lost.newRequired);
            var open = Edit.ProcessDependencies("crm_Oportunidad", null, null, "IdEstado", new[] { new KeyValuePairs("IdEstado", "0"), new KeyValuePairs("MotivoEstado", "") }).Single();
            Assert.IsFalse(open.newVisibility || open.newRequired);

            var best = Edit.ProcessDependencies("crm_Oportunidad", null, null, "ImporteProbable", new[] { new KeyValuePairs("ImporteProbable", "100"), new KeyValuePairs("ImporteMejor", "") }).Single();
            // ImporteMejor is derived from ImporteProbable: 100 gives 120.
            Assert.AreEqual(120m, Convert.ToDecimal(best.newValue));

            // Choosing a client fills an empty Descrip from the client's name. When Descrip
            // already holds text, no change is returned.
            var client = Edit.ProcessDependencies("crm_Oportunidad", null, null, "IdCliente", new[] { new KeyValuePairs("IdCliente", "ACT"), new KeyValuePairs("Descrip", "") }).Single();
            Assert.AreEqual("Descrip", client.PropertyName);
            Assert.AreEqual("Actuaciones SL opportunity", client.newValue);
            Assert.AreEqual(0, Edit.ProcessDependencies("crm_Oportunidad", null, null, "IdCliente", new[] { new KeyValuePairs("IdCliente", "ACT"), new KeyValuePairs("Descrip", "Kept") }).Count);

            // The value passes only when it exists as a client.
            Assert.IsTrue(Edit.ValidateProperty("crm_Oportunidad", null, null, "IdCliente", new[] { new KeyValuePairs("IdCliente", "ACT") }));
            Assert.IsFalse(Edit.ValidateProperty("crm_Oportunidad", null, null, "IdCliente", new[] { new KeyValuePairs("IdCliente", "NOPE") }), "no such client");
            // Foto's configuration stores its files under the virtual images path.
            Assert.AreEqual("virtualImagesPath", Edit.GetPropConfig("eo", "crm_Oportunidad", "Foto", new KeyValuePairs[0]).RootPathType);
        }

        [TestMethod]
        public void AFilterPropertysListFollowsTheValueOfTheOneItDependsOn()
        {
            Session.LogIn("admin");

            // Changing IdEstado rebuilds IdCliente's list so that it holds only clients with an
            // opportunity in that state.
            var lost = Edit.ProcessFilterDependencies("91000000-0000-4000-8000-000000000001", "crm_Oportunidad", "crm_Oportunidad", "IdEstado", new[] { new KeyValuePairs("IdEstado", "2") }).Single();
            Assert.AreEqual("IdCliente", lost.PropertyName);
            var lostClients = lost.newSqlItems.Select(row => row["value"]).ToList();
            CollectionAssert.Contains(lostClients, "CBR", "the clients with a lost opportunity");
            CollectionAssert.DoesNotContain(lostClients, "ACT");
            var won = Edit.ProcessFilterDependencies("91000000-0000-4000-8000-000000000001", "crm_Oportunidad", "crm_Oportunidad", "IdEstado", new[] { new KeyValuePairs("IdEstado", "1") }).Single();
            CollectionAssert.Contains(won.newSqlItems.Select(row => row["value"]).ToList(), "ACT");
            // The list's new SQL comes back encrypted, in the same form as the filters
            // GetComboData applies, and decrypted it holds the chosen state.
            StringAssert.Contains(new Utilities.Cryptography.Encryption().DeCrypt(won.newSQL), "IdEstado = '1'");
        }

        [TestMethod]
        public void ViewShowsTheRecordWithItsLoadProcessToThoseWhoMaySeeIt()
        {
            ServiceProvider.Provider.AddService(typeof(ISignalRProvider), new InMemorySignalRProvider());
            Session.LogIn("admin");

            // The view is opened with no template id, so the object's default one is used.
            var view = View.GetViewTemplate("crm_Oportunidad", "IdOportunidad = -92", "crm_OportunidadFicha", null, null);
            Assert.AreEqual("card", view.Template.Id, "the object's default view template");
            Assert.AreEqual("Training", view.Template.Data["Descrip"].Value);
            Assert.IsTrue(view.Properties["MotivoEstado"].Hide, "the load process hides an open opportunity's reason");
            Assert.AreEqual("Detail", view.TemplateList["main"]);
            Assert.IsTrue(view.CurrentViewers.ContainsKey("admin"), "the module shows who views the record");

            // The same record opened under the user login must fail with an access error.
            Session.LogIn("user");
            var denied = Assert.ThrowsException<LocalizedException>(() => View.GetViewTemplate("crm_Oportunidad", "IdOportunidad = -92", "crm_OportunidadFicha", null, null));
            StringAssert.Contains(denied.Message, "no access");
        }

        [TestMethod]
        public void AViewsParametersAreMadeOnceForEachColumnOfItsClass()
        {
            var confToken = Session.LogIn("admin");
            // The extension row gets a fresh assembly name, so the parameter query below sees only
            // the rows this test creates.
            var extension = new EntityObject("FYSys_ViewExtensions", "", confToken);
            extension["customNameSpace"] = "Tests";
            extension["assemblyName"] = Guid.NewGuid().ToString("N");
            // The template names Name twice and Quantity once, and each distinct placeholder
            // becomes exactly one parameter.
            extension["extensionclass"] = "class {{Name}} : {{Quantity}}, {{Name}}";
            Assert.IsTrue(extension.Insert(), extension.LastException?.Message);

            Assert.IsTrue(new ProcessManager("sysGenerateViewParameters", confToken).run(extension).Success);

            // The parameters are joined in column-name order, each typed String, giving "Name
            // String,Quantity String".
            Assert.AreEqual("Name String,Quantity String", new DataManager("obrivia").GetValue("select string_agg(columnName || ' ' || parameterType, ',' order by columnName) from FYSys_ViewParameters where assemblyName = @a",
                new BaseCollection { { "@a", extension["assemblyName"] } }));
        }

        [TestMethod]
        public void FilesOfAFormFieldAreSavedUnderTheirFolderAndReadBack()
        {
            var confToken = Session.LogIn("admin");
            // A new id gives each run its own folder.
            string id = Guid.NewGuid().ToString("N");
            var values = new[] { new KeyValuePairs("IdOportunidad", id) };
            string first = File.SaveFile("eo", "crm_Oportunidad", "Documento", Text, "minutes.txt", values).path;
            string second = File.SaveFile("eo", "crm_Oportunidad", "Documento", Text, "minutes.txt", values).path;

            StringAssert.EndsWith(first, "/uploads/oportunidades/" + id + "/minutes.txt");
            Assert.AreNotEqual(first, second, "a second file of the same name gets a name of its own");
            Assert.AreEqual("minutes", System.IO.File.ReadAllText(confToken.MapPath(second)));
            // The Documento field accepts .txt but refuses .exe.
            var refused = Assert.ThrowsException<LocalizedException>(() => File.SaveFile("eo", "crm_Oportunidad", "Documento", Text, "run.exe", values));
            StringAssert.Contains(refused.Message, "ValidFileExtension");
        }

        [TestMethod]
        public void ImagesOfAFormFieldAreSavedUnderTheImagesFolder()
        {
            var confToken = Session.LogIn("admin");
            string id = Guid.NewGuid().ToString("N");
            var values = new[] { new KeyValuePairs("IdOportunidad", id) };

            // The space in the file name becomes an underscore in the stored value.
            var image = Image.SaveFile("eo", "crm_Oportunidad", "Foto", "front view.png", Text, null, values, "front view.png");

            // Value is relative to the images root and is read back through MapImagePath, while
            // Text is the ~/images/ URL.
            StringAssert.StartsWith(image.Value, "~/oportunidades/" + id + "/front_view.png");
            Assert.AreEqual("minutes", System.IO.File.ReadAllText(confToken.MapImagePath(image.Value)));
            StringAssert.StartsWith(image.Text, "~/images/oportunidades/" + id + "/");
            // An image field refuses a .txt file.
            Assert.ThrowsException<LocalizedException>(() => Image.SaveFile("eo", "crm_Oportunidad", "Foto", "notes.txt", Text, null, values, "notes.txt"));
        }

        [TestMethod]
        public void UploadsGoToARecordsFolderWithTheUsersExtensions()
        {
            var confToken = Session.LogIn("admin");

            string id = Guid.NewGuid().ToString("N");
            // Without an object or field, the file goes directly under the folder given.
            string path = Upload.UploadFile(Text, "notes.csv", "uploads/oportunidades/" + id, null, null, null, null).path;
            Assert.AreEqual("minutes", System.IO.File.ReadAllText(confToken.MapPath(path)));
            // With a field given, {IdOportunidad} in the folder is replaced by the record's value.
            string field = Upload.UploadFile(Text, "offer.pdf", "uploads/oportunidades/{IdOportunidad}", "eo", "crm_Oportunidad", "Documento", new[] { new KeyValuePairs("IdOportunidad", id) }).path;
            StringAssert.EndsWith(field, "/uploads/oportunidades/" + id + "/offer.pdf");

            Session.LogIn("user");
            Assert.ThrowsException<LocalizedException>(() => Upload.UploadFile(Text, "photo.png", "uploads/x", null, null, null, null), "a user may upload no images");
        }
    }
}
