using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;
using static OBRIVIA.Objects.Settings.ObjectSettings;

namespace OBRIVIA.Objects
{
    /// <summary>
    /// One row of a configured object: the row that matches the given filter, or a new one. Its columns
    /// are read and set by name; Insert, Update and Delete build parameterised SQL on the object's table.
    /// </summary>
    public partial class EntityObject : IEntity
    {
        private DataSet data;

        public ObjectSettings Configuration { get; }
        public ConfToken ConfToken { get; }
        public DataManager DataManager { get; set; }
        public string Where { get; private set; }
        public bool UseTransactions { get; set; } = true;
        public Exception LastException { get; set; }

        public string ObjectName => Configuration.ObjectName;
        public string Name => ObjectName;
        /// <summary>The row's title: the object's description with the row's {Column} values, or the object's name.</summary>
        public string Description => ParseString(Configuration.Description ?? ObjectName, false);
        public string TableName => Configuration.TableName;
        /// <summary>The name of the connection the object's table is on.</summary>
        public string ConnectionKey => Configuration.ConnStringId;
        public bool IsNew => Row.RowState == DataRowState.Added;
        public bool IsCollection => false;
        public bool CanInsert => Configuration.CanInsert;
        public bool CanUpdate => Configuration.CanUpdate;
        public bool CanDelete => Configuration.CanDelete;
        public bool CanView => Configuration.CanView;
        /// <summary>The collection object whose rows this object stands for, or the object itself.</summary>
        public string ParentName => Configuration.ParentName;
        /// <summary>Whether the user may list the object's rows: the right to view them.</summary>
        public bool CanViewCollection => CanView;
        /// <summary>What the processes of the last insert, update or delete handed back.</summary>
        public ProcessManager.ProcessHelper LastReturnvalues { get; } = new ProcessManager.ProcessHelper();
        /// <summary>The row's key values by key field.</summary>
        public BaseCollection KeyCollection
        {
            get
            {
                var keys = new BaseCollection();
                foreach (string key in Configuration.KeyFields)
                {
                    keys.Add(key, Row[key]);
                }
                return keys;
            }
        }

        private DataRow Row => data.Tables[0].Rows[0];

        /// <summary>A new row of the object.</summary>
        public EntityObject(string objectName, ConfToken confToken, DataManager dataManager = null)
            : this(objectName, null, confToken, dataManager) { }

        /// <summary>
        /// The row that matches where (a SQL filter on the object's table, or a bare value of its first key
        /// field, e.g. "APP_WEB_API_ENABLED"), or a new row if none does, holding that key value.
        /// </summary>
        public EntityObject(string objectName, string where, ConfToken confToken, DataManager dataManager = null)
        {
            ConfToken = confToken;
            Configuration = confToken.ObjectsConfiguration[objectName];
            DataManager = dataManager ?? confToken.GetDataManager(Configuration.ConnStringId);
            where = Utilities.SQL.SQLUtilities.WithoutKeyword(where);
            string keyValue = !Util.IsBlank(where) && where.IndexOfAny(new[] { '=', '<', '>', ' ', '(' }) < 0 ? where : null;
            Where = keyValue == null ? where : Configuration.UniqueIdentifier + " = " + Literal(keyValue);
            data = new DataSet();
            data.Tables.Add(Select(this, Util.IsBlank(Where) ? "1 = 0" : Where));
            if (data.Tables[0].Rows.Count == 0)
            {
                data.Tables[0].Rows.Add(data.Tables[0].NewRow());
                if (keyValue != null)
                {
                    Row[Configuration.UniqueIdentifier] = keyValue;
                }
            }
        }

        internal EntityObject(EntityCollection collection, DataRow row)
        {
            ConfToken = collection.ConfToken;
            Configuration = collection.Configuration;
            DataManager = collection.DataManager;
            data = new DataSet();
            data.Tables.Add(row.Table.Clone());
            data.Tables[0].ImportRow(row);
            Where = KeyWhereString;
        }

        /// <summary>The rows of the object's table that match where, every column free to be set.</summary>
        internal static DataTable Select(IEntity entity, string where, string orderBy = null, string source = null)
        {
            var settings = entity.ConfToken.ObjectsConfiguration[entity.ObjectName];
            if (!Util.IsBlank(where) && Regex.IsMatch(where, @"^\s*select\s", RegexOptions.IgnoreCase))
            {
                // A whole query of the object's rows.
                return entity.DataManager.DataTable(where) ?? throw entity.DataManager.LastException;
            }
            // A filter may start with WHERE or name the table first ("Table WHERE ...") and a column by its object ("Object@[Column]").
            where = Util.IsBlank(where) ? where : Regex.Replace(Regex.Replace(where, @"^\s*(" + Regex.Escape(settings.TableName) + @"\s+)?where\s+", "", RegexOptions.IgnoreCase), @"\b\w+@\[(\w+)\]", "$1");
            DataTable table = entity.DataManager.DataTable("select * from " + (source ?? settings.TableName) + (Util.IsBlank(where) ? "" : " where " + where) + (Util.IsBlank(orderBy) ? "" : " order by " + orderBy))
                ?? throw entity.DataManager.LastException;
            table.PrimaryKey = null;
            table.Constraints.Clear();
            foreach (DataColumn column in table.Columns)
            {
                column.ReadOnly = false;
                column.AllowDBNull = true;
                column.AutoIncrement = false;
                column.MaxLength = -1;
            }
            table.AcceptChanges();
            return table;
        }

        /// <summary>A column's value (DBNull when empty); null is stored as DBNull.</summary>
        public object this[string columnName]
        {
            get => Row[columnName];
            set => Row[columnName] = value ?? DBNull.Value;
        }

        /// <summary>The row as loaded (Original) and as set (Current) in its first table.</summary>
        public DataSet GetData => data;

        /// <summary>Makes this a new row of the object holding source's values; asNew leaves the identity column empty.</summary>
        public void CloneFrom(EntityObject source, bool asNew)
        {
            data = new DataSet();
            data.Tables.Add(source.Row.Table.Clone());
            DataRow row = data.Tables[0].Rows.Add(source.Row.ItemArray);
            if (asNew && Configuration.IdentityField != null)
            {
                row[Configuration.IdentityField] = DBNull.Value;
            }
        }

        /// <summary>
        /// The rows of the object's view (its table when it has no view of that name) that the entity's filter (none for a new row) and addWhere (which may begin with where) select,
        /// ordered by orderBy: page (from 0) of pageSize rows. The callers in the build pass no connection, value or options.
        /// </summary>
        public DataTable GetDataView(string viewName, int page, int pageSize, string addWhere = null, string orderBy = null, string connection = null, object value = null, object options = null, bool cached = false)
        {
            DataTable table = DataManager.DataTable("select * from " + Configuration.ViewSource(viewName) + " where (" + (Util.IsBlank(Where) ? "1 = 1" : Where) + ")" + (Util.IsBlank(addWhere) ? "" : " and (" + Utilities.SQL.SQLUtilities.WithoutKeyword(addWhere) + ")")
                + (Util.IsBlank(orderBy) ? "" : " order by " + orderBy)) ?? throw DataManager.LastException;
            DataTable rows = table.Clone();
            foreach (DataRow row in table.Rows.Cast<DataRow>().Skip(page * pageSize).Take(pageSize))
            {
                rows.ImportRow(row);
            }
            new DataSet().Tables.Add(rows);
            return rows;
        }

        /// <summary>The columns of the object's view of that name (Objects_Views), or of its table when none is named: each as {valueField: column}.</summary>
        public List<BaseCollection> GetViewColumnsNames(string viewName, string valueField)
        {
            string sql = "select * from " + TableName;
            if (!Util.IsBlank(viewName))
            {
                DataManager dm = ConfToken.GetDataManager(ConfToken.ConnStringId);
                sql = dm.GetValue("select SQLSentence from Objects_Views where ObjectName = @ObjectName and ViewName = @ViewName", new BaseCollection { { "@ObjectName", ObjectName }, { "@ViewName", viewName } }) as string
                    ?? throw new LocalizedException("View " + viewName + " of " + ObjectName + " is not configured.");
            }
            DataTable columns = DataManager.DataTable("select * from (" + sql + ") v where 1 = 0") ?? throw DataManager.LastException;
            return columns.Columns.Cast<DataColumn>().Select(column => new BaseCollection { { valueField, column.ColumnName } }).ToList();
        }

        /// <summary>A SQL filter on the row's key, e.g. "sysTestItem.ItemId = 5".</summary>
        public string KeyWhereString => string.Join(" and ", Configuration.KeyFields.Cast<string>().Select(key => TableName + "." + key + " = " + Literal(Row[key])));

        private static string Literal(object value)
        {
            switch (value)
            {
                case DBNull _: return "null";
                case DateTime date: return "'" + date.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "'";
                case string _:
                case bool _:
                case Guid _: return "'" + value.ToString().Replace("'", "''") + "'";
                default: return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>Logs that the user viewed the row (sysObjectViewLog).</summary>
        public void LogView()
        {
            DataManager dm = ConfToken.GetDataManager(ConfToken.ConnStringId);
            if (!dm.ExecuteSql("insert into sysObjectViewLog (UserName, ObjectName, ObjectWhere, ViewDate) values (@UserName, @ObjectName, @ObjectWhere, @ViewDate)",
                new BaseCollection { { "@UserName", ConfToken.UserSecurity.UserName }, { "@ObjectName", ObjectName }, { "@ObjectWhere", KeyWhereString }, { "@ViewDate", DateTime.Now } }))
            {
                throw dm.LastException;
            }
        }

        /// <summary>The text with each {Column} replaced by the row's value, then (by default) the user's variables; \{ escapes a brace.</summary>
        public string ParseString(string text, bool parseDefaultVars = true)
        {
            text = Regex.Replace(text, @"(?<!\\)\{(\w+)\}", m => Row.Table.Columns.Contains(m.Groups[1].Value) ? Convert.ToString(Row[m.Groups[1].Value], CultureInfo.InvariantCulture) : m.Value);
            return parseDefaultVars ? ConfToken.UserSecurity.ParseDefaultVars(text) : text;
        }

        /// <summary>The toolbar's buttons for this row: their texts parsed with its values.</summary>
        public ModuleToolbar GetToolBar(ModuleToolbar toolbar, KeyValuePairs[] defaults = null)
        {
            if (toolbar == null)
            {
                return null;
            }
            var buttons = new ModuleToolbar();
            foreach (ToolbarButton button in toolbar.Values)
            {
                buttons.Add(button.ButtonName, new ToolbarButton { ButtonName = button.ButtonName, TypeId = button.TypeId, Text = ParseString(button.Text), ProcessName = button.ProcessName });
            }
            return buttons;
        }

        /// <summary>
        /// The object's properties, each a copy the caller may change: those configured (sysObjectProperty),
        /// then the table's other columns, without a definition.
        /// </summary>
        public ObjectPropertyCollection Properties()
        {
            var properties = new ObjectPropertyCollection();
            foreach (ObjectProperty configured in Configuration.Properties.Values)
            {
                var property = new ObjectProperty();
                property.CloneFrom(configured);
                properties.Add(property);
            }
            foreach (DataColumn column in Row.Table.Columns)
            {
                if (!properties.Contains(column.ColumnName))
                {
                    properties.Add(new ObjectProperty(column.ColumnName) { ObjectName = ObjectName, DataType = column.DataType.FullName });
                }
            }
            return properties;
        }

        /// <summary>A default value's value: @today and @now give the date, {Column} and the user's variables are replaced.</summary>
        public object ParseDefaultValues(string value)
        {
            switch (value.Trim().ToLowerInvariant())
            {
                case "@today": return DateTime.Today;
                case "@now": return DateTime.Now;
                default: return ParseString(value);
            }
        }

        public string Parsevalue(string value) => Convert.ToString(ParseDefaultValues(value), CultureInfo.InvariantCulture);

        /// <summary>
        /// The row's values by property (only propertyName's when given), each with its text; a new row shows
        /// each property's default value. The callers in the build ask for no formatted texts.
        /// </summary>
        public BasicPropertyCollection BasicProperties(string propertyName, bool formatted)
        {
            var values = new BasicPropertyCollection();
            foreach (ObjectProperty property in Properties().Values)
            {
                if (!Util.IsBlank(propertyName) && !property.Name.Equals(propertyName, StringComparison.OrdinalIgnoreCase))
                {
                    continue;
                }
                object value = Row.Table.Columns.Contains(property.Name) ? Row[property.Name] : DBNull.Value;
                if (IsNew && value == DBNull.Value && !Util.IsBlank(property.DefaultValue))
                {
                    value = ParseDefaultValues(property.DefaultValue);
                }
                values.Add(property.Name, new BasicProperty { Name = property.Name, Value = value, Text = value, Label = property.Label });
            }
            return values;
        }

        /// <summary>The object's templates of that mode ("eo" a form, "view"), by id: their descriptions.</summary>
        public BaseCollection GetBasicTemplateList(string mode)
        {
            var list = new BaseCollection();
            foreach (DataRow row in Templates(mode, null).Rows)
            {
                list.Add((string)row["TemplateId"], Util.ObjectToStr(row["Description"]));
            }
            return list;
        }

        /// <summary>The object's default template of that mode, or the system's.</summary>
        public Template GetTemplateType(string mode, KeyValuePairs[] defaults)
        {
            DataRow row = Templates(mode, null).Select("IsDefault = true").FirstOrDefault();
            return row == null ? GetDefaultTemplate(mode) : ToTemplate(row);
        }

        /// <summary>The system's template of that mode, with the row's values.</summary>
        public Template GetDefaultTemplate(string mode)
        {
            DefaultTemplate template = ConfToken.EnvironmentSettings.DefaultTemplates[mode];
            return new Template
            {
                Id = mode, ObjectName = ObjectName, TemplateType = template.TemplateType, Header = template.Header, Body = template.Body, Footer = template.Footer,
                Description = template.Description, Data = BasicProperties(string.Empty, false)
            };
        }

        /// <summary>The object's template of that id, with the row's values.</summary>
        public Template GetTemplate(string templateId, KeyValuePairs[] defaults)
        {
            DataRow row = Templates(null, templateId).Rows.Cast<DataRow>().FirstOrDefault()
                ?? throw new LocalizedException("Template " + templateId + " of " + ObjectName + " is not configured.");
            return ToTemplate(row);
        }

        private DataTable Templates(string mode, string templateId)
        {
            DataManager dm = ConfToken.GetDataManager(ConfToken.ConnStringId);
            return dm.DataTable("select * from sysObjectTemplate where ObjectName = @ObjectName and (Mode = @Mode or TemplateId = @TemplateId) order by TemplateId",
                new BaseCollection { { "@ObjectName", ObjectName }, { "@Mode", mode ?? "" }, { "@TemplateId", templateId ?? "" } }) ?? throw dm.LastException;
        }

        private Template ToTemplate(DataRow row)
        {
            var template = new Template { Id = (string)row["TemplateId"], ObjectName = ObjectName, Data = BasicProperties(string.Empty, false) };
            ObjectProperty.Fill(template, row);
            return template;
        }

        /// <summary>The rows of each object related to this row (sysObjectRelation), by relation name.</summary>
        public Dictionary<string, EntityCollection> RelatedObjects() => Relations(false);

        public EntityCollection RelatedObjects(string relationName) => RelatedObjects()[relationName];

        /// <summary>The related rows that the row's menu shows.</summary>
        public Dictionary<string, EntityCollection> RelatedMenuVisibleObjects() => Relations(true);

        private Dictionary<string, EntityCollection> Relations(bool menuVisible)
        {
            var relations = new Dictionary<string, EntityCollection>(StringComparer.OrdinalIgnoreCase);
            DataManager dm = ConfToken.GetDataManager(ConfToken.ConnStringId);
            DataTable rows = dm.DataTable("select RelationName, RelatedObject, Description, ParentFields, ChildFields from sysObjectRelation where ObjectName = @ObjectName"
                + (menuVisible ? " and MenuVisible = @MenuVisible" : "") + " order by MenuOrder",
                menuVisible ? new BaseCollection { { "@ObjectName", ObjectName }, { "@MenuVisible", true } } : new BaseCollection { { "@ObjectName", ObjectName } })
                ?? throw dm.LastException;
            foreach (DataRow relation in rows.Rows)
            {
                string[] parentFields = ((string)relation["ParentFields"]).Replace(" ", "").Split(','), childFields = ((string)relation["ChildFields"]).Replace(" ", "").Split(',');
                var defaults = new BaseCollection();
                for (int i = 0; i < childFields.Length; i++)
                {
                    defaults.Add(childFields[i], Row[parentFields[i]] == DBNull.Value ? null : Row[parentFields[i]]);
                }
                relations.Add((string)relation["RelationName"], new EntityCollection((string)relation["RelatedObject"], string.Join(" and ", defaults.Select(d => d.Key + " = " + Literal(d.Value ?? DBNull.Value))), ConfToken)
                {
                    Name = (string)relation["RelationName"],
                    Description = Util.ObjectToStr(relation["Description"]),
                    ParentDefaults = defaults
                });
            }
            return relations;
        }

        /// <summary>The processes that the object's menu offers (only processName's when given).</summary>
        public Dictionary<string, ObjectProcess> ProcessCollection(string processName) => ObjectProcess.Load(ConfToken, ObjectName, processName);

        /// <summary>The reports that the object's menu offers (only reportName's when given).</summary>
        public Dictionary<string, ObjectReport> Reports(string reportName) => ObjectReport.Load(ConfToken, ObjectName, reportName);

        public bool Insert(bool closeConnection = true, string lastProcessName = null, string lastAfterProcessName = null, bool runProcesses = true)
            => Save(runProcesses, Configuration.BeforeInsert, Configuration.AfterInsert, lastProcessName, lastAfterProcessName, () => Statement(Configuration.InsertProcessName, () => InsertProcess(TableName)));

        public bool Update(bool closeConnection = true, string lastProcessName = null, string lastAfterProcessName = null)
            => Save(true, Configuration.BeforeUpdate, Configuration.AfterUpdate, lastProcessName, lastAfterProcessName, () => Statement(Configuration.UpdateProcessName, () => UpdateProcess()));

        public bool Delete(bool closeConnection = true, string lastProcessName = null, string lastAfterProcessName = null)
            => Save(true, Configuration.BeforeDelete, Configuration.AfterDelete, lastProcessName, lastAfterProcessName, () => Statement(Configuration.DeleteProcessName, () => DeleteProcess(TableName)));

        /// <summary>The statement of a save: the process the object names for it (which saves the row itself), else the SQL.</summary>
        private bool Statement(string processName, Func<bool> sql)
        {
            if (Util.IsBlank(processName))
            {
                return sql();
            }
            ProcessManager.ProcessHelper result = new ProcessManager(processName, ConfToken).run(this);
            LastException = result.Success ? null : result.LastException ?? new LocalizedException("Process " + processName + " did not succeed.");
            return result.Success;
        }

        /// <summary>
        /// Runs the object's before processes (a chain), the statement, then its after processes. A process that fails
        /// stops the save (false, LastException). One that hands back JSCode stops it too, with true: LastReturnvalues
        /// holds the code and the process (LastProcessName before the statement, LastAfterProcessName after it), and
        /// the caller saves again from the process after it. Given lastAfterProcessName, the row is saved already.
        /// </summary>
        private bool Save(bool runProcesses, string before, string after, string lastProcessName, string lastAfterProcessName, Func<bool> statement)
        {
            LastReturnvalues.JSCode = null;
            LastReturnvalues.LastProcessName = null;
            LastReturnvalues.LastAfterProcessName = null;
            if (!runProcesses || Util.IsBlank(lastAfterProcessName))
            {
                bool? ran = runProcesses ? RunChain(before, lastProcessName, false) : true;
                if (ran != true)
                {
                    return ran == null;
                }
                if (!statement())
                {
                    return false;
                }
            }
            return !runProcesses || RunChain(after, lastAfterProcessName, true) != false;
        }

        /// <summary>Runs the chain from first (or from the process after lastProcessName): true when all ran, false when one failed, null when one handed back JSCode.</summary>
        private bool? RunChain(string first, string lastProcessName, bool after)
        {
            string name = Util.IsBlank(first) ? null : Util.IsBlank(lastProcessName) ? first : new ProcessManager(first, ConfToken).getNextProcess(lastProcessName);
            while (!Util.IsBlank(name))
            {
                var process = new ProcessManager(name, ConfToken);
                ProcessManager.ProcessHelper result = process.run(this);
                if (!result.Success)
                {
                    LastException = result.LastException ?? new LocalizedException("Process " + name + " did not succeed.");
                    return false;
                }
                LastReturnvalues.WarningMessage = result.WarningMessage ?? LastReturnvalues.WarningMessage;
                LastReturnvalues.SuccessMessage = result.SuccessMessage ?? LastReturnvalues.SuccessMessage;
                if (!Util.IsBlank(result.JSCode))
                {
                    LastReturnvalues.JSCode = result.JSCode;
                    if (after)
                    {
                        LastReturnvalues.LastAfterProcessName = name;
                    }
                    else
                    {
                        LastReturnvalues.LastProcessName = name;
                    }
                    return null;
                }
                name = process.Config.NextProcessName;
            }
            return true;
        }

        /// <summary>Inserts the row's non-empty columns into tableName; an identity key then holds its new value (a new guid for a guid key).</summary>
        public bool InsertProcess(string tableName, eUpdateType updateType = eUpdateType.Standard, string caller = null)
        {
            return Run(CanInsert, "insert", () =>
            {
                var values = new BaseCollection();
                var columns = new List<string>();
                bool guidKey = Configuration.IdentityField != null && Row.Table.Columns[Configuration.IdentityField].DataType == typeof(Guid);
                if (guidKey && Row[Configuration.IdentityField] == DBNull.Value)
                {
                    Row[Configuration.IdentityField] = Guid.NewGuid();
                }
                foreach (DataColumn column in Row.Table.Columns)
                {
                    if (Row[column] != DBNull.Value && (guidKey || !column.ColumnName.Equals(Configuration.IdentityField, StringComparison.OrdinalIgnoreCase)))
                    {
                        columns.Add("[" + column.ColumnName + "]");
                        values.Add("@p" + values.Count, Row[column]);
                    }
                }
                string sql = "insert into " + tableName + " (" + string.Join(", ", columns) + ") values (" + string.Join(", ", values.Keys) + ")";
                var keys = new BaseCollection();
                string filter;
                if (Configuration.IdentityField == null || guidKey)
                {
                    if (!DataManager.ExecuteSql(sql, values))
                    {
                        return false;
                    }
                    filter = KeyFilter(keys);
                }
                else
                {
                    object identity = DataManager.GetValue(sql + "; select scope_identity()", values);
                    if (identity == null)
                    {
                        return false;
                    }
                    Row[Configuration.IdentityField] = identity;
                    filter = " where " + Configuration.IdentityField + " = @k0";
                    keys.Add("@k0", identity);
                }
                ReadBack(tableName, filter, keys);
                return true;
            });
        }

        /// <summary>Reads the inserted row back, with the values that the database's defaults and triggers set.</summary>
        private void ReadBack(string tableName, string filter, BaseCollection keys)
        {
            DataTable inserted = DataManager.DataTable("select * from " + tableName + filter, keys);
            if (inserted?.Rows.Count != 1)
            {
                return;
            }
            foreach (DataColumn column in inserted.Columns)
            {
                if (Row.Table.Columns.Contains(column.ColumnName))
                {
                    Row[column.ColumnName] = inserted.Rows[0][column];
                }
            }
        }

        /// <summary>Updates the columns changed since the row was read; a new row is inserted.</summary>
        public bool UpdateProcess(eUpdateType updateType = eUpdateType.Standard, string caller = null)
        {
            if (IsNew)
            {
                return InsertProcess(TableName, updateType, caller);
            }
            return Run(CanUpdate, "update", () =>
            {
                var values = new BaseCollection();
                var sets = new List<string>();
                foreach (DataColumn column in Row.Table.Columns)
                {
                    if (!Equals(Row[column, DataRowVersion.Original], Row[column]))
                    {
                        sets.Add("[" + column.ColumnName + "] = @p" + values.Count);
                        values.Add("@p" + values.Count, Row[column]);
                    }
                }
                return sets.Count == 0 || DataManager.ExecuteSql("update " + TableName + " set " + string.Join(", ", sets) + KeyFilter(values), values);
            });
        }

        public bool DeleteProcess(string tableName, eUpdateType updateType = eUpdateType.Standard, string caller = null)
        {
            return Run(CanDelete, "delete", () =>
            {
                var values = new BaseCollection();
                return DataManager.ExecuteSql("delete from " + tableName + KeyFilter(values), values);
            });
        }

        private string KeyFilter(BaseCollection values)
        {
            var keys = new List<string>();
            foreach (string key in Configuration.KeyFields)
            {
                keys.Add("[" + key + "] = @k" + keys.Count);
                values.Add("@k" + (keys.Count - 1), Row[key, IsNew ? DataRowVersion.Current : DataRowVersion.Original]);
            }
            return " where " + string.Join(" and ", keys);
        }

        private bool Run(bool allowed, string action, Func<bool> statement)
        {
            LastException = null;
            if (!allowed)
            {
                LastException = new LocalizedException("The user " + ConfToken.UserSecurity.UserName + " may not " + action + " " + ObjectName + ".");
                return false;
            }
            if (!statement())
            {
                LastException = DataManager.LastException;
                return false;
            }
            data.AcceptChanges();
            Where = KeyWhereString;
            return true;
        }
    }
}
