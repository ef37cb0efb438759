/*
 * Defines the two kinds of process, a .NET method or a stored procedure, and loads one process's
 * configuration. The sysProcess row fills the read-only properties, then the parameters are read
 * in PropertyOrder, each configured from its own row, then the dependencies between them are
 * added. All queries share one DataManager from the token's connection and one @ProcessName
 * parameter. ProcessParam and ProcessParamCollection are the ObjectProperty types that hold the
 * parameters.
 */
using System;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA.Processing
{
    /// <summary>
    /// These values match the ProcessType column: 0 is Code, 1 is Stored.
    /// </summary>
    public enum eProcessType { Code = 0, Stored = 1 }
}

namespace OBRIVIA.Objects.Settings
{
    using OBRIVIA.Processing;

    /// <summary>A process's row of sysProcess and its parameters (sysProcessParam).</summary>
    public class ProcessConfig
    {
        public string ProcessName { get; }
        public eProcessType TypeId { get; }
        /// <summary>The assembly of a .NET process, loaded by name.</summary>
        public string File { get; }
        public string ClassName { get; }
        public string MethodName { get; }
        public string StoredName { get; }
        public string ConnStringId { get; }
        public bool SyrovoParams { get; }
        public bool WebApiCanView { get; }
        /// <summary>The process that follows this one in its chain, or null.</summary>
        public string NextProcessName { get; }
        public ProcessParamCollection Params { get; } = new ProcessParamCollection();
        public string ProcessDescrip { get; }
        /// <summary>The form-logic process run when the process's parameters form opens.</summary>
        public string LoadProcessName { get; }
        public string RunButtonText { get; }
        public string RunButtonIconName { get; }
        public string JSforParams { get; }

        public ProcessConfig(string processName) : this(processName, GlobalVars.ConfToken) { }

        /// <summary>
        /// The one-argument constructor reaches this with the session's token from GlobalVars.
        /// </summary>
        public ProcessConfig(string processName, ConfToken confToken)
        {
            DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
            var name = new BaseCollection { { "@ProcessName", processName } };
            // A null table means the query failed, and its exception is rethrown; an empty table
            // is reported as an unconfigured process.
            DataTable process = dm.DataTable("select * from sysProcess where ProcessName = @ProcessName", name) ?? throw dm.LastException;
            if (process.Rows.Count == 0)
            {
                throw new LocalizedException("Process " + processName + " is not configured.");
            }
            DataRow row = process.Rows[0];
            ProcessName = (string)row["ProcessName"];
            // The boxed value is unboxed straight to the enum, so the column must hold an int; an
            // int other than 0 or 1 still converts, to an unnamed value.
            TypeId = (eProcessType)row["ProcessType"];
            // The as-casts turn DBNull into null for the optional columns, while ProcessName,
            // ConnStringId and the two flags are hard casts and must hold values.
            File = row["AssemblyName"] as string;
            ClassName = row["ClassName"] as string;
            MethodName = row["MethodName"] as string;
            StoredName = row["ProcedureName"] as string;
            ConnStringId = (string)row["ConnStringId"];
            SyrovoParams = (bool)row["SyrovoParams"];
            WebApiCanView = (bool)row["WebApiCanView"];
            NextProcessName = row["NextProcessName"] as string;
            ProcessDescrip = row["ProcessDescrip"] as string;
            LoadProcessName = row["LoadProcessName"] as string;
            RunButtonText = row["RunButtonText"] as string;
            RunButtonIconName = row["RunButtonIconName"] as string;
            JSforParams = row["JSforParams"] as string;
            foreach (DataRow param in dm.DataTable("select * from sysProcessParam where ProcessName = @ProcessName order by PropertyOrder", name).Rows)
            {
                // Each parameter is created from its name and then filled from the whole row by
                // Configure.
                var processParam = new ProcessParam((string)param["ParamName"]);
                processParam.Configure(param);
                // Parameters go into Params keyed by Name, in PropertyOrder.
                Params.Add(processParam.Name, processParam);
            }
            // This runs after the loop, once Params holds every parameter of the process.
            ObjectProperty.AddDependencies(Params, dm.DataTable("select * from sysProcessParamDependency where ProcessName = @ProcessName", name));
        }
    }

    /// <summary>
    /// Adds nothing to ObjectProperty; it gives process parameters their own type.
    /// </summary>
    [Serializable]
    public class ProcessParam : ObjectProperty
    {
        public ProcessParam(string name) : base(name) { }
    }

    [Serializable]
    public class ProcessParamCollection : ObjectPropertyCollection
    {
        public ProcessParamCollection() { }

        /// <summary>
        /// Lets the serializable collection be rebuilt when deserialized.
        /// </summary>
        protected ProcessParamCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }
}
