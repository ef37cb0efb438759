/*
 * Keeps Quartz jobs in step with the job rows an entity inserts, updates or deletes. Each of
 * InsertJob, UpdateJob and DeleteJob first checks the entity's permission flag, writes through the
 * entity, and only after a successful write changes the scheduler; the outcome goes to Ret.Success
 * and Ret.LastException as well as the return value. Start reads every job row through a stored
 * procedure and schedules one job and one cron trigger per row on the scheduler named
 * ProcessScheduler, creating it if the factory does not find it. ClearJob removes a single job key
 * and, on an update, reloads through Start, while TriggerJob fires a stored job at once.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.Data;
using System.Threading.Tasks;
using Quartz;
using Quartz.Impl;
using Quartz.Impl.Matchers;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;
using OBRIVIA.Objects;
using static OBRIVIA.Objects.Settings.ObjectSettings;

#nullable enable
namespace OBRIVIA.QuartzSheduler
{
	public class JobScheduler
	{
		/// <summary>
		/// Shared by all UpdateJob calls so that one update's clear and reload cannot interleave
		/// with another's.
		/// </summary>
		private static object _lockObj = new object();

		/// <summary>
		/// When the entity refuses inserts, this returns false with Ret.LastException set and
		/// leaves Ret.Success unchanged; a failing Start surfaces as the exception caught below.
		/// </summary>
		public static bool InsertJob(EntityObject Entity, OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
		{
			try {
				if (!Entity.CanInsert)
				{
					Ret.LastException = new Exceptions.LocalizedException(@"RT6A6249243130E1F8Jobsz__Insert_error", Exceptions.LocalizedException.SeverityTypes.HighWarning);
					return false;
				}

				// Start loads every job row, not only the new one, and replaces jobs already
				// stored under the same keys.
				if (Entity.InsertProcess(Entity.TableName, eUpdateType.Standard, Entity.ConnectionKey))
				{
					// Job initialization after a successful Job insert, waited for so that a failure
					// reaches the catch below
					Task.Run(() => Start(Entity.DataManager)).GetAwaiter().GetResult();

					Ret.Success = true;
					return true;
				}
				else
				{
					Ret.Success = false;
					Ret.LastException = Entity.LastException;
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

		/// <summary>
		/// Follows the same flow as InsertJob, but the scheduler change goes through ClearJob with
		/// a reload.
		/// </summary>
		public static bool UpdateJob(EntityObject Entity, OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
		{
			DataManager DataManager = new DataManager(@"CORE", false);
			try
			{
				string sJobID, sJobGroup;

				if (!Entity.CanUpdate)
				{
					Ret.LastException = new Exceptions.LocalizedException(@"RT6A6249243130E1F8Jobsz__Update_error", Exceptions.LocalizedException.SeverityTypes.HighWarning);
					return false;
				}

				// Takes the first changed row of the first table, and GetChanges returns null when
				// nothing changed, so an unchanged entity throws here and ends in the catch.
				DataRow? EntityRow = Entity.GetData.Tables[0].GetChanges().Rows[0];

				// The original versions are read because the scheduler still holds the job under
				// its key from before the update, even if the update changed the id or group.
				sJobID = EntityRow[@"objidr", DataRowVersion.Original].ToString() ?? @"";
				sJobGroup = EntityRow[@"objgroup", DataRowVersion.Original].ToString() ?? @"";

				if (Entity.UpdateProcess(eUpdateType.Standard, Entity.ConnectionKey))
				{
					// The lock spans the whole clear and reload, which is waited for so that a
					// failure reaches the catch below.
					lock (_lockObj)
					{
						// Job initialization after a successful Job Update
						Task.Run(() => ClearJob(sJobID, sJobGroup, true)).GetAwaiter().GetResult();
					}

					Ret.Success = true;
					return true;
				}
				else
				{
					Ret.Success = false;
					Ret.LastException = Entity.LastException;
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

		public static bool DeleteJob(EntityObject Entity, OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
		{
			try
			{
				string sJobID, sJobGroup;

				if (!Entity.CanDelete)
				{
					Ret.LastException = new Exceptions.LocalizedException(@"RT6A6249243130E1F8Jobsz__Delete_error", Exceptions.LocalizedException.SeverityTypes.HighWarning);
					return false;
				}

				// Id and group are taken before the row is deleted, so the scheduler job can still
				// be found afterwards.
				sJobID = Entity[@"objidr"].ToString() ?? @"";
				sJobGroup = Entity[@"objgroup"].ToString() ?? @"";

				// The row is saved with objkey set to false before the delete runs.
				Entity[@"objkey"] = false;
				Entity.Update(true, null, null);

				// Job removal after a successful Job deletion
				if (Entity.DeleteProcess(Entity.TableName, eUpdateType.Standard, Entity.ConnectionKey))
				{
					// Waited for after the delete; isUpdate false removes the job without
					// reloading it.
					Task.Run(() => ClearJob(sJobID, sJobGroup, false)).GetAwaiter().GetResult();

					Ret.Success = true;
					return true;
				}
				else
				{
					Ret.Success = false;
					Ret.LastException = Entity.LastException;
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

		/// <summary>
		/// Any failure, including an error reported by the DataManager, is rethrown as an
		/// InvalidOperationException that carries only the original message, and the DataManager is
		/// closed on every path.
		/// </summary>
		public static async Task ClearJob(string JobName, string JobGroup, bool isUpdate = false)
		{
			DataManager DataManager = new DataManager(@"CORE", false);

			try
			{
				IScheduler? iScheduler;
				iScheduler = await new StdSchedulerFactory().GetScheduler(@"ProcessScheduler");

				// delete the job, returns boolean independent of key being present or not in the scheduler
				await iScheduler!.DeleteJob(new JobKey(JobName, JobGroup), default);

				// This runs on an Update only (not delete) to reload the updated Job process
				if (isUpdate == true)
				{
					BaseCollection sqlParams = new ();

					sqlParams[@"objidr"] = JobName;
					sqlParams[@"objgroup"] = JobGroup;

					// Only the error state of this call is checked here; the same DataManager is
					// then passed to Start.
					DataManager.ExecuteStored(@"QUARTZ_SCHEDULER__GetCurrentJobData", sqlParams);

					if (DataManager.LastException != null) throw DataManager.LastException;

					// Start reloads all rows with replace set, so the updated job comes back under
					// whatever key its row now holds.
					await Start(DataManager);
				}
			}
			catch (Exception ex)
			{
				throw new InvalidOperationException(@"Exception when clearing Job: " + ex.Message);
			}
			finally
			{
				DataManager?.Close();
			}
		}

		/// <summary>
		/// Rows are scheduled one after another, so a failing row stops the loop and leaves the
		/// earlier rows already scheduled.
		/// </summary>
		public static async Task Start(DataManager lDataManager)
		{
			IScheduler? iScheduler;

			iScheduler = await new StdSchedulerFactory().GetScheduler(@"ProcessScheduler");

			// Getting a scheduler by name yields null when none with that name exists in this
			// process, and in that case one is built from CreateScheduler and started.
			if (iScheduler == null)
			{
				iScheduler = await JobScheduler.CreateScheduler();
				await iScheduler.Start();
			}

			DataTable dtResult = new DataTable();
			
			try
			{
				// Read all the jobs from the database and schedule them:
				lDataManager.ExecuteStoredResult(@"QUARTZ_SCHEDULER__LoadAllJobs", new BaseCollection(), ref dtResult);
				if (lDataManager.LastException != null)
					throw lDataManager.LastException;

				// Read each row, creating job and trigger:
				foreach (DataRow oRow in dtResult.Rows)
				{
					IJobDetail job = JobScheduler.CreateJob(oRow[@"objidr"].ToString(),
															oRow[@"objgroup"].ToString(),
															oRow[@"objProcessName"].ToString(),
															oRow[@"objprocessparams"].ToString(),
															oRow[@"objObjectName"].ToString(),
															oRow[@"objObjectWhere"].ToString(),
															oRow[@"objUser"].ToString());

					// A DBNull end means the trigger has no end, whereas objDateTimeStart is cast
					// directly and so must hold a date for the row to load.
					DateTime? dtEndTime = null;
					if (oRow[@"objDateTimeEnd"] != DBNull.Value)
						dtEndTime = (DateTime?)oRow[@"objDateTimeEnd"];

					ITrigger trigger = JobScheduler.CreateTrigger(oRow[@"objidr"].ToString(),
																oRow[@"objgroup"].ToString(),
																oRow[@"objcronexpression"].ToString(),
																(DateTime)oRow[@"objDateTimeStart"],
																dtEndTime,
																Util.ConvertToBoolean(oRow[@"objfireInmediatly"]));

					// Schedule the job using the job and trigger (replacing the one the job store already keeps):
					await iScheduler.ScheduleJob(job, new[] { trigger }, true);
				}
			}
			catch (Exception ex)
			{
				throw new InvalidOperationException(@"Exception when initializing Quartz Jobs: " + ex.Message);
			}
		}

		/// <summary>
		/// The instance name matches the name Start and ClearJob look up, and the clustered ADO job
		/// store keeps jobs in QRTZ_-prefixed SQL Server tables reached through the CORE connection
		/// string.
		/// </summary>
		public static async Task<IScheduler> CreateScheduler()
		{
			StdSchedulerFactory factory = new StdSchedulerFactory
			                              (new NameValueCollection
			                              {
				                              // Scheduler Section
				                              { "quartz.scheduler.instanceName", "ProcessScheduler"},

				                              // JobStore Settings
				                              { "quartz.jobStore.type", @"Quartz.Impl.AdoJobStore.JobStoreTX, Quartz" },
				                              { "quartz.jobStore.clustered", "true" },
				                              { "quartz.jobStore.driverDelegateType", "Quartz.Impl.AdoJobStore.SqlServerDelegate, Quartz" },
				                              { "quartz.jobStore.tablePrefix", "QRTZ_" },
				                              { "quartz.jobStore.dataSource", "myDS" },
				                              { "quartz.jobStore.useProperties", "false" },
				                              { "quartz.jobStore.lockHandler.type", "Quartz.Impl.AdoJobStore.UpdateLockRowSemaphore, Quartz" },
				                              { "quartz.serializer.type", "binary" },

				                              // DataSource Settings
				                              { "quartz.dataSource.myDS.connectionString", ConfigurationManager.ConnectionStrings[@"CORE"].ConnectionString },
				                              { "quartz.dataSource.myDS.provider", "SqlServer-41" }
			                              });
			return await factory.GetScheduler();
		}

		/// <summary>
		/// Job and trigger share the same name and group taken from the row; the row fields go into
		/// the job data map under the keys shown, for example ObjectWhere as ObjectToken and the
		/// user as Token.
		/// </summary>
		public static IJobDetail CreateJob(string JobName, string JobGroup, string ProcessName, string ProcessParams, string ObjectName, string ObjectWhere, string UserName)
		{
			IJobDetail job = JobBuilder.Create<ProcessJob>()
				.WithIdentity(JobName, JobGroup)
				.UsingJobData(@"JobDescription", ProcessName)
				.UsingJobData(@"StartUp", ProcessParams)
				.UsingJobData(@"ObjectName", ObjectName)
				.UsingJobData(@"ObjectToken", ObjectWhere)
				.UsingJobData(@"Token", UserName)
				.Build();

			return job;
		}

		/// <summary>
		/// For example, a start of yesterday leaves the trigger starting now, while a start of
		/// tomorrow at 08:00 becomes its StartAt.
		/// </summary>
		public static ITrigger CreateTrigger(string TriggerName, string TriggerGroup, string CronExpression, DateTime startDate, object? endDate, bool ExecuteInmediatlyAfterMisfire)
		{
			TriggerBuilder actualTrigger = TriggerBuilder.Create().WithIdentity(TriggerName, TriggerGroup);

			// Fire-and-proceed runs one missed firing at once, while do-nothing waits for the next
			// regular cron time.
			if (ExecuteInmediatlyAfterMisfire)
				// if ExecuteAfterMisfire true execute job immediately after misfire
				actualTrigger.WithCronSchedule(CronExpression, x => x.WithMisfireHandlingInstructionFireAndProceed());
			else
				// else standard process (do nothing after misfire)
				actualTrigger.WithCronSchedule(CronExpression, x => x.WithMisfireHandlingInstructionDoNothing());

			// A start still to come holds the first fire back; one already passed leaves the
			// trigger starting now, so a reload does not count the fire times since as misfired.
			if (startDate > DateTime.Now)
				actualTrigger = actualTrigger.StartAt(startDate);

			// Both null and DBNull count as having no end date.
			if (endDate != null && endDate is not DBNull)
				actualTrigger = actualTrigger.EndAt(Convert.ToDateTime(endDate));

			return actualTrigger.Build();
		}

		/// <summary>
		/// Looks through the job keys of the entity's group, fires the first key whose name equals
		/// objidr, and reports success even when no key matches.
		/// </summary>
		public static bool TriggerJob(EntityObject Entity, OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
		{
			// The scheduler comes from CreateScheduler, which uses the same ProcessScheduler
			// instance name and job store settings.
			IScheduler scheduler = AsyncHelper.Sync(() => JobScheduler.CreateScheduler());
			string sID = Entity[@"objidr"].ToString() ?? @"";
			string sGroup = Entity[@"objgroup"].ToString() ?? @"";

			try
			{
				// Search for matching JobId and JobGroup of currently scheduled jobs, if matched then start job:
				foreach (JobKey jobKey in AsyncHelper.Sync<IReadOnlyCollection<JobKey>>(async () => { return await scheduler.GetJobKeys(GroupMatcher<JobKey>.GroupEquals(sGroup)); }))
				{
					if (jobKey.Name == sID)
					{
						// Fires the job once right away, apart from its cron schedule.
						scheduler.TriggerJob(jobKey);
						break;
					}
				}

				Ret.Success = true;
				return true;
			}
			catch (Exception ex)
			{
				Ret.Success = false;
				Ret.LastException = ex;
				return false;
			}
		}

		/// <summary>
		/// The non-generic Sync starts the work on the thread pool and returns without waiting,
		/// while Sync&lt;T&gt; blocks on Result, so a failure there arrives wrapped in an
		/// AggregateException.
		/// </summary>
		public static class AsyncHelper
		{
			public static void Sync(Func<Task> func)
			{
				_ = Task.Run(func).ConfigureAwait(false);
			}

			public static T Sync<T>(Func<Task<T>> func)
			{
				return Task.Run(func).Result;
			}
		}
	}
}
