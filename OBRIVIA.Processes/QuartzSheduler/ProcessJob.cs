/*
 * Runs a scheduled process chain as a Quartz job and records each run in a database log. Execute
 * reads the job's data map, gets a configuration token from the user session or builds one, and
 * prepares an optional entity instance and a list of start-up parameters. It passes both to
 * ProcessManager.runProcessChain. A fresh execution id goes to LogStart before the chain and to
 * LogEnd after it, so both calls describe the same run. When the database log fails, the message
 * goes to a file log whose folder comes from the OBRIVIA_CONFIG app setting.
 */
using System;
using System.Threading.Tasks;
using OBRIVIA.Caching;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;
using Newtonsoft.Json;
using Quartz;

namespace OBRIVIA.QuartzSheduler
{
    public class ProcessJob : IJob
    {
        #region "Classes"

        /// <summary>
        /// Pairs a configuration token with an expiration time; the one-argument constructor sets
        /// the expiration one hour after the current local time.
        /// </summary>
        private class connTokenSession
        {
            public ConfToken connToken;
            public DateTime expiration;
            public connTokenSession(ConfToken p_connToken)
            {
                connToken = p_connToken;
                expiration = DateTime.Now.AddHours(1);
            }
            public connTokenSession(ConfToken p_connToken, DateTime p_expiration)
            {
                connToken = p_connToken;
                expiration = p_expiration;
            }

            public connTokenSession() { }
        }

        #endregion
        /// <summary>
        /// The whole body runs on a thread-pool task, and the returned task finishes when the chain
        /// and its logging finish; failures inside the body are caught and logged there.
        /// </summary>
        public Task Execute(IJobExecutionContext context)
        {
            return Task.Run(() => {
                // Declared outside the try so the outer catch can still name the job when reading
                // the job data fails part way.
                string strJobName = "";
                string strJobDesc = "";
                try
                {
                    //Guid of the current execution
                    string strExecutionId = Guid.NewGuid().ToString();

                    //Job deatail for execution
                    strJobName = context.JobDetail.Key.Name;
                    JobDataMap dataMap = context.JobDetail.JobDataMap;

                    strJobDesc = dataMap.GetString("JobDescription");
                    string objectName = dataMap.GetString("ObjectName");
                    string objectToken = dataMap.GetString("ObjectToken");
                    string startUp = dataMap.GetString("StartUp");
                    string strToken = dataMap.GetString("Token");

                    //Starts logging
                    LogStart(strExecutionId, strJobName, DateTime.Now, $"Job {strJobDesc} has started");
                    try
                    {
                        //Gets conn token from session or creates it if its not on it.
                        ConfToken connToken;
                        // The session is looked up by the Token value from the job data; when it
                        // holds no cached token one is built from that value, and the new token is
                        // not stored back into the session here.
                        if (MySession.UserSession(strToken).ContainsKey("OO_connToken"))
                        {
                            connToken = (ConfToken)MySession.UserSession(strToken)["OO_connToken"];
                        }
                        else
                        {
                            connToken = GlobalVars.CreateConfToken(strToken);
                        }

                        //Process Instance
                        IEntity objProcessInstance = null;
                        // A blank ObjectName leaves the instance null, so the chain runs without
                        // an entity; otherwise the object's configuration decides between a
                        // collection and a single object.
                        if (!Util.IsBlank(objectName))
                        {
                            if (connToken.ObjectsConfiguration[objectName].IsCollection)
                            {
                                objProcessInstance = new EntityCollection(objectName, objectToken, connToken);
                            }
                            else
                            {
                                objProcessInstance = new EntityObject(objectName, objectToken, connToken);
                            }
                        }

                        //Process chain Extra
                        KeyValuePairs[] RequiredParams = null;
                        // StartUp is expected to hold a JSON array of objects with param and value
                        // members, and each entry adds one KeyValuePairs to the array. For
                        // example, [{"param":"a","value":"1"},{"param":"b","value":"2"}] yields
                        // two pairs in that order. With no StartUp, or an empty array,
                        // RequiredParams stays null.
                        if (!Util.IsBlank(startUp))
                        {
                            dynamic startUpJson = JsonConvert.DeserializeObject(startUp);
                            foreach (var paramEntry in startUpJson)
                            {
                                if (!Util.IsBlank(RequiredParams))
                                {
                                    Array.Resize(ref RequiredParams, RequiredParams.Length + 1);
                                    RequiredParams[RequiredParams.Length - 1] = new KeyValuePairs(paramEntry.param, paramEntry.value);
                                }
                                else
                                {
                                    RequiredParams = new KeyValuePairs[1];
                                    RequiredParams[0] = new KeyValuePairs(paramEntry.param, paramEntry.value);
                                }
                            }
                        }

                        //Process chain call.
                        ProcessManager.ProcessHelper thisProcessHelper = new ProcessManager(strJobDesc, connToken).runProcessChain(objProcessInstance, RequiredParams);
                        // A successful run is logged without the error flag; a failed run reports
                        // LastException's message when there is one and a generic failure text
                        // otherwise.
                        if (thisProcessHelper.Success)
                        {
                            LogEnd(strExecutionId, strJobName, DateTime.Now, false, $"Job {strJobDesc} has ended with sucess");
                        }
                        else if (thisProcessHelper.LastException != null)
                        {
                            LogEnd(strExecutionId, strJobName, DateTime.Now, true, $"Job {strJobDesc} has encountered an error: {thisProcessHelper.LastException.Message}");

                        }
                        else
                        {
                            LogEnd(strExecutionId, strJobName, DateTime.Now, true, $"Job {strJobDesc} has ended with fail");
                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors from building the token, the instance or the parameters, or
                        // thrown by the chain, still close the run in the log, with HasError set
                        // and the inner exception text.
                        LogEnd(strExecutionId, strJobName, DateTime.Now, true, $"Job {strJobDesc} has encountered an error: {Util.ReadInnerExceptions(ex)}");
                    }

                }
                catch (Exception ex)
                {
                    // The file path falls back to "Unknown" when the app setting cannot be read.
                    string ERROR_SOURCE = "Unknown";
                    try
                    {
                        //Default Log
                        ERROR_SOURCE = Config.AppSettings["OBRIVIA_CONFIG"].Value + "/Quartzshedule.log";
                    }
                    catch (Exception)
                    {
                    }
                    //Writes log file for Job.
                    Util.LogError($"Error while starting writing logs {strJobName} because of {ex.Message}", ERROR_SOURCE);
                }
            });
        }

        /// <summary>
        /// Writes the start row through PG_LOG_IU_JOBEXCECUTION with JobEnd as DBNull and HasError
        /// false; LogEnd calls the same procedure with JobStart as DBNull instead, and both pass
        /// the same ExecutionId.
        /// </summary>
        public void LogStart(string ExecutionId, string JobName, DateTime JobStart, string Message)
        {
            try
            {
                DataManager oDataManager = new DataManager();
                BaseCollection oBaseCollection = new OBRIVIA.Utilities.General.BaseCollection
                {
                    {"ExecutionId", ExecutionId},
                    {"JobName", JobName},
                    {"JobStart", JobStart},
                    {"JobEnd", DBNull.Value},
                    {"HasError", false},
                    {"Message", Message}
                };

                oDataManager.ExecuteStored("PG_LOG_IU_JOBEXCECUTION", oBaseCollection);
                // Close runs before LastException is checked, so the data manager is closed even
                // when the save failed; the error thrown below is caught in this method and
                // written to the file log.
                oDataManager.Close();
                if (oDataManager.LastException != null)
                {
                    throw new InvalidOperationException("Error on exceution log save process: " + oDataManager.LastException.Message,
                        oDataManager.LastException);
                }

            }
            catch (Exception ex)
            {
                string ERROR_SOURCE = "Unknown";
                try
                {
                    //Default Log
                    ERROR_SOURCE = Config.AppSettings["OBRIVIA_CONFIG"].Value + "/Quartzshedule.log";
                }
                catch (Exception)
                {
                }
                OBRIVIA.Utilities.General.Util.LogError($"Error while starting writing logs in database {JobName} ({Message}) because of {ex.Message}", ERROR_SOURCE);
            }
        }

        /// <summary>
        /// Any exception raised while saving is written to the file log here rather than passed to
        /// the caller.
        /// </summary>
        public void LogEnd(string ExecutionId, string JobName, DateTime JobEnd, bool HasError, string Message)
        {
            try
            {
                DataManager oDataManager = new DataManager();
                BaseCollection oBaseCollection = new BaseCollection
                {
                    {"ExecutionId", ExecutionId},
                    {"JobName", JobName},
                    {"JobStart", DBNull.Value},
                    {"JobEnd", JobEnd },
                    {"HasError", HasError},
                    {"Message", Message}
                };
                oDataManager.ExecuteStored("PG_LOG_IU_JOBEXCECUTION", oBaseCollection);
                oDataManager.Close();
            }
            catch (Exception ex)
            {
                string ERROR_SOURCE = "Unknown";
                try
                {
                    //Default Log
                    ERROR_SOURCE = Config.AppSettings["OBRIVIA_CONFIG"].Value + "/Quartzshedule.log";
                }
                catch (Exception)
                {
                }
                OBRIVIA.Utilities.General.Util.LogError($"Error while starting project ending in {JobName} ({Message}) brecause of {ex.Message}", ERROR_SOURCE);
            }
        }
    }
}
