/*
 * Tests the login, logoff, stored-procedure and scripting jobs. Run logs the named user in and
 * runs the process on that user's own sysUser record. The after-login tests then read the
 * statement lists that the process set on the session's "DataConnectionString" entry. SQLContext,
 * PreSQLContext and PostSQLContext are compared as exact, ordered arrays. Other tests check
 * sysERPSession rows, pg_proc, and a zip that sysScriptDatabase writes under the application
 * folder.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    /// <summary>SysProcess.LoginAndDatabase.cs's jobs (db/93_sysprocess.sql, rows in tests/test_data.sql), each run by its process row.</summary>
    [TestClass]
    public class SysProcessLoginAndDatabaseTests
    {

        private static object Value(string sql) => new DataManager("CORE").GetValue(sql);

        private static ProcessManager.ProcessHelper Run(string processName, string userName, params KeyValuePairs[] values)
        {
            var confToken = Session.LogIn(userName);
            // The where clause is built by joining strings, so it works only with the fixed user
            // names these tests pass.
            return new ProcessManager(processName, confToken).run(new EntityObject("sysUser", "UserName = '" + userName + "'", confToken), ref values);
        }

        [TestMethod]
        public void EditStoredProcedureReplacesTheProcedureAndWritesItsParameters()
        {
            var confToken = Session.LogIn("admin");
            // A PostgreSQL procedure with two parameters, a and b.
            var values = new[] { new KeyValuePairs("ProcedureText", "CREATE PROCEDURE sp4_New(a int, b text) LANGUAGE sql AS $$ select 1 $$") };

            var ret = new ProcessManager("sysEditStoredProcedure", confToken).run(new EntityObject("Procedure_Protect", "sp4_old", confToken), ref values);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The linked row now carries the new procedure name.
            Assert.AreEqual("sp4_New", Value("select YourName from Procedure_Protect where linkedConfig = 'sp4Proc'"));
            Assert.AreEqual("a,b", Value("select string_agg(ParamName, ',' order by ParamName) from IMP_PROCESS_PARAMS where ProcessName = 'sp4Proc'"), "PostgreSQL keeps the name in lower case");
            // The same array is reused with text that is not a CREATE PROCEDURE. The entity is
            // reloaded by the new name.
            values[0].Value = "SELECT 1";
            ret = new ProcessManager("sysEditStoredProcedure", confToken).run(new EntityObject("Procedure_Protect", "sp4_New", confToken), ref values);
            Assert.AreEqual("The text does not create a stored procedure.", ret.LastException.Message);
            // PostgreSQL folds the unquoted name to sp4_new, and the count of 1 shows the refused
            // edit did not drop it.
            Assert.AreEqual(1, Value("select count(*) from pg_proc where proname = 'sp4_new'"), "refused in its transaction: the procedure stays");
        }

        [TestMethod]
        public void AfterLoginERPSetsTheUsersSessionStatements()
        {
            var ret = Run("sysAfterLoginERP", "admin");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            var connection = GlobalVars.ConfToken.UserSecurity.ConnectionStrings["DataConnectionString"];
            // Order matters: search_path comes first, then datestyle, and no pre-statements are
            // set.
            CollectionAssert.AreEqual(new[] { "set search_path to public", "set datestyle to ISO" }, connection.SQLContext);
            Assert.IsNull(connection.PreSQLContext);
            Assert.IsTrue((int)Value("select count(*) from sysERPSession where Reference = 'R1' and SubReference = 'S1'") > 0);
        }

        [TestMethod]
        public void AfterLoginERPRefusesAUserWithoutReference()
        {
            var ret = Run("sysAfterLoginERP", "user");

            Assert.IsFalse(ret.Success);
            // A user with no ERP reference is refused with this message key.
            Assert.AreEqual("SysProjectUser_API_LoginERP_USER_NULL_ERR", ret.LastException.Message);
        }

        [TestMethod]
        public void AfterLoginERPUserSwitchesToTheUsersERPDatabase()
        {
            var ret = Run("sysAfterLoginERPUser", "admin");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            var connection = GlobalVars.ConfToken.UserSecurity.ConnectionStrings["DataConnectionString"];
            CollectionAssert.AreEqual(new[] { "USE [ERP2]" }, connection.PreSQLContext);
            // The ERP user login sets a statement for before the connection's SQL and another for
            // after it.
            CollectionAssert.AreEqual(new[] { "USE OBRIVIA_Log" }, connection.PostSQLContext);
        }

        [TestMethod]
        public void AfterLoginERPPortalSetsThePortalsStatements()
        {
            var ret = Run("sysAfterLoginERPPortal", "admin");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            var connection = GlobalVars.ConfToken.UserSecurity.ConnectionStrings["DataConnectionString"];
            CollectionAssert.AreEqual(new[] { "set timezone to UTC" }, connection.PreSQLContext);
            CollectionAssert.AreEqual(new[] { "reset timezone" }, connection.PostSQLContext);
        }

        [TestMethod]
        public void AfterLogoffERPEndsTheUsersERPSessions()
        {
            // Logs in to the ERP first, so there are session rows for the logoff to remove.
            Run("sysAfterLoginERP", "admin");

            var ret = Run("sysAfterLogoffERP", "admin");

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual(0, Value("select count(*) from sysERPSession where Reference = 'R1'"));
        }

        [TestMethod]
        public void ScriptDatabaseZipsTheDatabasesProceduresAndTellsItIsNotUnderVisualStudio()
        {
            var confToken = Session.LogIn("admin");
            // Registers TestCurrent as the ICurrent service before scripting.
            ServiceProvider.Provider.AddService(typeof(ICurrent), new TestCurrent());
            // Index order matters, because later steps change values[1] (DownloadZip) and
            // values[2] (Structure) in place.
            var values = new[] { new KeyValuePairs("Mode", "storedprocess"), new KeyValuePairs("DownloadZip", true), new KeyValuePairs("Structure", true), new KeyValuePairs("Addon", false) };

            var ret = new ProcessManager("sysScriptDatabase", confToken).run(new EntityObject("Procedure_Protect", confToken), ref values);

            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            // The run reports that it is not under Visual Studio through console.log in JSCode,
            // and still succeeds.
            StringAssert.Contains(ret.JSCode, "console.log('etapi_status|E|ScriptDatabase_Error_NotVisualStudio<br/>');");
            // Takes the zip path without its leading slash, so
            // "window.open('/temp/Script_ab12.zip')" gives "temp/Script_ab12.zip", relative to
            // BaseDirectory.
            string zip = Regex.Match(ret.JSCode, @"window\.open\('/(temp/Script_\w+\.zip)'\)").Groups[1].Value;
            using (var archive = ZipFile.OpenRead(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, zip)))
            using (var reader = new StreamReader(archive.GetEntry("libraries.sql").Open()))
            {
                string script = reader.ReadToEnd();
                StringAssert.Contains(script, "FUNCTION public.l1(obrivia_prj text");
                // Statements in libraries.sql are separated by GO lines.
                StringAssert.Contains(script, "\nGO\n");
            }
            values[1].Value = false;
            values[2].Value = false;
            ret = new ProcessManager("sysScriptDatabase", confToken).run(new EntityObject("Procedure_Protect", confToken), ref values);
            // The pattern is anchored, so JSCode must be exactly one window.open followed by one
            // console.log whose message holds no single quote.
            StringAssert.Matches(ret.JSCode, new Regex(@"^window\.open\('/temp/Script_\w+\.zip'\);\s*console\.log\('[^']*'\);$"), "no scripts folder: the zip opens, and the message stays one string");
        }
    }
}
