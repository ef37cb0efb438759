/*
 * Runs the import-setting, local-storage, user and form-logic processes and checks how far each
 * one gets. Most of them fail with a message naming a hidden string, and those tests then assert
 * the database work the process had already done. Run logs in as the given user and loads the
 * entity by object name and filter, or passes none when objectName is null, then hands over the
 * extra pairs by ref. The last two tests call the form-dependency logic directly, through
 * UI.Edit.ProcessDependencies and SysProcess.ProcessDependeciesTimeline, and check the actions
 * that come back.
 */
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Tests
{
    /// <summary>
    /// SysProcess.UsersAndImports.cs's and SysProcess.FormLogic.cs's jobs (db/93_sysprocess.sql, rows in tests/test_data.sql): most
    /// of .UsersAndImports' stop at a hidden string (oa.oi), after what they do before it.
    /// </summary>
    [TestClass]
    public class SysProcessUsersAndImportsTests
    {
        private static object Value(string sql) => new DataManager("CORE").GetValue(sql);

        /// <summary>
        /// userName defaults to admin; because values is the trailing params array, any caller
        /// passing parameters must also give userName.
        /// </summary>
        private static ProcessManager.ProcessHelper Run(string processName, string objectName, string where, string userName = "admin", params KeyValuePairs[] values)
        {
            var confToken = Session.LogIn(userName);
            // When objectName is null, where is ignored and the process gets no entity.
            return new ProcessManager(processName, confToken).run(objectName == null ? null : new EntityObject(objectName, where, confToken), ref values);
        }

        [TestMethod]
        public void InsertImportSettingInsertsThenStopsAtItsScript()
        {
            var confToken = Session.LogIn("admin");
            var entity = new EntityObject("sysImportSetting", confToken);
            entity["Name"] = "Clients";

            // The entity is new and unsaved, so the process has to insert it.
            var ret = new ProcessManager("sysInsertImportSetting", confToken).run(entity);

            Assert.AreEqual("hidden string oi.lo is not part of the project", ret.LastException.Message);
            // The insert is done before the failure, so the row exists even though LastException
            // is set.
            Assert.AreEqual(1, Value("select count(*) from sysImportSetting where Name = 'Clients'"));
        }

        [TestMethod]
        public void UpdateImportSettingRefusesAUserWithoutRights()
        {
            // Runs as user, who lacks the rights, so the job fails at the rights check with its
            // own message.
            var ret = Run("sysUpdateImportSetting", "sysImportSetting", "ImportSettingId = -1", "user");

            Assert.IsFalse(ret.Success);
            Assert.AreEqual("hidden string oi.bQ is not part of the project", ret.LastException.Message);
        }

        [TestMethod]
        public void DeleteImportSettingDeletesThenStopsAtItsFolder()
        {
            var ret = Run("sysDeleteImportSetting", "sysImportSetting", "ImportSettingId = -2");

            Assert.AreEqual("hidden string oi.ld is not part of the project", ret.LastException.Message);
            // The delete comes first, so the row is gone despite the error that follows.
            Assert.AreEqual(0, Value("select count(*) from sysImportSetting where ImportSettingId = -2"));
        }

        [TestMethod]
        public void UpdateLocalStorageUpdatesThenStopsAtItsUser()
        {
            var confToken = Session.LogIn("admin");
            var entity = new EntityObject("sysLocalStorage", "StorageId = -2", confToken);
            // The stored value is changed in memory on the entity and saved by the process.
            entity["StorageValue"] = "50";

            var ret = new ProcessManager("sysUpdateLocalStorage", confToken).run(entity);

            Assert.AreEqual("hidden string oi.lR is not part of the project", ret.LastException.Message);
            // The update is done before the failure, so the new value 50 is already in the table.
            Assert.AreEqual("50", Value("select StorageValue from sysLocalStorage where StorageId = -2"));
        }

        [TestMethod]
        public void DeleteLocalStorageDeletesThenStopsAtItsUser()
        {
            var ret = Run("sysDeleteLocalStorage", "sysLocalStorage", "StorageId = -1");

            Assert.AreEqual("hidden string oi.lR is not part of the project", ret.LastException.Message);
            // As with the update, the row is deleted before the failure.
            Assert.AreEqual(0, Value("select count(*) from sysLocalStorage where StorageId = -1"));
        }

        [TestMethod]
        public void ChangePhotoStopsAtItsUserField()
        {
            // Photo is passed as a parameter alongside the admin user's entity.
            var ret = Run("sysChangePhoto", "sysUser", "UserName = 'admin'", "admin", new KeyValuePairs("Photo", "photo.png"));

            Assert.AreEqual("hidden string oi.ar is not part of the project", ret.LastException.Message);
        }

        [TestMethod]
        public void UpdateUserStopsAtItsUpperCasedField()
        {
            var ret = Run("sysUpdateUser", "sysUser", "UserName = 'admin'");

            Assert.AreEqual("hidden string oi.lH is not part of the project", ret.LastException.Message);
        }

        [TestMethod]
        public void ImportDevExpressERPStopsAtItsUser()
        {
            // Reports is a JSON array of the files to import, and Path gives the target folder.
            var ret = Run("sysImportDevExpressERP", null, null, "admin", new KeyValuePairs("Path", "~/Reports/"), new KeyValuePairs("Reports", "[{\"file\":\"~/upload/r1.repx\"}]"));

            Assert.AreEqual("hidden string oi.a is not part of the project", ret.LastException.Message);
        }

        [TestMethod]
        public void IsRunningInVisualStudioStopsAtItsDataKey()
        {
            var ret = Run("sysIsRunningInVisualStudio", null, null);

            Assert.AreEqual("hidden string oi.lU is not part of the project", ret.LastException.Message);
        }

        [TestMethod]
        public void ProcessDependeciesConnStringStopsAtItsConnectionField()
        {
            // A sender with no PropertyName is passed to the job as its aSender parameter.
            var sender = new ProcessManager.FormSender { PropertyName = null };
            var ret = Run("sysProcessDependeciesConnString", null, null, "admin", new KeyValuePairs("aSender", sender));

            Assert.AreEqual("hidden string oi.aW is not part of the project", ret.LastException.Message);
        }

        [TestMethod]
        public void ProcessDependeciesTimelineListsTheChosenViewsColumnsAndShowsTheFieldsTheTogglesAsk()
        {
            Session.LogIn("admin");
            // The form values as posted: toggles as booleans, and empty selects as null.
            var form = new[] { new KeyValuePairs("ObjectName", "sysTestProject"), new KeyValuePairs("DepartmentSelect", "ByName"), new KeyValuePairs("EvaluateeSelect", null),
                new KeyValuePairs("AuditingTableActionListSelect", true), new KeyValuePairs("SortSelect", false), new KeyValuePairs("PaginationEnabledSelect", true), new KeyValuePairs("EnableHoverSelect", false) };

            // DepartmentSelect is the field that changed; the returned actions say how the
            // dependent fields change.
            var actions = UI.Edit.ProcessDependencies("AuditioningPlan", "", "", "DepartmentSelect", form);

            // The evaluator filter gets the columns of the chosen view, name and then projectid.
            CollectionAssert.AreEqual(new[] { "name", "projectid" }, actions.First(a => a.PropertyName == "EvaluatorFilterSelect").newSqlItems.Select(i => i["ColumnName"]).ToArray());
            Assert.IsFalse(actions.Any(a => a.PropertyName == "EvaluateeFilterSelect"), "only the evaluator's view changed");
            // When SortSelect is the changed field instead, visibility is recomputed from the
            // toggles.
            actions = UI.Edit.ProcessDependencies("AuditioningPlan", "", "", "SortSelect", form);
            Assert.IsFalse(actions.First(a => a.PropertyName == "EvaluatorSelect").newVisibility, "action list on, sort off");
            Assert.IsTrue(actions.First(a => a.PropertyName == "ParamsSelect").changeVisibility);
        }

        [TestMethod]
        public void ProcessDependeciesTimelineFiltersTheSelectsByTheCompany()
        {
            Session.LogIn("admin");
            // Here FormValues is given as a collection rather than a pairs array, with
            // DepartmentSelect empty.
            var sender = new ProcessManager.FormSender { FormValues = new BaseCollection { { "ObjectName", "sysTestProject" }, { "DepartmentSelect", null }, { "EvaluateeSelect", null },
                { "AuditingTableActionListSelect", false }, { "SortSelect", false }, { "PaginationEnabledSelect", false }, { "EnableHoverSelect", false } } };
            // A new ProcessHelper receives the job's outcome through the ref parameter.
            var ret = new ProcessManager.ProcessHelper();

            var actions = SysProcess.ProcessDependeciesTimeline(sender, ref ret);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The department select's SQL is filtered on the Company column, using the form's
            // ObjectName value, sysTestProject.
            Assert.AreEqual("select distinct Department from AuditingPlan [AuditingPlan] where ([AuditingPlan].[Company]='sysTestProject')", actions.First(a => a.PropertyName == "DepartmentSelect").newSQL);
        }
    }
}
