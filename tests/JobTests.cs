/*
 * Checks that jobs defined in QUARTZ_SCHEDULER_JOBS run through the Quartz scheduler and log each
 * run to LOG_JOBEXCECUTION. The scheduler is started once for the whole assembly, and its start
 * time is kept so that EndedRun counts only runs from this session. The tests poll the log table
 * and the scheduler's triggers instead of waiting on jobs directly. One test saves, edits and
 * deletes a job row through UI.Entity and waits for the triggers to follow each change.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.QuartzSheduler;
using OBRIVIA.Utilities.General;
using Quartz;
using Quartz.Impl;

namespace OBRIVIA.Tests
{
    /// <summary>The jobs of tests/test_data.sql, run by the scheduler that JobScheduler.Start loads from QUARTZ_SCHEDULER_JOBS.</summary>
    [TestClass]
    public class JobTests
    {
        /// <summary>
        /// Set just before the scheduler starts. EndedRun compares JobStart against it, so log rows
        /// from earlier runs of the suite cannot satisfy a wait.
        /// </summary>
        private static DateTime started;

        /// <summary>Before any test: Quartz and CreateScheduler read the config file through ConfigurationManager, which System.Web takes over once a test makes an HTTP context.</summary>
        [AssemblyInitialize]
        public static void StartScheduler(TestContext context)
        {
            started = DateTime.Now;
            // Wait blocks until Start's task completes, so the jobs are loaded before the first
            // test.
            JobScheduler.Start(new DataManager("CORE")).Wait();
        }

        [ClassCleanup]
        public static void StopScheduler()
        {
            // Finds the scheduler by name. Clear removes its jobs and triggers, and Shutdown(true)
            // waits for running jobs to complete before returning.
            var scheduler = new StdSchedulerFactory().GetScheduler("ProcessScheduler").Result;
            scheduler.Clear().Wait();
            scheduler.Shutdown(true).Wait();
        }

        /// <summary>A run of the job since the scheduler started that has ended, waiting up to 15 s for one.</summary>
        private static DataRow EndedRun(string jobName)
        {
            // Polls every 200 ms for a finished run (JobEnd set) that started at or after started.
            // The loop leaves once a row appears or 15 s have passed. The assert then fails with
            // the job's name if no row came; otherwise the first matching row is returned.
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
            // testRename is expected to fire on its own after start and rename item -1 to
            // "scheduled".
            DataRow run = EndedRun("testRename");

            // Message serves as the assert text, so a failed run reports its logged error.
            Assert.IsFalse((bool)run["HasError"], (string)run["Message"]);
            Assert.AreEqual("scheduled", new DataManager("CORE").GetValue("select Name from sysTestItem where ItemId = -1"));
        }

        [TestMethod]
        public void AJobRowSavedThroughItsObjectIsScheduledRescheduledAndUnscheduled()
        {
            Session.LogIn("admin");
            var scheduler = SchedulerRepository.Instance.Lookup("ProcessScheduler").Result;
            var key = new JobKey("testSaved", "tests");
            // Reads the cron string of the job's single trigger, or null when the job has none.
            // SingleOrDefault throws if the job has more than one trigger.
            string Cron() => (scheduler.GetTriggersOfJob(key).Result.SingleOrDefault() as ICronTrigger)?.CronExpressionString;
            // The scheduler is checked repeatedly for up to 15 s rather than once. The final
            // assert shows the last value seen if the cron never matched.
            void WaitFor(string cron)
            {
                var watch = Stopwatch.StartNew();
                while (Cron() != cron && watch.Elapsed.TotalSeconds < 15)
                {
                    Thread.Sleep(200);
                }
                Assert.AreEqual(cron, Cron());
            }

            // The cron fires only once, at midnight on 1 January 2099, and the start date is in
            // 2098, so the job cannot fire by itself during the test; it runs only through
            // TriggerJob below.
            UI.Entity.InsertEntity("QUARTZ_SCHEDULER_JOBS", new[] { new KeyValuePairs("objidr", "testSaved"), new KeyValuePairs("objgroup", "tests"), new KeyValuePairs("objProcessName", "sysTestRename"),
                new KeyValuePairs("objprocessparams", "[{\"param\": \"Name\", \"value\": \"scheduled\"}]"), new KeyValuePairs("objObjectName", "sysTestItem"), new KeyValuePairs("objObjectWhere", "ItemId = -1"),
                new KeyValuePairs("objUser", "admin"), new KeyValuePairs("objcronexpression", "0 0 0 1 1 ? 2099"), new KeyValuePairs("objDateTimeStart", "2098-06-01") });
            WaitFor("0 0 0 1 1 ? 2099");
            Assert.AreEqual(2098, scheduler.GetTriggersOfJob(key).Result.Single().StartTimeUtc.Year, "the row's start");
            // Saving the row leads to a reload, and testRename must still have exactly one trigger
            // afterwards.
            Assert.AreEqual(1, scheduler.GetTriggersOfJob(new JobKey("testRename", "tests")).Result.Count, "a reload keeps one trigger a job");
            // TriggerJob fires the saved job immediately, and EndedRun waits for its logged end.
            scheduler.TriggerJob(key).Wait();
            Assert.IsFalse((bool)EndedRun("testSaved")["HasError"]);
            UI.Entity.UpdateEntity("QUARTZ_SCHEDULER_JOBS", "objidr = 'testSaved' and objgroup = 'tests'", new[] { new KeyValuePairs("objcronexpression", "0 0 0 2 2 ? 2099") });
            WaitFor("0 0 0 2 2 ? 2099");
            UI.Entity.DeleteEntity("QUARTZ_SCHEDULER_JOBS", "objidr = 'testSaved' and objgroup = 'tests'");
            // Once the row is deleted, the job has no trigger left, so Cron returns null.
            WaitFor(null);

            var bad = new[] { new KeyValuePairs("objidr", "testBad"), new KeyValuePairs("objgroup", "tests"), new KeyValuePairs("objProcessName", "sysTestRename"),
                new KeyValuePairs("objUser", "admin"), new KeyValuePairs("objcronexpression", "every minute") };
            // "every minute" is not a cron expression, and saving a row the scheduler cannot load
            // must throw.
            Assert.ThrowsException<Exceptions.LocalizedException>(() => UI.Entity.InsertEntity("QUARTZ_SCHEDULER_JOBS", bad), "a row the scheduler can't load fails its save");
            // Removes any testBad row, so nothing is left behind for later runs.
            UI.Entity.DeleteEntity("QUARTZ_SCHEDULER_JOBS", "objidr = 'testBad' and objgroup = 'tests'");
        }

        [TestMethod]
        public void AFailingProcessIsLoggedAsAnError()
        {
            // testFail's process fails, yet its run is still logged with an end. HasError is set,
            // and Message holds the failure text.
            DataRow run = EndedRun("testFail");

            Assert.IsTrue((bool)run["HasError"]);
            StringAssert.Contains((string)run["Message"], "failed on purpose");
        }
    }
}
