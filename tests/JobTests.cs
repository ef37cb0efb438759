using System;
using System.Data;
using System.Diagnostics;
using System.Threading;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.QuartzSheduler;
using OBRIVIA.Utilities.General;
using Quartz.Impl;

namespace OBRIVIA.Tests
{
    /// <summary>The jobs of tests/test_data.sql, run by the scheduler that JobScheduler.Start loads from QUARTZ_SCHEDULER_JOBS.</summary>
    [TestClass]
    public class JobTests
    {
        private static DateTime started;

        /// <summary>Before any test: Quartz and CreateScheduler read the config file through ConfigurationManager, which System.Web takes over once a test makes an HTTP context.</summary>
        [AssemblyInitialize]
        public static void StartScheduler(TestContext context)
        {
            started = DateTime.Now;
            JobScheduler.Start(new DataManager("CORE")).Wait();
        }

        [ClassCleanup]
        public static void StopScheduler()
        {
            var scheduler = new StdSchedulerFactory().GetScheduler("ProcessScheduler").Result;
            scheduler.Clear().Wait();
            scheduler.Shutdown(true).Wait();
        }

        /// <summary>A run of the job since the scheduler started that has ended, waiting up to 15 s for one.</summary>
        private static DataRow EndedRun(string jobName)
        {
            var watch = Stopwatch.StartNew();
            while (true)
            {
                DataTable runs = new DataManager("CORE").DataTable("select * from LOG_JOBEXCECUTION where JobName = @JobName and JobStart >= @Started and JobEnd is not null",
                    new BaseCollection { { "@JobName", jobName }, { "@Started", started } });
                if (runs.Rows.Count > 0 || watch.Elapsed.TotalSeconds > 15)
                {
                    Assert.AreNotEqual(0, runs.Rows.Count, jobName + " did not end within 15 s");
                    return runs.Rows[0];
                }
                Thread.Sleep(200);
            }
        }

        [TestMethod]
        public void AJobRunsItsProcessOnTheRowsOfItsObject()
        {
            DataRow run = EndedRun("testRename");

            Assert.IsFalse((bool)run["HasError"], (string)run["Message"]);
            Assert.AreEqual("scheduled", new DataManager("CORE").GetValue("select Name from sysTestItem where ItemId = -1"));
        }

        [TestMethod]
        public void AFailingProcessIsLoggedAsAnError()
        {
            DataRow run = EndedRun("testFail");

            Assert.IsTrue((bool)run["HasError"]);
            StringAssert.Contains((string)run["Message"], "failed on purpose");
        }
    }
}
