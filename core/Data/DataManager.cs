using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using OBRIVIA.flxDataManager;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA.Data
{
    /// <summary>
    /// Runs SQL and stored procedures on one connection, opened through DbProviderFactories by the
    /// connection's providerName. A failure is kept in LastException and the call returns false or null.
    /// </summary>
    public class DataManager
    {
        public Exception LastException { get; set; }
        public UserConnection Connection { get; private set; }
        public bool KeepOpen { get; set; }
        public int Timeout { get; set; } = 30;
        public eDBType Type => Connection.DBType;
        public string ConnectString => Connection.ConnString;
        public bool InTrans => transaction != null;
        public bool ParseLinkedServers { get; set; } = true;
        /// <summary>The prefix of a parameter's name in SQL.</summary>
        public string ParameterNamePrefix => "@";
        /// <summary>Makes the provider's own parameters.</summary>
        public DataManager _connector => this;
        /// <summary>The connection's own schema, where its unqualified names resolve.</summary>
        public string InnerSchema => Convert.ToString(GetValue("select schema_name()"));

        private readonly bool useContext;
        private DbProviderFactory factory;
        private DbConnection connection;
        private DbTransaction transaction;

        /// <summary>A data manager on the configuration database.</summary>
        public DataManager() : this(GlobalVars.ConnStringConfig) { }

        /// <summary>A data manager on a connection given by name (the user's or the config file's) or by its string.</summary>
        public DataManager(string connStringId, bool useContext = false, ArrayList SQLContext = null, ArrayList PreSQLContext = null, ArrayList PostSQLContext = null)
            : this(Resolve(connStringId), useContext, SQLContext, PreSQLContext, PostSQLContext) { }

        public DataManager(string connString, eDBType dbType, bool useContext = false, ArrayList SQLContext = null, ArrayList PreSQLContext = null, ArrayList PostSQLContext = null)
            : this(new UserConnection { ConnString = connString, DBType = dbType, ProviderName = Resolve(GlobalVars.ConnStringConfig).ProviderName }, useContext, SQLContext, PreSQLContext, PostSQLContext) { }

        public DataManager(UserConnection userConnection, bool useContext = false, ArrayList SQLContext = null, ArrayList PreSQLContext = null, ArrayList PostSQLContext = null)
        {
            Connection = new UserConnection
            {
                ConnStringId = userConnection.ConnStringId,
                ConnString = userConnection.ConnString,
                ProviderName = userConnection.ProviderName,
                DBType = userConnection.DBType,
                SQLContext = SQLContext ?? userConnection.SQLContext,
                PreSQLContext = PreSQLContext ?? userConnection.PreSQLContext,
                PostSQLContext = PostSQLContext ?? userConnection.PostSQLContext
            };
            this.useContext = useContext;
        }

        /// <summary>A data manager on the token's configuration database.</summary>
        public DataManager(Configuration.Tokens.ConfToken confToken) : this(confToken.Connection()) { }

        private static UserConnection Resolve(string connStringId) => Resolve(connStringId, GlobalVars.ConfToken?.UserSecurity?.ConnectionStrings);

        /// <summary>The connection of that name among the user's, else in the config file, else the name taken as a connection string.</summary>
        internal static UserConnection Resolve(string connStringId, UserConnectionCollection userConnections)
        {
            UserConnection found = null;
            connStringId = connStringId == "" ? GlobalVars.ConnStringConfig : connStringId;
            if (connStringId != null && userConnections != null)
            {
                userConnections.TryGetValue(connStringId, out found);
            }
            found = found ?? UserConnection.FromConfig(connStringId);
            if (found == null)
            {
                // Not a name: a connection string, opened with the configuration database's provider.
                found = new UserConnection { ConnString = connStringId, ProviderName = UserConnection.FromConfig(GlobalVars.ConnStringConfig)?.ProviderName };
            }
            return found;
        }

        private DbConnection Open()
        {
            if (connection == null)
            {
                factory = Config.GetFactory(Connection.ProviderName);
                connection = factory.CreateConnection();
                connection.ConnectionString = Connection.ConnString;
                connection.Open();
                if (useContext && Connection.SQLContext != null)
                {
                    foreach (string statement in Connection.SQLContext)
                    {
                        Run(statement, null, CommandType.Text, cmd => cmd.ExecuteNonQuery());
                    }
                }
            }
            return connection;
        }

        private T Run<T>(string sql, object parameters, CommandType type, Func<DbCommand, T> action)
        {
            using (DbCommand command = Open().CreateCommand())
            {
                command.CommandText = type == CommandType.Text ? ObjectMarkers(sql) : sql;
                command.CommandType = type;
                command.CommandTimeout = Timeout;
                command.Transaction = transaction;
                AddParameters(command, parameters);
                return action(command);
            }
        }

        /// <summary>The SQL with each {SqlFrom(object)} marker read as "* FROM" the object's table, by the session's configuration.</summary>
        private static string ObjectMarkers(string sql)
        {
            return sql.Contains("{SqlFrom(") ? System.Text.RegularExpressions.Regex.Replace(sql, @"\{SqlFrom\((\w+)\)\}", m => "* FROM " + GlobalVars.ConfToken.ObjectsConfiguration[m.Groups[1].Value].TableName) : sql;
        }

        /// <summary>Copies name, value and type of each given parameter into the provider's own.</summary>
        private void AddParameters(DbCommand command, object parameters)
        {
            if (parameters is IDictionary<string, object> named)
            {
                foreach (var pair in named)
                {
                    DbParameter parameter = command.CreateParameter();
                    parameter.ParameterName = pair.Key;
                    parameter.Value = pair.Value ?? DBNull.Value;
                    command.Parameters.Add(parameter);
                }
            }
            else if (parameters is IEnumerable list)
            {
                foreach (DbParameter given in list)
                {
                    DbParameter parameter = command.CreateParameter();
                    parameter.ParameterName = given.ParameterName;
                    parameter.Value = given.Value ?? DBNull.Value;
                    parameter.Direction = given.Direction;
                    if (given.Value != null && given.Value != DBNull.Value && !(given.Value is DataTable))
                    {
                        parameter.DbType = given.DbType;
                    }
                    command.Parameters.Add(parameter);
                }
            }
        }

        private T Try<T>(Func<T> action, T failed)
        {
            try
            {
                LastException = null;
                return action();
            }
            catch (Exception e)
            {
                LastException = e;
                return failed;
            }
            finally
            {
                if (!KeepOpen && transaction == null)
                {
                    Close();
                }
            }
        }

        private DataTable Fill(DbCommand command)
        {
            var table = new DataTable();
            using (DbDataReader reader = command.ExecuteReader())
            {
                table.Load(reader);
            }
            return table;
        }

        public bool ExecuteSql(string sql, object parameters = null)
        {
            return Try(() => { Run(sql, parameters, CommandType.Text, cmd => cmd.ExecuteNonQuery()); return true; }, false);
        }

        /// <summary>The rows affected; 0 on failure.</summary>
        public int ExecuteSql(string sql, List<DbParameter> parameters)
        {
            return Try(() => Run(sql, parameters, CommandType.Text, cmd => cmd.ExecuteNonQuery()), 0);
        }

        /// <summary>The field defaults (sysUFields rows) of a table.</summary>
        public DataTable GetTableDefaults(string tableName)
        {
            return DataTable("select * from sysUFields where SfTable = @Table", new BaseCollection { { "@Table", tableName } });
        }

        /// <summary>The first column of the first row; given a column's name instead of parameters, that column of the first row.</summary>
        public object GetValue(string sql, object parameters = null)
        {
            if (parameters is string column)
            {
                DataTable table = DataTable(sql);
                return table?.Rows.Count > 0 ? table.Rows[0][column] : null;
            }
            return Try(() => Run(sql, parameters, CommandType.Text, cmd => cmd.ExecuteScalar()), null);
        }

        public DataTable DataTable(string sql, object parameters = null)
        {
            return Try(() => Run(sql, parameters, CommandType.Text, Fill), null);
        }

        /// <summary>A name quoted: "[name]".</summary>
        public string QuoteName(string name) => OpenQuote + name + CloseQuote;

        /// <summary>A table's name, quoted and under its schema when it has one: "[schema].[table]". Every connection's names are quoted alike.</summary>
        public string QuoteName(string tableName, string schema, string connStringId) => (Util.IsBlank(schema) ? "" : QuoteName(schema) + ".") + QuoteName(tableName);

        /// <summary>A table's column, quoted: "[schema].[table].[field]".</summary>
        public string QuoteName(string tableName, string fieldName, string schema, string connStringId) => QuoteName(tableName, schema, connStringId) + "." + QuoteName(fieldName);

        /// <summary>
        /// Makes the sentence's linked servers (other servers that a SQL Server reaches by name) those of this connection's server.
        /// The stand-in database has no linked servers: the sentence stays as it is.
        /// </summary>
        public void ProcessLinkedServers(ref string sql)
        {
        }

        /// <summary>A page of the rows (pages counted from 1; 0 also reads the first) of rows rows each.</summary>
        public DataTable DataTable(string sql, int page, int rows, List<DbParameter> parameters)
        {
            DataTable table = DataTable(sql, parameters);
            if (table != null)
            {
                KeepRows(table, (Math.Max(page, 1) - 1) * rows, rows);
            }
            return table;
        }

        /// <summary>Keeps count rows of the table, from the first given; the others are taken out.</summary>
        private static void KeepRows(DataTable table, int first, int count)
        {
            for (int i = table.Rows.Count - 1; i >= 0; i--)
            {
                if (i < first || i >= first + count)
                {
                    table.Rows.RemoveAt(i);
                }
            }
            table.AcceptChanges();
        }

        /// <summary>A parameter of the connection's provider.</summary>
        public DbParameter GetDbParameter(string name, DbType type, int size)
        {
            DbParameter parameter = Config.GetFactory(Connection.ProviderName).CreateParameter();
            parameter.ParameterName = name;
            parameter.DbType = type;
            parameter.Size = size;
            return parameter;
        }

        /// <summary>Makes the table with its key columns (an identity key numbered by the database) as its primary key.</summary>
        public bool CreateTable(string tableName, string schema, FieldSettingsCollection keys)
        {
            var columns = new List<string>();
            foreach (FieldSettings key in keys.Values)
            {
                columns.Add(QuoteName(key.FieldName) + " " + key.SqlType() + (key.IsIdentity ? " identity(1,1)" : "") + " not null");
            }
            return ExecuteSql("create table " + QuoteName(tableName, schema, null) + " (" + string.Join(", ", columns)
                + ", primary key (" + string.Join(", ", keys.Values.Select(key => QuoteName(key.FieldName))) + "))");
        }

        /// <summary>Adds the column to its table.</summary>
        public bool AddColumnToTable(FieldSettings field)
        {
            string table = (Util.IsBlank(field.Schema) ? "" : field.Schema + ".") + field.TableName;
            return ExecuteSql("alter table " + table + " add " + field.FieldName + " " + field.SqlType() + (field.AllowNull ? " null" : " not null"));
        }

        /// <summary>Runs the sentence to test it: true, with its result's columns (no rows) in schema; false, with LastException.</summary>
        public bool TestSql(string sql, ref DataTable schema)
        {
            DataTable result = DataTable(sql);
            if (result == null)
            {
                return false;
            }
            schema = result.Clone();
            return true;
        }

        /// <summary>A table for each result set of the batch: Table, Table1, ... as a data adapter names them.</summary>
        public DataSet DataSet(string sql, object parameters = null)
        {
            var set = new DataSet();
            return Try(() => Run(sql, parameters, CommandType.Text, cmd => FillSet(cmd, set, "Table")), null);
        }

        /// <summary>The tables of the batch, each holding the page (from 0) of pageSize of its rows.</summary>
        public DataSet DataSet(string sql, int page, int pageSize)
        {
            DataSet set = DataSet(sql);
            if (set == null)
            {
                return null;
            }
            foreach (DataTable table in set.Tables)
            {
                KeepRows(table, page * pageSize, pageSize);
            }
            return set;
        }

        /// <summary>The number of rows the query gives; -1 on failure.</summary>
        public int RecordCount(string sql)
        {
            object count = GetValue("select count(*) from (" + sql + ") counted");
            return count == null ? -1 : Convert.ToInt32(count);
        }

        /// <summary>The marks a name is quoted with in the database's SQL.</summary>
        public string OpenQuote => "[";
        public string CloseQuote => "]";

        public bool ExecuteStored(string procedureName, object parameters = null)
        {
            return Try(() => { Run(procedureName, parameters, CommandType.StoredProcedure, cmd => cmd.ExecuteNonQuery()); return true; }, false);
        }

        /// <summary>The rows of a stored procedure, or of a statement given in its place.</summary>
        public bool ExecuteStoredResult(string procedureName, object parameters, ref DataTable result)
        {
            CommandType type = procedureName.Trim().Contains(" ") ? CommandType.Text : CommandType.StoredProcedure;
            DataTable table = Try(() => Run(procedureName, parameters, type, Fill), null);
            if (table == null)
            {
                return false;
            }
            result = table;
            return true;
        }

        /// <summary>As ExecuteStoredResult; on failure, found is false when the procedure does not exist.</summary>
        public bool ExecuteStoredResult(string procedureName, object parameters, ref DataTable result, ref bool found)
        {
            bool done = ExecuteStoredResult(procedureName, parameters, ref result);
            string state = LastException?.GetType().GetProperty("SqlState")?.GetValue(LastException) as string;
            found = done || state != "42883" && state != "42P01";
            return done;
        }

        /// <summary>
        /// Whether the SQL defines a stored procedure (CREATE [OR ALTER|OR REPLACE] PROCEDURE|FUNCTION name, its parameters
        /// as @names or in parentheses): its name and the number of its parameters; else false, with the reason in error.
        /// </summary>
        public bool IsStored(string sql, ref string error, ref string procedureName, ref int paramCount)
        {
            var header = System.Text.RegularExpressions.Regex.Match(sql ?? "", @"^\s*CREATE\s+(?:OR\s+(?:ALTER|REPLACE)\s+)?(?:PROCEDURE|PROC|FUNCTION)\s+(?:\[?\w+\]?\.)?\[?(\w+)\]?\s*(\([^)]*\)|(?:(?!\bAS\b)[\s\S])*)",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            if (!header.Success)
            {
                error = "The text does not create a stored procedure.";
                return false;
            }
            procedureName = header.Groups[1].Value;
            string parameters = header.Groups[2].Value.Trim().TrimStart('(').TrimEnd(')');
            paramCount = parameters.Contains("@") ? System.Text.RegularExpressions.Regex.Matches(parameters, @"@\w+").Count : parameters.Trim().Length == 0 ? 0 : parameters.Split(',').Length;
            return true;
        }

        /// <summary>Fills a table of the result for each result set, named in order by the comma-separated names.</summary>
        public bool ExecuteStoredResult(string procedureName, object parameters, ref DataSet result, string tableName = "Table")
        {
            DataSet set = result;
            return Try(() => Run(procedureName, parameters, CommandType.StoredProcedure, cmd => FillSet(cmd, set, tableName)), null) != null;
        }

        /// <summary>
        /// Loads each result set of the command into a table of the set; past the given names, a result set is named
        /// after the first name and its number, as a data adapter names them.
        /// </summary>
        private DataSet FillSet(DbCommand command, DataSet set, string tableNames)
        {
            string[] names = tableNames.Split(',');
            using (DbDataReader reader = command.ExecuteReader())
            {
                for (int i = 0; !reader.IsClosed; i++)
                {
                    var table = new DataTable(i < names.Length ? names[i].Trim() : names[0].Trim() + i);
                    table.Load(reader);
                    set.Tables.Add(table);
                }
            }
            return set;
        }

        /// <summary>Procedure parameters are passed by name on each call, never derived and kept, so there is no cache to clear.</summary>
        public void ClearParamsCache(string connString)
        {
        }

        /// <summary>Whether the connection opens.</summary>
        public bool canConnect => Try(() => Open() != null, false);

        public void BeginTrans()
        {
            transaction = Open().BeginTransaction();
        }

        public void CommitTrans()
        {
            transaction?.Commit();
            transaction = null;
        }

        public void RollbackTrans()
        {
            transaction?.Rollback();
            transaction = null;
        }

        public void Close()
        {
            if (connection != null)
            {
                transaction?.Rollback();
                transaction = null;
                connection.Dispose();
                connection = null;
            }
        }
    }
}
