using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Reflection;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;

namespace OBRIVIA.Processing
{
    /// <summary>
    /// Runs a configured process (sysProcess): a static .NET method, its parameters bound by name
    /// (Entity, Ret and the named values), or a stored procedure.
    /// </summary>
    public class ProcessManager
    {
        public ProcessConfig Config { get; }
        public ConfToken ConfToken { get; }
        private readonly Exception configException;

        public ProcessManager(string processName, ConfToken confToken)
        {
            ConfToken = confToken;
            try
            {
                Config = new ProcessConfig(processName, confToken);
            }
            catch (Exception e)
            {
                configException = e;
            }
        }

        /// <summary>Logs an action done outside a process (e.g. in a designer) with its start and end, in sysExternalActionLog.</summary>
        public static void LogExternalAction(ConfToken confToken, DateTime start, DateTime end, string actionType, string source, string actionName, string description)
        {
            var dm = confToken.GetDataManager(confToken.ConnStringId);
            if (!dm.ExecuteSql("insert into sysExternalActionLog (UserName, StartDate, EndDate, ActionType, Source, ActionName, Description) values (@UserName, @StartDate, @EndDate, @ActionType, @Source, @ActionName, @Description)",
                new BaseCollection { { "@UserName", confToken.UserSecurity.UserName }, { "@StartDate", start }, { "@EndDate", end }, { "@ActionType", actionType }, { "@Source", source }, { "@ActionName", actionName }, { "@Description", description } }))
            {
                throw dm.LastException;
            }
        }

        public ProcessHelper run(IEntity Entity, bool UseTransaction = false)
        {
            KeyValuePairs[] none = null;
            return run(Entity, ref none, UseTransaction);
        }

        /// <summary>Runs the process on the entity with the named values; a ByRef parameter's new value goes back into Params.</summary>
        public ProcessHelper run(IEntity Entity, ref KeyValuePairs[] Params, bool UseTransaction = false)
        {
            var helper = new ProcessHelper { ConfToken = ConfToken, LastProcessName = Config?.ProcessName };
            try
            {
                if (configException != null)
                {
                    throw configException;
                }
                var values = (Params ?? new KeyValuePairs[0]).Where(pair => pair != null).ToArray();
                bool done = Config.TypeId == eProcessType.Code ? RunMethod(Entity, values, ref helper) : RunStored(Entity, values, helper);
                helper.Success = helper.Success && done;
            }
            catch (Exception e)
            {
                helper.Success = false;
                helper.LastException = e is TargetInvocationException && e.InnerException != null ? e.InnerException : e;
            }
            return helper;
        }

        /// <summary>
        /// Runs the process, then each next process of its chain on the same entity and values, while they
        /// succeed, up to lastProcessName (included); the result is that of the last process run.
        /// </summary>
        public ProcessHelper runProcessChain(IEntity Entity) => runProcessChain(Entity, null);

        public ProcessHelper runProcessChain(IEntity Entity, KeyValuePairs[] Params, string lastProcessName = null, bool UseTransaction = false, bool runNextProcesses = true)
        {
            ProcessHelper helper = run(Entity, ref Params, UseTransaction);
            string next = Config?.NextProcessName;
            if (helper.Success && runNextProcesses && !Util.IsBlank(next) && !string.Equals(Config.ProcessName, lastProcessName, StringComparison.OrdinalIgnoreCase))
            {
                return new ProcessManager(next, ConfToken).runProcessChain(Entity, Params, lastProcessName, UseTransaction, runNextProcesses);
            }
            return helper;
        }

        /// <summary>The process after processName in its chain; for a blank name, this process, the chain's start.</summary>
        public string getNextProcess(string processName)
        {
            return Util.IsBlank(processName) ? Config?.ProcessName : new ProcessManager(processName, ConfToken).Config?.NextProcessName;
        }

        /// <summary>Runs the chain from the process fromProcessName (none: nothing to run) up to untilProcessName (included; none: to its end).</summary>
        public ProcessHelper runProcessChainFromUntil(IEntity Entity, KeyValuePairs[] Params, string fromProcessName, string untilProcessName = null)
        {
            return Util.IsBlank(fromProcessName) ? new ProcessHelper { ConfToken = ConfToken } : new ProcessManager(fromProcessName, ConfToken).runProcessChain(Entity, Params, untilProcessName);
        }

        /// <summary>
        /// The process's public static method; of several overloads, one whose parameters the values fit (each is Entity, Ret,
        /// a value's name or optional), the one that takes the most of the values.
        /// </summary>
        private MethodInfo Method(Type type, KeyValuePairs[] values)
        {
            bool Given(ParameterInfo parameter)
            {
                return values.Any(p => string.Equals(p.Key, parameter.Name, StringComparison.OrdinalIgnoreCase));
            }
            MethodInfo[] methods = type.GetMethods(BindingFlags.Public | BindingFlags.Static).Where(m => m.Name == Config.MethodName).ToArray();
            if (methods.Length < 2)
            {
                return methods.FirstOrDefault();
            }
            return methods
                .Where(m => m.GetParameters().All(p => Given(p) || p.HasDefaultValue || p.Name.Equals("Entity", StringComparison.OrdinalIgnoreCase) || p.Name.Equals("Ret", StringComparison.OrdinalIgnoreCase)))
                .OrderByDescending(m => m.GetParameters().Count(Given))
                .FirstOrDefault();
        }

        /// <summary>The process's assembly by name; its row names it as a form loads it, by its file under the application's folder ("bin/OBRIVIA.Processes").</summary>
        private string AssemblyName => System.IO.Path.GetFileName(Config.File);

        private bool RunMethod(IEntity entity, KeyValuePairs[] values, ref ProcessHelper helper)
        {
            MethodInfo method = Method(Assembly.Load(AssemblyName).GetType(Config.ClassName, true), values)
                ?? throw new MissingMethodException(Config.ClassName, Config.MethodName);
            ParameterInfo[] parameters = method.GetParameters();
            var args = new object[parameters.Length];
            for (int i = 0; i < parameters.Length; i++)
            {
                Type type = parameters[i].ParameterType.IsByRef ? parameters[i].ParameterType.GetElementType() : parameters[i].ParameterType;
                KeyValuePairs pair = values.FirstOrDefault(p => string.Equals(p.Key, parameters[i].Name, StringComparison.OrdinalIgnoreCase));
                if (parameters[i].Name.Equals("Entity", StringComparison.OrdinalIgnoreCase))
                {
                    args[i] = entity;
                }
                else if (parameters[i].Name.Equals("Ret", StringComparison.OrdinalIgnoreCase))
                {
                    args[i] = helper;
                }
                else if (pair != null)
                {
                    args[i] = ChangeType(pair.Value, type);
                }
                else
                {
                    args[i] = parameters[i].HasDefaultValue ? parameters[i].DefaultValue : type.IsValueType ? Activator.CreateInstance(type) : null;
                }
            }
            object returned = method.Invoke(null, args);
            for (int i = 0; i < parameters.Length; i++)
            {
                if (parameters[i].ParameterType.IsByRef)
                {
                    if (args[i] is ProcessHelper byRef)
                    {
                        helper = byRef;
                    }
                    foreach (KeyValuePairs pair in values.Where(p => string.Equals(p.Key, parameters[i].Name, StringComparison.OrdinalIgnoreCase)))
                    {
                        pair.Value = args[i];
                    }
                }
            }
            // A value the method returns (a form-logic process's actions, ...) goes back to the caller in Data as its Result.
            if (returned != null && !(returned is bool))
            {
                helper.Data["Result"] = returned;
            }
            // What the method hands back through its other ByRef parameters (a service's response, ...) goes back to the caller in Data.
            for (int i = 0; i < parameters.Length; i++)
            {
                if (parameters[i].ParameterType.IsByRef && !(args[i] is ProcessHelper) && !(args[i] is IEntity))
                {
                    helper.Data[parameters[i].Name] = args[i];
                }
            }
            return !(returned is bool ok) || ok;
        }

        /// <summary>
        /// Fills Params with the parameters the process declares: a .NET method's, but Entity and Ret (its
        /// assembly from binPath when it is there), or a stored procedure's; false when the process can't be found.
        /// </summary>
        public bool GetParamList(BaseCollection Params, string binPath)
        {
            if (configException != null)
            {
                return false;
            }
            if (Config.TypeId == eProcessType.Stored)
            {
                var dm = ConfToken.GetDataManager(Config.ConnStringId);
                DataTable declared = dm.DataTable("select p.parameter_name, p.data_type from information_schema.parameters p join information_schema.routines r on r.specific_name = p.specific_name " +
                    "where lower(r.routine_name) = lower(@Name) and p.parameter_mode in ('IN', 'INOUT') order by p.ordinal_position", new BaseCollection { { "@Name", Config.StoredName } });
                if (declared == null)
                {
                    return false;
                }
                foreach (DataRow row in declared.Rows)
                {
                    string name = row[0].ToString().TrimStart('@');
                    Params[name] = new BasicParam { Name = name, ParamType = row[1].ToString() };
                }
                return true;
            }
            try
            {
                string file = System.IO.Path.Combine(binPath ?? "", AssemblyName + ".dll");
                Assembly assembly = System.IO.File.Exists(file) ? Assembly.LoadFrom(file) : Assembly.Load(AssemblyName);
                MethodInfo method = Method(assembly.GetType(Config.ClassName, true), new KeyValuePairs[0]);
                if (method == null)
                {
                    return false;
                }
                foreach (ParameterInfo parameter in method.GetParameters().Where(p => !p.Name.Equals("Entity", StringComparison.OrdinalIgnoreCase) && !p.Name.Equals("Ret", StringComparison.OrdinalIgnoreCase)))
                {
                    Type type = parameter.ParameterType.IsByRef ? parameter.ParameterType.GetElementType() : parameter.ParameterType;
                    Params[parameter.Name] = new BasicParam { Name = parameter.Name, ParamType = (Nullable.GetUnderlyingType(type) ?? type).Name };
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>Compiles a process's C# source into an assembly in binPath, named after its first class; throws with the compiler's errors.</summary>
        public static string generateAssemblyFromCode(string sourceCode, string binPath, ConfToken confToken)
        {
            string name = System.Text.RegularExpressions.Regex.Match(sourceCode, @"\bclass\s+(\w+)").Groups[1].Value;
            System.IO.Directory.CreateDirectory(binPath);
            var options = new System.CodeDom.Compiler.CompilerParameters { OutputAssembly = System.IO.Path.Combine(binPath, name + ".dll"), GenerateInMemory = false };
            options.ReferencedAssemblies.AddRange(new[] { "System.dll", "System.Data.dll", "System.Core.dll", typeof(ProcessManager).Assembly.Location });
            using (var compiler = new Microsoft.CSharp.CSharpCodeProvider())
            {
                var result = compiler.CompileAssemblyFromSource(options, sourceCode);
                if (result.Errors.HasErrors)
                {
                    throw new Exceptions.LocalizedException(string.Join(System.Environment.NewLine, result.Errors.Cast<System.CodeDom.Compiler.CompilerError>().Where(e => !e.IsWarning).Select(e => e.ToString())));
                }
            }
            return options.OutputAssembly;
        }

        private static object ChangeType(object value, Type type)
        {
            type = Nullable.GetUnderlyingType(type) ?? type;
            if (value == null && type == typeof(object))
            {
                // A value given empty (a form's empty field) reaches an untyped parameter as the database's null.
                return DBNull.Value;
            }
            if (type.IsInstanceOfType(value))
            {
                return value;
            }
            // A JSON object or array, or a base64 text given for bytes.
            if (value is Newtonsoft.Json.Linq.JToken || value is string && type == typeof(byte[]))
            {
                return Newtonsoft.Json.Linq.JToken.FromObject(value).ToObject(type);
            }
            if (Util.IsBlank(value) && type != typeof(string))
            {
                return type.IsValueType ? Activator.CreateInstance(type) : null;
            }
            if (type.IsEnum)
            {
                return Enum.Parse(type, value.ToString(), true);
            }
            return Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// A value for a stored procedure. The web API hands on its JSON values as they came (JTokens): each goes as its text
        /// (an object or array as JSON, a JSON null as null), which the procedure converts to its parameter's type.
        /// </summary>
        private static object StoredValue(object value)
        {
            if (!(value is Newtonsoft.Json.Linq.JToken json))
            {
                return value;
            }
            if (json is Newtonsoft.Json.Linq.JValue plain)
            {
                return plain.Value == null ? null : Convert.ToString(plain.Value, CultureInfo.InvariantCulture);
            }
            return json.ToString(Newtonsoft.Json.Formatting.None);
        }

        /// <summary>Each configured parameter takes the named value, else the entity's column of that name.</summary>
        private bool RunStored(IEntity entity, KeyValuePairs[] values, ProcessHelper helper)
        {
            var parameters = new BaseCollection();
            DataSet row = (entity as EntityObject)?.GetData;
            foreach (var param in Config.Params.Values.Where(p => !p.DetachedFromDB))
            {
                KeyValuePairs pair = values.FirstOrDefault(p => string.Equals(p.Key, param.Name, StringComparison.OrdinalIgnoreCase));
                parameters.Add("@" + param.Name, pair != null ? StoredValue(pair.Value) : row != null && row.Tables[0].Columns.Contains(param.Name) ? ((EntityObject)entity)[param.Name] : null);
            }
            var dm = ConfToken.GetDataManager(Config.ConnStringId);
            DataTable result = null;
            if (!dm.ExecuteStoredResult(Config.StoredName, parameters, ref result))
            {
                helper.LastException = dm.LastException;
                return false;
            }
            helper.Data = new BaseCollection { { "Result", result.DataTableToList(ConfToken) } };
            return true;
        }

        /// <summary>What a process gives back: success, messages, script for the page and data.</summary>
        public class ProcessHelper
        {
            public bool Success { get; set; } = true;
            public Exception LastException { get; set; }
            public string JSCode { get; set; }
            /// <summary>The process that gave this result (the last one run of a chain).</summary>
            public string LastProcessName { get; set; }
            public string LastAfterProcessName { get; set; }
            public string WarningMessage { get; set; }
            public string SuccessMessage { get; set; }
            public BaseCollection Data { get; set; } = new BaseCollection();
            [Newtonsoft.Json.JsonIgnore]
            public ConfToken ConfToken { get; set; }
        }

        /// <summary>The form whose property changed, as a form-logic process receives it.</summary>
        public class FormSender
        {
            public EntityObject Entity { get; set; }
            public EntityCollection Collection { get; set; }
            public KeyValuePairs[] Defaults { get; set; }
            public string ObjectName { get; set; }
            public string ProcessName { get; set; }
            public string ReportName { get; set; }
            public string PropertyName { get; set; }
            public BaseCollection FormValues { get; set; } = new BaseCollection();
        }

        /// <summary>A change a form-logic process asks of a form's property.</summary>
        public class FormAction
        {
            public string PropertyName { get; set; }
            public string TriggerPropertyName { get; set; }
            public string ObjectName { get; set; }
            public string JSCode { get; set; }
            public bool changeValue { get; set; }
            public object newValue { get; set; }
            public bool changeEnabled { get; set; }
            public bool newEnabled { get; set; }
            public bool changeVisibility { get; set; }
            public bool newVisibility { get; set; }
            public bool changeRequired { get; set; }
            public bool newRequired { get; set; }
            public bool changeClass { get; set; }
            public string newClass { get; set; }
            public bool changeLabel { get; set; }
            public string newLabel { get; set; }
            public bool changeSQL { get; set; }
            public string newSQL { get; set; }
            public List<BaseCollection> newSqlItems { get; set; }
            public bool changeCustomProperty { get; set; }
            public ObjectProperty newCustomProperty { get; set; }
            /// <summary>Whether the browser re-evaluates the dependencies of the changed property.</summary>
            public bool cascadeDependencies { get; set; }
            public List<DependencyError> dependencyErrors { get; set; } = new List<DependencyError>();
        }
    }
}
