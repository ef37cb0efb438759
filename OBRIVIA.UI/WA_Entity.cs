/*
 * Exposes configured business objects to a web API. It can read pages of collections and data
 * views, read, insert, update or delete single records, run processes and log each API call. Each
 * public data method checks the session flag through the ICurrent service, looks the object up in
 * GlobalVars.ConfToken (a collection gives way to its default child), and checks a WebAPI
 * permission flag before handing off to Entity, EntityCollection or Process. Properties hidden
 * from the API are removed from incoming JSON before writes and from most results before they are
 * returned. Inserts share one DataManager transaction, and nested "_relations_" children receive
 * key values copied from their parent's insert result.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Newtonsoft.Json.Linq;
using OBRIVIA.Localization;
using OBRIVIA.Web;
using OBRIVIA.Processing;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Data;
using System.Linq;
using System.Data.Common;
using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using Newtonsoft.Json;
using OBRIVIA.Exceptions;
using OBRIVIA.Environment;
using System.Text;
using System.Globalization;

namespace OBRIVIA.UI
{
    public partial class WA_Entity
    {
        /// <summary>
        /// Has the same value as the literal 5000 that GetCollection, GetView and InsertWebApiLog
        /// use as their default page size. Those signatures do not refer to this constant, so
        /// changing it leaves their defaults as they are.
        /// </summary>
        public const int defaultPagesize = 5000;

        /// <summary>
        /// Returns one page of a collection as a list of row collections. After resolution, obj is
        /// always the child object, whose permissions and properties apply, and ObjectName is
        /// always the collection name that EntityCollection is built on. A collection name keeps
        /// its name and obj becomes its DefaultChild. A single-object name is replaced by its
        /// ParentName.
        /// </summary>
        public static List<BaseCollection> GetCollection(string ObjectName, string filter = "", int page = 0, int pagesize = 5000, string orderBy = "", bool withDescrips = true, bool IsDefined = false)
        {
            var i = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
            // Convert.ToBoolean turns a null object into false, so a missing session flag is
            // treated like a logged-out session and the call throws before any configuration is
            // read.
            if (Convert.ToBoolean(i.LGetValue(OBRIVIA.Globals.eEnvironmentVars.eSessionIsLogged)) == false)
            {
                throw new InvalidOperationException(DataItem.UNAUTHORIZED_EVENT);
            }

            var obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName];
            if (obj.IsCollection == true)
            {
                obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[obj.DefaultChild];
            }
            else
            {
                // Only ObjectName changes on this branch; obj stays the single object. The
                // permission check and the hidden-column pass below therefore use its settings
                // while the page is read from the parent collection.
                ObjectName = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName].ParentName;
            }
            if (obj.WebAPICanViewCollection == false)
            {
                throw new System.UnauthorizedAccessException("The user doesn't have permission to view collection " + ObjectName);
            }
            // The page is read with descriptions and ordering as requested. The permission check
            // has already passed, so no query runs for users who may not view the collection.
            System.Data.DataTable dt = new EntityCollection(ObjectName, filter, GlobalVars.ConfToken).GetPageData(page, pagesize, withDescrips, orderBy, false, IsDefined);
            // Drops each column whose property is flagged WebApiHidden.
            // DataColumnCollection.Remove(string) throws when the column is absent, so every
            // hidden property must appear among the page columns or the whole call fails.
            foreach (var prop in obj.Properties)
            {
                if (obj.Properties[prop.Key].WebApiHidden)
                {
                    dt.Columns.Remove(prop.Key);
                }
            }

            // Converts the filtered DataTable into the list returned to the client. Hidden columns
            // are already gone, so they cannot appear in any row.
            return SQLUtilities.DataTableToList(dt, GlobalVars.ConfToken, true);
        }

        /// <summary>
        /// Response shape for GetEntitySchema: the table name, the property definitions left after
        /// hidden ones are removed and labels are translated, and the key field list taken
        /// unchanged from the object settings.
        /// </summary>
        public class ObjectSchemaHelper
        {
            public string TableName { get; set; }
            public Objects.Settings.ObjectPropertyCollection Properties { get; set; }

            public System.Collections.ArrayList KeyFields { get; set; }
        }

        /// <summary>
        /// Result shape for single-record operations and inserts. The constructor creates both
        /// dictionaries, so ToWebApiHelper and the insert methods can add entries without null
        /// checks. RelatedObjects maps a relation object name to the results of the nested inserts
        /// made for it.
        /// </summary>
        public class WebApiHelper
        {
            public WebApiHelper()
            {
                Properties = new Dictionary<string, WebApiPropertyHelper>();
                RelatedObjects = new Dictionary<string, List<WebApiHelper>>();
            }
            public Dictionary<string, WebApiPropertyHelper> Properties { get; set; }
            public string ObjectName { get; set; }
            public string ObjectWhere { get; set; }
            public Dictionary<string, List<WebApiHelper>> RelatedObjects { get; set; }
            public string JavaScript { get; set; }
            public string Message { get; set; }
        }
        /// <summary>
        /// Holds one property of a result: the stored Value together with the Text and Label that
        /// ToWebApiHelper copies from the entity helper.
        /// </summary>
        public class WebApiPropertyHelper
        {

            public object Text { get; set; }
            public object Value { get; set; }
            public string Label { get; set; }
        }

        /// <summary>
        /// Returns the table name, visible properties with translated labels, and key fields of an
        /// object. Unlike the data methods, it reads no session flag, so only the WebAPICanView
        /// setting of the resolved object controls access. Hidden keys are collected first and
        /// removed after the loop, because removing entries while enumerating the collection would
        /// break the enumeration.
        /// </summary>
        public static ObjectSchemaHelper GetEntitySchema(string ObjectName)
        {
            try
            {
                Translator trans = new Translator();
                var obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName];
                if (obj.IsCollection == true)
                {
                    obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[obj.DefaultChild];
                    // ObjectName is switched to the child's name here so that the permission
                    // message and the wrapped error message name the object that was actually
                    // checked.
                    ObjectName = obj.ObjectName;
                }
                if (obj.WebAPICanView == false)
                {
                    throw new System.UnauthorizedAccessException("The user doesn't have permission to view object " + ObjectName);
                }

                var helper = new ObjectSchemaHelper() { TableName = obj.TableName, Properties = obj.PropertiesWithDefinitionAndKeys, KeyFields = obj.KeyFields };
                List<string> toDelete = new List<string>();
                foreach (var prop in helper.Properties)
                {
                    if (prop.Value.WebApiHidden)
                    {
                        toDelete.Add(prop.Key);
                    }
                    else
                    {
                        // Labels are translated in the eUI_Fields area only for properties that
                        // stay in the result. Hidden ones are skipped because they are removed
                        // anyway.
                        prop.Value.Label = trans.Translate(prop.Value.Label, eTranslation_Areas.eUI_Fields);
                    }
                }

                foreach (var prop in toDelete)
                {
                    helper.Properties.Remove(prop);
                }

                return helper;
            }
            catch (Exception e)
            {
                // The comparison is on the exact type name, so a permission failure is rethrown as
                // a new UnauthorizedAccessException with the same message and callers can still
                // tell it apart. Any other exception, including subclasses of that type, is
                // wrapped with the object name and kept as the inner exception.
                if (e.GetType().ToString() == "System.UnauthorizedAccessException")
                {
                    throw new System.UnauthorizedAccessException(e.Message);
                }
                else
                {
                    throw new Exception("The following exception occurred when reading schema for the object " + ObjectName + ": " + e.Message, e);
                }

            }
        }

        /// <summary>
        /// Returns the field list of one data view. The object is resolved as in GetCollection. The
        /// permission comes from the view's own WebApiCanView flag rather than the object's, and
        /// like GetEntitySchema it does not read the session flag.
        /// </summary>
        public static System.Collections.Generic.List<SQLUtilities.FieldData> GetViewSchema(string ObjectName, string ViewName)
        {
            try
            {
                var obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName];
                if (obj.IsCollection == true)
                {
                    obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[obj.DefaultChild];
                }
                else
                {
                    ObjectName = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName].ParentName;
                }
                if (obj.DataViews[ViewName].WebApiCanView == false)
                {
                    throw new System.UnauthorizedAccessException("The user doesn't have permission to view dataview " + ViewName);
                }

                // The schema is read from an EntityCollection built on the collection name,
                // matching the object that GetView reads rows from.
                return new EntityCollection(ObjectName, GlobalVars.ConfToken).GetDataViewSchema(ViewName);
            }
            catch (Exception e)
            {
                if (e.GetType().ToString() == "System.UnauthorizedAccessException")
                {
                    throw new System.UnauthorizedAccessException(e.Message);
                }
                else
                {
                    // The wrapped message names the view rather than the object, because the view
                    // is the item whose schema failed to load.
                    throw new Exception("The following exception occurred when reading schema for the object " + ViewName + ": " + e.Message, e);
                }

            }
        }

        /// <summary>
        /// Returns one page of a data view's rows after the session and view permission checks.
        /// Unlike GetCollection, it removes no hidden columns, so the view definition decides which
        /// columns reach the client.
        /// </summary>
        public static List<BaseCollection> GetView(string ObjectName, string ViewName, string filter = "", int page = 0, int pagesize = 5000, string orderBy = "")
        {
            var i = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
            if (Convert.ToBoolean(i.LGetValue(OBRIVIA.Globals.eEnvironmentVars.eSessionIsLogged)) == false)
            {
                throw new InvalidOperationException(DataItem.UNAUTHORIZED_EVENT);
            }

            var obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName];
            if (obj.IsCollection == true)
            {
                obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[obj.DefaultChild];
            }
            else
            {
                ObjectName = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName].ParentName;
            }
            if (obj.DataViews[ViewName].WebApiCanView == false)
            {
                throw new System.UnauthorizedAccessException("The user doesn't have permission to view dataview " + ViewName);
            }

            // The two trailing nulls are passed unchanged to GetDataView. Paging, filter and order
            // come straight from the request arguments.
            return SQLUtilities.DataTableToList(new EntityCollection(ObjectName, GlobalVars.ConfToken).GetDataView(ViewName, page, pagesize, filter, orderBy, null, null), GlobalVars.ConfToken, true);
        }

        /// <summary>
        /// Reads one record, chosen by Id or by a filter through ObjectWhereClause, and returns it
        /// without hidden properties. A collection name is replaced by its default child's name, so
        /// the read and the where clause both target the child object.
        /// </summary>
        public static WebApiHelper GetEntity(string ObjectName, string Id = "", string filter = "")
        {
            var i = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
            if (Convert.ToBoolean(i.LGetValue(OBRIVIA.Globals.eEnvironmentVars.eSessionIsLogged)) == false)
            {
                throw new InvalidOperationException(DataItem.UNAUTHORIZED_EVENT);
            }

            var obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName];
            if (obj.IsCollection == true)
            {
                obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[obj.DefaultChild];
                ObjectName = obj.ObjectName;
            }
            if (obj.WebAPICanView == false)
            {
                throw new System.UnauthorizedAccessException("The user doesn't have permission to view object " + ObjectName);
            }
            // The where clause is built with the resolved name, so GetObjectWhere looks up the
            // child's key field when only an Id is supplied.
            var getResult = ToWebApiHelper(Entity.ReadEntity(ObjectName, ObjectWhereClause(ObjectName, Id, filter)));

            foreach (var prop in obj.Properties)
            {
                if (obj.Properties[prop.Key].WebApiHidden)
                {
                    // Result keys come from the entity helper and may differ in case from the
                    // configuration keys, so the removal matches names ignoring case.
                    RemoveWebApiProperty(getResult.Properties, prop.Key);
                }
            }

            return getResult;
        }

        /// <summary>
        /// Inserts every object in the array inside one transaction. Each record takes the full
        /// path: relation extraction, dependency processing, required-field checks, the insert and
        /// its nested relations. If any record fails, all earlier records in the batch are rolled
        /// back. It returns one result per input element, in input order.
        /// </summary>
        public static List<WebApiHelper> InsertEntityCollection(string ObjectName, JArray DataArray)
        {
            var i = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
            if (Convert.ToBoolean(i.LGetValue(OBRIVIA.Globals.eEnvironmentVars.eSessionIsLogged)) == false)
            {
                throw new InvalidOperationException(DataItem.UNAUTHORIZED_EVENT);
            }

            var obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName];
            if (obj.IsCollection == true)
            {
                obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[obj.DefaultChild];
                ObjectName = obj.ObjectName;
            }
            if (obj.WebAPICanInsert == false)
            {
                throw new System.UnauthorizedAccessException("The user doesn't have permission to view object " + ObjectName);
            }

            ObjectPropertyCollection hiddenProperties = obj.PropertiesHiddenFromApi;
            // Each element is cast to JObject, so an array holding a non-object throws
            // InvalidCastException here, before any connection is opened. Hidden properties are
            // removed case-insensitively from the caller's objects.
            foreach (JObject data in DataArray)
            {
                foreach (string key in hiddenProperties.Keys)
                {
                    RemoveProperty(data, key);
                }
            }

            // One DataManager is opened on the object's connection string, and InsertRelation
            // requires every related object to use the same connection id so that it can join this
            // transaction.
            DataManager man = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[obj.ConnStringId]);

            try
            {
                man.BeginTrans();
                List<WebApiHelper> response = new List<WebApiHelper>();
                foreach (JToken token in DataArray)
                {
                    JObject data = (JObject)token;
                    // The "_relations_" node is detached first. ArgumentsToPairs would otherwise
                    // pass it to the parent insert as an ordinary field.
                    var relations = DataManipulate(ref data);

                    // Dependency processing may add computed values to data and can throw
                    // MissingFieldException. The required-field check runs after it so that values
                    // filled in by dependencies count as sent.
                    ProcessDependencies(ObjectName, obj, data);
                    ValidateRequiredFields(obj, data);

                    var getResult = ToWebApiHelper(Entity.InsertEntity(ObjectName, ArgumentsToPairs(data), null, null, man));
                    if (relations != null)
                    {
                        foreach (var item in relations)
                        {
                            List<WebApiHelper> relateds = new List<WebApiHelper>();
                            foreach (var rel in item.Value)
                            {
                                JObject relData = (JObject)rel;
                                // Defaults holds pipe-separated "parent=child" pairs. For example,
                                // "id=order_id|company=company_id" copies the new parent's id
                                // result into each child's order_id and its company into
                                // company_id, replacing any value the client sent for those child
                                // keys.
                                foreach (string combination in obj.RelatedObjects[item.Key].Defaults.Split('|'))
                                {
                                    relData[combination.Split('=')[1].Trim()] = JToken.FromObject(getResult.Properties[combination.Split('=')[0].Trim()].Value);
                                }
                                var result = InsertRelation(obj, item.Key, relData, man);
                                relateds.Add(result);
                            }
                            getResult.RelatedObjects.Add(item.Key, relateds);
                        }
                    }
                    response.Add(getResult);
                }

                // The commit happens only after every record and every nested relation has been
                // inserted, so the batch is stored completely or not at all.
                if (man != null && man.InTrans)
                {
                    man.CommitTrans();
                }
                // Hidden properties are removed from the top-level results after the commit.
                // Nested relation results have already had their own hidden properties removed
                // inside InsertRelation.
                foreach (string key in hiddenProperties.Keys)
                {
                    foreach (var resp in response)
                    {
                        RemoveWebApiProperty(resp.Properties, key);
                    }
                }
                return response;
            }
            catch (Exception e)
            {
                // On any failure the open transaction is rolled back before the exception is
                // passed up. The finally block then closes the connection on both the success and
                // the failure path.
                if (man != null && man.InTrans)
                {
                    man.RollbackTrans();
                }
                throw e;
            }
            finally
            {
                if (man != null)
                {
                    man.Close();
                }
            }
        }

        /// <summary>
        /// Inserts the whole array with one set-based statement, INSERT ... SELECT FROM OPENJSON
        /// over a single JSON parameter, instead of one insert per record. Dependency processing,
        /// nested relations and per-record results are not part of this path. BeforeInsert and
        /// AfterInsert chains run once for the batch, and the response only reports the number of
        /// inserted rows.
        /// </summary>
        public static List<WebApiHelper> InsertEntityCollectionBulk(string ObjectName, JArray DataArray)
        {
            var i = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
            if (Convert.ToBoolean(i.LGetValue(OBRIVIA.Globals.eEnvironmentVars.eSessionIsLogged)) == false)
            {
                throw new InvalidOperationException(DataItem.UNAUTHORIZED_EVENT);
            }

            var obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName];
            if (obj.IsCollection == true)
            {
                obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[obj.DefaultChild];
                ObjectName = obj.ObjectName;
            }
            if (obj.WebAPICanInsert == false)
            {
                throw new System.UnauthorizedAccessException("The user doesn't have permission to view object " + ObjectName);
            }

            ObjectPropertyCollection hiddenProperties = obj.PropertiesHiddenFromApi;
            // Hidden properties are removed before the array is serialized, so OPENJSON sees them
            // as missing and the ISNULL defaults below apply to them.
            foreach (JObject data in DataArray)
            {
                foreach (string key in hiddenProperties.Keys)
                {
                    RemoveProperty(data, key);
                }
            }

            DataManager man = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[obj.ConnStringId]);
            // The start time is taken before the transaction opens and is later written to the
            // audit row as @mdm_login_time.
            DateTime dtStart = DateTime.Now;
            try
            {
                man.BeginTrans();

                EntityObject entityManager = new EntityObject(ObjectName, GlobalVars.ConfToken, man);
                // This second check goes through EntityObject.CanInsert, on top of the
                // WebAPICanInsert flag already tested, and it runs inside the transaction so a
                // refusal rolls back cleanly.
                if (entityManager.CanInsert == false)
                {
                    throw new System.UnauthorizedAccessException("The user doesn't have permission to insert " + ObjectName);
                }

                // Required fields are checked for every record before any SQL runs, so one
                // incomplete record rejects the whole batch without touching the table.
                foreach (JObject data in DataArray)
                {
                    ValidateRequiredFields(obj, data);
                }

                if (Util.IsBlank(obj.BeforeInsert) == false)
                {
                    EntityObject entityManEvents = new EntityObject(ObjectName, GlobalVars.ConfToken, man);
                    // The BeforeInsert chain gets a fresh EntityObject bound to the same
                    // DataManager, so anything the chain writes shares the transaction. A failed
                    // chain throws its own exception, or a generic one when it reports none.
                    ProcessManager.ProcessHelper processRes = new ProcessManager(obj.BeforeInsert, GlobalVars.ConfToken).runProcessChain(entityManEvents);
                    if (processRes.Success == false)
                    {
                        if (processRes.LastException != null)
                        {
                            throw processRes.LastException;
                        }
                        else
                        {
                            throw new InvalidOperationException("An unknown error occurred while processing before insert events");
                        }
                    }
                }

                //Objetos no auditables
                bool bNotAuditable = Config.AppSettings.Contains("insertJsonNoAuditables") && (Config.AppSettings["insertJsonNoAuditables"].Value.ToString().ToLower() == "true");


                // When the insertJsonNoAuditables setting is "true", created_by, created_time and
                // modified_by are treated like any other column taken from the JSON. Otherwise the
                // audit columns are filled from the session user and the current time.
                var Tabla = obj.TableName;
                var Esquema = obj.Schema;
                var nombreUsuario = GlobalVars.ConfToken.UserSecurity.UserName;
                // The timestamp is formatted once with Config.MagicDataFormat and written as a
                // string literal, so every row in the batch gets the same created_time.
                var hoy = DateTime.Now.ToString(Config.MagicDataFormat);
                var columnasInsert = new System.Text.StringBuilder();
                var valoresInsert = new System.Text.StringBuilder();
                var columnasSelect = new System.Text.StringBuilder();
                // Builds three lists in step: the target column list, the matching SELECT
                // expressions, and the OPENJSON WITH schema. Only fields stored in the main table
                // are used. rowguid, identity and calculated fields are skipped so that the
                // database fills them itself.
                foreach (FieldSettings field in obj.Fields.Values)
                {

                    if (field.TableName == Tabla)
                    {
                        var FieldName = field.FieldName.ToLower();
                        // The name is lowercased so that the audit column comparisons below match
                        // whatever case the configuration uses.
                        if (FieldName != "rowguid" && !field.Identity && !field.Calculated)
                        {
                            if (!bNotAuditable)
                            {
                                if (FieldName == "modified_by")
                                {
                                    // modified_by is left out of the insert entirely when auditing
                                    // applies; the database decides its value.
                                    continue;
                                }
                                else if (FieldName == "created_by")
                                {
                                    // A comma goes before every entry except the first, which
                                    // keeps each builder a valid comma-separated list.
                                    if (columnasInsert.Length > 0)
                                    {
                                        columnasInsert.Append(",");
                                    }
                                    columnasInsert.Append(man.QuoteName(field.FieldName));
                                    if (valoresInsert.Length > 0)
                                    {
                                        valoresInsert.Append(",");
                                    }
                                    // The user name becomes a quoted literal with single quotes
                                    // doubled, so a name such as ab'c is written as 'ab''c'.
                                    valoresInsert.Append("'" + nombreUsuario.Replace("'","''") + "'");
                                    continue;
                                }
                                else if (FieldName == "created_time")
                                {
                                    if (columnasInsert.Length > 0)
                                    {
                                        columnasInsert.Append(",");
                                    }
                                    columnasInsert.Append(man.QuoteName(field.FieldName));
                                    if (valoresInsert.Length > 0)
                                    {
                                        valoresInsert.Append(",");
                                    }
                                    valoresInsert.Append("'" + hoy + "'");
                                    continue;
                                }
                            }
                            // A null prefix means the field has no JSON column type, and the field
                            // is then left out of all three lists. The closing quote appended
                            // after the field name pairs with an opening quote at the end of
                            // prefix, forming the JSON path of the WITH column definition.
                            var prefix = GetJsonColumnType(field);
                            if(prefix != null)
                            {
                                bool fieldHasDefaultValue = !Util.IsBlank(field.DefaultValue);
                                bool propHasDefaultValue = obj.Properties.Contains(field.FieldName) && obj.Properties[field.FieldName].PersistDefaultValue && !Util.IsBlank(obj.Properties[field.FieldName].DefaultValue);

                                // The WA_ alias keeps the OPENJSON output column names apart from
                                // the target column names, so the SELECT expressions always refer
                                // to the JSON side.
                                var fieldVar = "WA_" + field.FieldName;
                                if(columnasSelect.Length > 0)
                                {
                                    columnasSelect.Append(",");
                                }
                                columnasSelect.Append(man.QuoteName(fieldVar) + " " + prefix + field.FieldName + "'");
                                if (columnasInsert.Length > 0)
                                {
                                    columnasInsert.Append(",");
                                }
                                columnasInsert.Append(man.QuoteName(field.FieldName));
                                if (valoresInsert.Length > 0)
                                {
                                    valoresInsert.Append(",");
                                }  
                                // The value expression follows a fixed order. A persisted property
                                // default is used first, after ParseDefaultVars and quoting. The
                                // field default as returned by FormatDefaultValue comes next, then
                                // 0 for an SByte key, and otherwise the plain JSON value. ISNULL
                                // applies a default only when the JSON value is missing or null.
                                if(propHasDefaultValue)
                                {
                                    string defValue = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(obj.Properties[field.FieldName].DefaultValue);
                                    valoresInsert.Append("ISNULL(" + man.QuoteName(fieldVar) + ",'" + defValue.Replace("'", "''") + "')");
                                }
                                else if (fieldHasDefaultValue)
                                {
                                    var defValue = FormatDefaultValue(field);
                                    valoresInsert.Append("ISNULL(" + man.QuoteName(fieldVar) + "," + defValue + ")");
                                }
                                else if(field.Key && field.DataTypeSQL == DbType.SByte)
                                {
                                    valoresInsert.Append("ISNULL("+ man.QuoteName(fieldVar) + ",0)");
                                }
                                else
                                {
                                    valoresInsert.Append(man.QuoteName(fieldVar));
                                }
                            }                            
                        }
                    }
                }

                var fullTable = man.QuoteName(Tabla, Esquema, "");
                // The statement takes its shape from the builders. With two columns it reads
                // INSERT INTO table(a,b) SELECT [WA_a],ISNULL([WA_b],0) FROM OPENJSON(@jsonParam)
                // WITH(...), so every array element becomes one row.
                var queryInsert = string.Format("INSERT INTO {0}({1}) SELECT {2} FROM OPENJSON(@jsonParam) WITH({3})", fullTable, columnasInsert.ToString(), valoresInsert.ToString(), columnasSelect.ToString());

                // The whole array is serialized without formatting and bound as one string
                // parameter of size -1 instead of being spliced into the SQL text.
                var strJSON = ((JToken)DataArray).ToString(Formatting.None);
                var jsonParam = man._connector.GetDbParameter("@jsonParam", DbType.String, -1);
                jsonParam.Value = strJSON;

                // ExecuteSql reports failures through man.LastException rather than by throwing,
                // so the check that follows turns such a failure into an exception and the catch
                // block rolls back.
                int recInsert = man.ExecuteSql(queryInsert, new List<DbParameter>() { jsonParam });
                if(man.LastException != null)
                {
                    throw man.LastException;
                }

                // AfterInsert runs after the rows exist but before the commit, so a failing chain
                // rolls back the bulk insert as well.
                if (Util.IsBlank(obj.AfterInsert) == false)
                {
                    EntityObject entityManEvents = new EntityObject(ObjectName, GlobalVars.ConfToken, man);
                    ProcessManager.ProcessHelper processRes = new ProcessManager(obj.AfterInsert, GlobalVars.ConfToken).runProcessChain(entityManEvents);
                    if (processRes.Success == false)
                    {
                        if (processRes.LastException != null)
                        {
                            throw processRes.LastException;
                        }
                        else
                        {
                            throw new InvalidOperationException("An unknown error occurred while processing after insert events");
                        }
                    }
                }

                // Objects whose Auditable is not -1 get one audit row for the whole batch. It goes
                // through sp_audit_create on its own DataManager and the default connection,
                // outside the bulk transaction. Every exception there is caught and ignored, so
                // auditing cannot stop the insert.
                if(obj.Auditable != -1)
                {
                    //Insertar un registro en audit_entities auditables
                    try
                    {
                        DataManager datMan = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[AppVars.DefaultConnStringId]);
                        try
                        {
                            // The description combines the row count and the object name; 3 rows
                            // into orders gives "Bulk Insert 3 orders". @crm_login_time receives
                            // the time at which the audit row is written.
                            BaseCollection parameters4 = new BaseCollection();
                            ((Dictionary<string, object>)parameters4).Add("@user_id", GlobalVars.ConfToken.UserSecurity.UserId);
                            ((Dictionary<string, object>)parameters4).Add("@object_id", 1);
                            ((Dictionary<string, object>)parameters4).Add("@operation_desc", string.Format("Bulk Insert {0} {1}", recInsert, ObjectName));
                            ((Dictionary<string, object>)parameters4).Add("ObjectName", ObjectName);
                            ((Dictionary<string, object>)parameters4).Add("@operation", "I");
                            ((Dictionary<string, object>)parameters4).Add("@user_name", GlobalVars.ConfToken.UserSecurity.UserName);
                            ((Dictionary<string, object>)parameters4).Add("@old_table", DBNull.Value);
                            ((Dictionary<string, object>)parameters4).Add("ProcessName", DBNull.Value);
                            ((Dictionary<string, object>)parameters4).Add("@mdm_login_time", dtStart);
                            ((Dictionary<string, object>)parameters4).Add("@crm_login_time", DateTime.Now);
                            BaseCollection param = parameters4;
                            datMan.ExecuteStored("sp_audit_create", param);
                        }
                        finally
                        {
                            datMan.Close();
                        }
                    }
                    catch (Exception)
                    {
                    }
                }

                //Acepta las transacciones pendientes
                man.CommitTrans();

                // The response has a single WebApiHelper carrying only the object name and a
                // message such as "3 record(s) Inserted"; its Properties dictionary stays empty.
                List<WebApiHelper> respObj = new List<WebApiHelper>(1);
                var getResult = new WebApiHelper() { ObjectName = ObjectName, Message = string.Format("{0} record(s) Inserted",recInsert) };
                respObj.Add(getResult);

                return respObj;

            }
            catch (Exception e)
            {
                if (man != null && man.InTrans)
                {
                    man.RollbackTrans();
                }
                throw e;
            }
            finally
            {
                if (man != null)
                {
                    man.Close();
                }
            }
        }

        /// <summary>
        /// Inserts one record and its nested relations inside one transaction and returns the
        /// inserted values without hidden properties. Hidden properties are removed from the
        /// caller's JObject before the connection opens, so the object is changed even if the
        /// insert later fails.
        /// </summary>
        public static WebApiHelper InsertEntity(string ObjectName, JObject data)
        {
            var i = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
            if (Convert.ToBoolean(i.LGetValue(OBRIVIA.Globals.eEnvironmentVars.eSessionIsLogged)) == false)
            {
                throw new InvalidOperationException(DataItem.UNAUTHORIZED_EVENT);
            }

            var obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName];
            if (obj.IsCollection == true)
            {
                obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[obj.DefaultChild];
                ObjectName = obj.ObjectName;
            }
            if (obj.WebAPICanInsert == false)
            {
                throw new System.UnauthorizedAccessException("The user doesn't have permission to view object " + ObjectName);
            }

            ObjectPropertyCollection hiddenProperties = obj.PropertiesHiddenFromApi;
            foreach (string key in hiddenProperties.Keys)
            {
                RemoveProperty(data, key);
            }

            DataManager man = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[obj.ConnStringId]);

            try
            {
                man.BeginTrans();
                // Relations are detached inside the try block, so the parent insert never sees the
                // "_relations_" node and any failure from here on rolls back.
                var relations = DataManipulate(ref data);

                ProcessDependencies(ObjectName, obj, data);
                ValidateRequiredFields(obj, data);

                var getResult = ToWebApiHelper(Entity.InsertEntity(ObjectName, ArgumentsToPairs(data), null, null, man));
                if (relations != null)
                {
                    foreach(var item in relations)
                    {
                        List <WebApiHelper> relateds = new List<WebApiHelper>();
                        foreach(var rel in item.Value)
                        {
                            JObject relData = (JObject)rel;
                            // For each relation entry, every child object gets the parent result
                            // values named in the relation's Defaults before it is inserted, so
                            // children always point at the new parent row.
                            foreach(string combination in obj.RelatedObjects[item.Key].Defaults.Split('|'))
                            {
                                relData[combination.Split('=')[1].Trim()] = JToken.FromObject(getResult.Properties[combination.Split('=')[0].Trim()].Value);
                            }
                            var result = InsertRelation(obj, item.Key, relData, man);
                            relateds.Add(result);
                        }
                        getResult.RelatedObjects.Add(item.Key, relateds);
                    }
                }

                // Committing only while InTrans is true avoids a second commit if something below
                // has already ended the transaction.
                if (man != null && man.InTrans)
                {
                    man.CommitTrans();
                }
                foreach (string key in hiddenProperties.Keys)
                {
                    RemoveWebApiProperty(getResult.Properties, key);
                }
                return getResult;
            }
            catch (Exception e)
            {
                if(man != null && man.InTrans)
                {
                    man.RollbackTrans();
                }                    
                throw e;
            }
            finally
            {
                if (man != null)
                {
                    man.Close();
                }
            }

        }
        /// <summary>
        /// Inserts one related record on the caller's DataManager and recurses into its own
        /// "_relations_". Permission and connection checks always use obj, the object passed in,
        /// and the recursive call passes obj down again. Grandchildren are therefore checked
        /// against the top-level object's WEBAPI_Relations, while the copied key values come from
        /// relObj.RelatedObjects.
        /// </summary>
        private static WebApiHelper InsertRelation(ObjectSettings obj, string relationObject, JObject relationData, DataManager man)
        {
            var relObj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[relationObject];
            if (relObj.IsCollection == true)
            {
                relObj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[relObj.DefaultChild];
                relationObject = relObj.ObjectName;
            }
            // The related object must use the same connection id as the parent so that the insert
            // can run in the parent's open transaction.
            if (obj.ConnStringId != relObj.ConnStringId)
            {
                throw new LocalizedException("The related object " + obj.ObjectName + " is parent of " + relationObject, LocalizedException.SeverityTypes.Warning);
            }

            // The relation must be listed in WebAPI_Relations with CanInsert set; a missing entry
            // is refused just like a disabled one.
            if (obj.WebAPI_Relations.ContainsKey(relationObject) == false || obj.WebAPI_Relations[relationObject].CanInsert == false)
            {
                throw new System.UnauthorizedAccessException("The user doesn't have permission to insert in object " + obj.ObjectName + " relation with " + relationObject);
            }

            // Here relations are detached before hidden properties are removed, and
            // ProcessDependencies does not run for related records.
            var relations = DataManipulate(ref relationData);

            ObjectPropertyCollection hiddenProperties = relObj.PropertiesHiddenFromApi;
            foreach (string key in hiddenProperties.Keys)
            {
                RemoveProperty(relationData, key);
            }
            // Required fields are checked against the related object's own definitions, after the
            // parent's keys have been copied in, so those keys count as sent.
            ValidateRequiredFields(relObj, relationData);

            var getResult = ToWebApiHelper(Entity.InsertEntity(relationObject, ArgumentsToPairs(relationData), null, null, man));
            if (relations != null)
            {
                foreach (var item in relations)
                {
                    List<WebApiHelper> relateds = new List<WebApiHelper>();
                    foreach (var rel in item.Value)
                    {
                        JObject relData = (JObject)rel;
                        foreach (string combination in relObj.RelatedObjects[item.Key].Defaults.Split('|'))
                        {
                            relData[combination.Split('=')[1].Trim()] = JToken.FromObject(getResult.Properties[combination.Split('=')[0].Trim()].Value);
                        }
                        var result = InsertRelation(obj, item.Key, relData, man);
                        relateds.Add(result);
                    }
                    getResult.RelatedObjects.Add(item.Key, relateds);
                }
            }
            foreach (string key in hiddenProperties.Keys)
            {
                RemoveWebApiProperty(getResult.Properties, key);
            }
            return getResult;
        }
        /// <summary>
        /// Fills in values that dependent properties compute and enforces the fields they make
        /// required. Sent values are merged first into a case-insensitive dictionary, and a fresh
        /// EntityObject then supplies only keys that are still missing. Edit.ProcessDependencies is
        /// called only for properties that have DependingProperties and are either sent or have a
        /// default.
        /// </summary>
        private static void ProcessDependencies(string objectName, ObjectSettings obj, JObject relationData)
        {
            KeyValuePairs[] currentData = ArgumentsToPairs(relationData);
            List<string> required = new List<string>();
            Dictionary<string, object> completeData = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            if (currentData != null)
            {
                foreach (var arg in currentData)
                {
                    if (arg != null && Util.IsBlank(arg.Key) == false)
                    {
                        // DBNull values become null in the merged data.
                        completeData[arg.Key] = arg.Value == DBNull.Value ? null : arg.Value;
                    }
                }
            }

            //Complete the base data (old records) with the current parameters received
            foreach (KeyValuePair<string, object> pair in new EntityObject(objectName, GlobalVars.ConfToken).Fields())
            {
                if (completeData.ContainsKey(pair.Key) == false)
                {
                    completeData[pair.Key] = pair.Value == DBNull.Value ? null : pair.Value;
                }
            }

            // The merged array is built once before the loop, so values added to relationData by
            // earlier actions are not seen by later Edit.ProcessDependencies calls.
            var completeArray = completeData.Select(i => new KeyValuePairs() { Key = i.Key, Value = i.Value }).ToArray();

            foreach (KeyValuePair<string, ObjectProperty> prop in obj.Properties)
            {
                if (prop.Value.DependingProperties != null && prop.Value.DependingProperties.Count > 0)
                {

                    bool isSent = IsProperty(relationData, prop.Key);
                    // A default counts whether it is set on the property or on the underlying
                    // field, and either one is enough to process the property even if the client
                    // did not send it.
                    bool hasDefault = Util.IsBlank(prop.Value.DefaultValue) == false || (obj.Fields.Contains(prop.Key) && Util.IsBlank(obj.Fields[prop.Key].DefaultValue) == false);

                    if (isSent || hasDefault)
                    {
                        foreach (var action in Edit.ProcessDependencies(obj.ObjectName, null, null, prop.Key, completeArray, true))
                        {
                            if(action.changeValue)
                            {
                                if (action.newValue != null)
                                {
                                    // JObject.ContainsKey matches names exactly, so a computed
                                    // value is written only when the client did not send that
                                    // exact name; a client value is never replaced.
                                    if(relationData.ContainsKey(action.PropertyName) == false)
                                    {
                                        relationData[action.PropertyName] = JToken.FromObject(action.newValue);

                                        currentData = ArgumentsToPairs(relationData);
                                    }
                                }
                            }   
                            // Each property made required is collected once, however many
                            // dependency actions ask for it.
                            if (action.changeRequired && action.newRequired && required.Contains(action.PropertyName) == false)
                            {
                                required.Add(action.PropertyName);
                            }
                        }
                    }
                }
            }

            // A required field fails when it is absent, a null token, or blank once read as a
            // string. For example, "code": "" fails, and so does a missing code.
            var requiredFields = required.Where(item => relationData.ContainsKey(item) == false || relationData[item] == null || relationData[item].Type == JTokenType.Null || Util.IsBlank(relationData[item].Value<string>()));

            if (requiredFields.Count() > 0)
            {
                throw new System.MissingFieldException(obj.ObjectName + " cannot be processed because the following fields are required: " + string.Join(",", requiredFields));
            }

        }
        /// <summary>
        /// Collects the properties that are required and have no default on either the property or
        /// the field. One of these fails when the client did not send it (names compared ignoring
        /// case) and its ControlType is not "inSerie". Any such field throws MissingFieldException
        /// listing all of them. A property sent with a null value counts as sent here.
        /// </summary>
        private static void ValidateRequiredFields(ObjectSettings parentObj, JObject relationData)
        {
            List<string> required = new List<string>();
            foreach (KeyValuePair<string, ObjectProperty> prop in parentObj.PropertiesWithDefinition)
            {
                if (prop.Value.IsRequired == true && Util.IsBlank(prop.Value.DefaultValue) == true)
                {
                    // The outer condition already requires a blank property default, so only the
                    // field default can make hasDefault true at this point.
                    bool hasDefault = Util.IsBlank(prop.Value.DefaultValue) == false || (parentObj.Fields.Contains(prop.Key) && Util.IsBlank(parentObj.Fields[prop.Key].DefaultValue) == false);
                    if(hasDefault == false)
                    {
                        bool isSent = IsProperty(relationData, prop.Key);
                        bool isSerial = parentObj.PropertiesWithDefinition[prop.Key].ControlType == "inSerie";
                        if (!isSent && !isSerial)
                        {
                            required.Add(prop.Key);
                        }
                    } 
                }
            }
            if (required.Count() > 0)
            {
                throw new System.MissingFieldException(parentObj.ObjectName + " cannot be inserted because the following fields are required: " + string.Join(",", required));
            }
        }
        /// <summary>
        /// Finds properties named "_relations_" in any case. An object value is removed from the
        /// data and returned; if several are present, the last one is returned, and values that are
        /// not objects stay where they are. The result is null when none is found. Callers iterate
        /// each value of the result as a list of JObjects, so the expected form is {"_relations_":
        /// {"child": [ {...}, {...} ]}}.
        /// </summary>
        private static JObject DataManipulate(ref JObject relationData)
        {
            var node = relationData.Properties().Where(i => string.Equals(i.Name, "_relations_", StringComparison.OrdinalIgnoreCase)).ToList();

            JObject relations = null;
            foreach (var n in node)
            {
                if (n.Value is JObject val)
                {
                    relations = val;
                    //Get and remove RELATIONS from parent object, because when converted, they cause a parent object insert error
                    relationData.Remove(n.Name);
                }
            }
            return relations;
        }

        /// <summary>
        /// Updates the records chosen by Id or filter without opening a transaction here. Hidden
        /// properties are removed from the request and from the result, and "_relations_" nodes and
        /// dependency processing play no part in this path.
        /// </summary>
        public static WebApiHelper UpdateEntity(string ObjectName, JObject data, string Id = "", string filter = "")
        {
            var i = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
            if (Convert.ToBoolean(i.LGetValue(OBRIVIA.Globals.eEnvironmentVars.eSessionIsLogged)) == false)
            {
                throw new InvalidOperationException(DataItem.UNAUTHORIZED_EVENT);
            }

            var obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName];
            if (obj.IsCollection == true)
            {
                obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[obj.DefaultChild];
                ObjectName = obj.ObjectName;
            }
            if (obj.WebAPICanEdit == false)
            {
                throw new System.UnauthorizedAccessException("The user doesn't have permission to view object " + ObjectName);
            }

            ObjectPropertyCollection hiddenProperties = obj.PropertiesHiddenFromApi;
            foreach (string key in hiddenProperties.Keys)
            {
                RemoveProperty(data, key);
            }

            var getResult = ToWebApiHelper(Entity.UpdateEntity(ObjectName, ObjectWhereClause(ObjectName, Id, filter), ArgumentsToPairs(data), null, null));

            foreach (string key in hiddenProperties.Keys)
            {
                RemoveWebApiProperty(getResult.Properties, key);
            }

            return getResult;
        }

        /// <summary>
        /// Deletes the records chosen by Id or filter after the WebAPICanDelete check. The result
        /// is returned as Entity produces it, without removing hidden properties.
        /// </summary>
        public static WebApiHelper DeleteEntity(string ObjectName, string Id = "", string filter = "")
        {
            var i = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
            if (Convert.ToBoolean(i.LGetValue(OBRIVIA.Globals.eEnvironmentVars.eSessionIsLogged)) == false)
            {
                throw new InvalidOperationException(DataItem.UNAUTHORIZED_EVENT);
            }

            var obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[ObjectName];
            if (obj.IsCollection == true)
            {
                obj = GlobalVars.ConfToken.ObjectsConfiguration.AllObjects()[obj.DefaultChild];
                ObjectName = obj.ObjectName;
            }
            if (obj.WebAPICanDelete == false)
            {
                throw new System.UnauthorizedAccessException("The user doesn't have permission to view object " + ObjectName);
            }

            return ToWebApiHelper(Entity.DeleteEntity(ObjectName, ObjectWhereClause(ObjectName, Id, filter), null, null));
        }

        /// <summary>
        /// Runs a process chain after the process's own WebApiCanView check. ObjectName may be
        /// blank; ObjectWhereClause then returns an empty clause and no Id is needed.
        /// </summary>
        public static ProcessManager.ProcessHelper ExecProcess(string ProcessName, JObject data, string ObjectName = "", string Id = "", string filter = "")
        {
            var i = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
            if (Convert.ToBoolean(i.LGetValue(OBRIVIA.Globals.eEnvironmentVars.eSessionIsLogged)) == false)
            {
                throw new InvalidOperationException(DataItem.UNAUTHORIZED_EVENT);
            }

            var process = new ProcessConfig(ProcessName);
            if (process.WebApiCanView == false)
            {
                throw new System.UnauthorizedAccessException("The user doesn't have permission to execute process " + ProcessName);
            }
            return Process.ExecProcessChain(ProcessName, ObjectName, ObjectWhereClause(ObjectName, Id, filter), ArgumentsToPairs(data), null);
        }

        /// <summary>
        /// Returns the user's default variables. When the session is not logged in, it adds a
        /// UserContextRecord entry holding UNAUTHORIZED_EVENT instead of throwing. The loop pairs
        /// the idx-th key with the idx-th value of DefaultVars and builds both lists again on every
        /// pass.
        /// </summary>
        public static BaseCollection GetCurrentContext()
        {
            BaseCollection context = new BaseCollection();

            var defVars = GlobalVars.ConfToken.UserSecurity.DefaultVars;
            for (var idx = 0; idx < defVars.Count; idx++)
            {
                context.Add(defVars.Keys.ToList()[idx], defVars.Values.ToList()[idx]);
            }

            var i = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
            if (Convert.ToBoolean(i.LGetValue(OBRIVIA.Globals.eEnvironmentVars.eSessionIsLogged)) == false)
            {
                context.Add("UserContextRecord", DataItem.UNAUTHORIZED_EVENT);
            }
            return context;
        }

        /// <summary>
        /// Copies the entity helper's name, where clause, warning message and script into a
        /// WebApiHelper. When Properties is null, the empty dictionary from the constructor is
        /// kept. Property names are added with Dictionary.Add, which compares names by case, so two
        /// identical names would throw.
        /// </summary>
        private static WebApiHelper ToWebApiHelper(Entity.EntityHelper data)
        {
            WebApiHelper help = new WebApiHelper();
            help.ObjectName = data.ObjectName;
            help.ObjectWhere = data.ObjectWhere;
            help.Message = data.WarningMessage;
            help.JavaScript = data.JSCode;

            if (data.Properties != null)
            {
                help.Properties = new Dictionary<string, WebApiPropertyHelper>();
                foreach (var prop in data.Properties.Values)
                {
                    help.Properties.Add(prop.Name, new WebApiPropertyHelper() { Label = prop.Label, Value = prop.Value, Text = prop.Text });
                }
            }
            return help;
        }

        /// <summary>
        /// Chooses the record filter in this order: an explicit filter, then an Id turned into a
        /// key comparison, then an empty clause for collection objects. Otherwise it throws
        /// ArgumentException. A blank ObjectName always yields an empty string. Callers pass names
        /// already resolved to the default child, so the collection branch applies only when that
        /// object is itself marked as a collection.
        /// </summary>
        private static string ObjectWhereClause(string ObjectName, string Id, string filter)
        {
            string ObjectWhere = "";
            if (Util.IsBlank(ObjectName) == false)
            {
                if(Util.IsBlank(filter) == false)
                {
                    ObjectWhere = filter;
                }
                else if(Util.IsBlank(Id) == false)
                {
                    ObjectWhere = GetObjectWhere(ObjectName, Id);
                }
                else if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    ObjectWhere = "";
                }
                else
                {
                    throw new ArgumentException("Id is mandatory for non collection objects");
                }
            }            
            return ObjectWhere;
        }

        /// <summary>
        /// Builds "table.key = value" for objects with exactly one key, using the connection's
        /// quote characters. For string and date keys the Id is always quoted with single quotes
        /// doubled. For other key types, an Id that parses as an invariant-culture number is
        /// inserted as written, so "42" gives = 42, while "A'1" gives = 'A''1'.
        /// </summary>
        private static string GetObjectWhere(string ObjoName, string Id)
        {
            string ObjectWhere = "";
            if (GlobalVars.ConfToken.ObjectsConfiguration[ObjoName].Keys.Count == 1)
            {
                var keyField = GlobalVars.ConfToken.ObjectsConfiguration[ObjoName].Keys.Values.ToList()[0];
                // This DataManager is used only to read OpenQuote and CloseQuote for the object's
                // connection.
                DataManager man = new DataManager(GlobalVars.ConfToken.ObjectsConfiguration[ObjoName].ConnStringId, false);
                string escapedId = Id.Replace("'", "''");
                // The type name is lowercased and searched, so any FieldType whose name contains
                // "string" or "date", DateTime included, takes the quoted branch.
                if (keyField.FieldType.ToString().ToLower().Contains("string") || keyField.FieldType.ToString().ToLower().Contains("date"))
                {
                    ObjectWhere = man.OpenQuote + keyField.TableName + man.CloseQuote + "." + man.OpenQuote + keyField.FieldName + man.CloseQuote + " = '" + escapedId + "'";
                }
                else
                {
                    bool isNumber = decimal.TryParse(Id, NumberStyles.Float, CultureInfo.InvariantCulture, out decimal number);
                    ObjectWhere = man.OpenQuote + keyField.TableName + man.CloseQuote + "." + man.OpenQuote + keyField.FieldName + man.CloseQuote + " = " + (isNumber ? Id : "'" + escapedId + "'");
                }
                return ObjectWhere;
            }
            else
            {
                throw new ArgumentException("Id argument can only set with single key entities");
            }
        }

        /// <summary>
        /// Converts each JSON property into a key-value pair in document order. Values stay as
        /// JTokens rather than CLR values. A null object gives null, and ProcessDependencies checks
        /// for that.
        /// </summary>
        private static KeyValuePairs[] ArgumentsToPairs(JObject data)
        {
            if(data != null)
            {
                KeyValuePairs[] arguments = new KeyValuePairs[data.Properties().Count()];
                int i = 0;
                foreach (var prop in data.Properties())
                {
                    arguments[i] = new KeyValuePairs() { Value = prop.Value, Key = prop.Name };
                    i++;
                }
                return arguments;
            }
            return null;            
        }

        /// <summary>
        /// Reports only whether a property with that name exists, ignoring case; a present null
        /// value still counts.
        /// </summary>
        private static bool IsProperty(JObject jo, string name)
        {
            return jo.Property(name, StringComparison.OrdinalIgnoreCase) != null;
        }

        /// <summary>
        /// Removes the property that Property returns for the name under a case-insensitive
        /// comparison; nothing happens when there is no match.
        /// </summary>
        private static void RemoveProperty(JObject jo, string name)
        {
            var prop = jo.Property(name, StringComparison.OrdinalIgnoreCase);
            if (prop != null)
            {
                prop.Remove();
            }
        }

        /// <summary>
        /// Removes the first dictionary key equal to propName ignoring case. When no key matches,
        /// FirstOrDefault yields null and the dictionary is left as it is.
        /// </summary>
        private static void RemoveWebApiProperty<T>(IDictionary<string, T> props, String propName)
        {
            var firstOrDefault = props.Keys.FirstOrDefault(p => string.Equals(p, propName, StringComparison.OrdinalIgnoreCase));
            if (!string.IsNullOrEmpty(firstOrDefault))
                props.Remove(firstOrDefault);
        }

        /// <summary>
        /// Checks request parameters against two lists. A failure on "URLParams" is logged as an
        /// error and stops the request with ArgumentException. A failure on "URLParams_Metrics" is
        /// only logged as a warning.
        /// </summary>
        public static void LogBlackListErrors(string Method, IDictionary<string, object> Params)
        {
            BlackList artifactBL = new BlackList("URLParams");
            if (artifactBL.Check(Method, Params) == false)
            {
                Sentinel.logBlackListErrors(Method, Params, Sentinel.eErrorSeverity.eError, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, artifactBL.LastError);
                throw new ArgumentException("Request cannot be processed because containst the invalid argument ");
            }
            BlackList metricBL = new BlackList("URLParams_Metrics");
            if (metricBL.Check(Method, Params) == false)
            {
                Sentinel.logBlackListErrors(Method, Params, Sentinel.eErrorSeverity.eWarning, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, metricBL.LastError);
            }
        }

        /// <summary>
        /// Reads the known request keys from Params, leaving blank ones as null or 0, and writes a
        /// log row with status code 0. The body is read from the lowercase key "body". Page and
        /// PageSize go through Convert.ToInt32 outside any try block, so a non-numeric value throws
        /// before anything is logged.
        /// </summary>
        public static EntityObject LogWebApi(IDictionary<string, object> Params, string FunctionName, string PetitionType)
        {
            int StatusCode = 0;
            string ObjectName = null, ProcessName = null, ViewName = null, ObjectWhere = null, ObjectId = null, Filter = null, OrderBy = null, Body = null;
            int Page = 0, PageSize = 0;
            if (Params.ContainsKey("ObjectName") && Util.IsBlank(Params["ObjectName"]) == false)
            {
                ObjectName = Params["ObjectName"].ToString();
            }
            if (Params.ContainsKey("ProcessName") && Util.IsBlank(Params["ProcessName"]) == false)
            {
                ProcessName = Params["ProcessName"].ToString();
            }
            if (Params.ContainsKey("ViewName") && Util.IsBlank(Params["ViewName"]) == false)
            {
                ViewName = Params["ViewName"].ToString();
            }
            if (Params.ContainsKey("ObjectWhere") && Util.IsBlank(Params["ObjectWhere"]) == false)
            {
                ObjectWhere = Params["ObjectWhere"].ToString();
            }
            if (Params.ContainsKey("ObjectId") && Util.IsBlank(Params["ObjectId"]) == false)
            {
                ObjectId = Params["ObjectId"].ToString();
            }
            if (Params.ContainsKey("Filter") && Util.IsBlank(Params["Filter"]) == false)
            {
                Filter = Params["Filter"].ToString();
            }
            if (Params.ContainsKey("OrderBy") && Util.IsBlank(Params["OrderBy"]) == false)
            {
                OrderBy = Params["OrderBy"].ToString();
            }
            if (Params.ContainsKey("Page") && Util.IsBlank(Params["Page"]) == false)
            {
                Page = Convert.ToInt32(Params["Page"]);
            }
            if (Params.ContainsKey("PageSize") && Util.IsBlank(Params["PageSize"]) == false)
            {
                PageSize = Convert.ToInt32(Params["PageSize"]);
            }
            if (Params.ContainsKey("body") && Util.IsBlank(Params["body"]) == false)
            {
                Body = Params["body"].ToString();
            }
            return InsertWebApiLog(StatusCode, ObjectName, FunctionName, PetitionType, Body, ProcessName, ViewName, ObjectWhere, ObjectId, Filter, Page, PageSize, OrderBy);
        }

        /// <summary>
        /// Writes one row to mdm_ex_logs_webapi with the request details, the client IP and browser
        /// from ICurrent, and the user's name and role. It returns the saved EntityObject, which
        /// can later go to UpdateWebApiLog. On a failed insert or any exception it returns null, so
        /// logging never stops the API call.
        /// </summary>
        public static EntityObject InsertWebApiLog(int StatusCode, string ObjectName = null, string FunctionName = "", string PetitionType = "", string Body = "", string ProcessName = "", string ViewName = "", string ObjectWhere = "", string ObjectId = "", string Filter = "", int Page = 0, int PageSize = 5000, string OrderBy = "")
        {
            try
            {
                var i = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
                EntityObject Logger = new EntityObject("mdm_ex_logs_webapi", "", GlobalVars.ConfToken);
                Logger["function_name"] = FunctionName;
                Logger["ObjectName"] = ObjectName;
                Logger["ProcessName"] = ProcessName;
                Logger["ViewName"] = ViewName;
                Logger["ObjectWhere"] = ObjectWhere;
                Logger["object_id"] = ObjectId;
                Logger["filter"] = Filter;
                Logger["page"] = Page;
                Logger["page_size"] = PageSize;
                Logger["order_by"] = OrderBy;
                Logger["body"] = Body;
                Logger["user_ip"] = i.UserIp;
                Logger["user_browser"] = i.UserBrowser;
                Logger["petition_type"] = PetitionType;
                Logger["user_name"] = GlobalVars.ConfToken.UserSecurity.UserName;
                Logger["user_rol"] = GlobalVars.ConfToken.UserSecurity.RoleName;
                Logger["status_code"] = StatusCode;
                // InsertProcess reports failure by returning false rather than throwing, and that
                // result is turned into a null return.
                if (Logger.InsertProcess(Logger.TableName, ObjectSettings.eUpdateType.Standard, null) == false)
                {
                    return null;
                }
                return Logger;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Saves changes made to a log row returned by InsertWebApiLog. It returns the same object
        /// on success, or null when the update fails or throws.
        /// </summary>
        public static EntityObject UpdateWebApiLog(EntityObject objLog)
        {
            try
            {
                if (objLog.UpdateProcess(ObjectSettings.eUpdateType.Standard, null) == false)
                {
                    return null;
                }
                return objLog;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
