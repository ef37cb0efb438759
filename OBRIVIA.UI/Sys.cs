/*
 * Provides static entry points for administrators and designers: creating and updating
 * configuration entities, reading database schemas, editing skin variables, searches, filters and
 * data views, reviewing version changes, reporting maintenance mode, and tracking which users have
 * the same module open. Most methods first check the current user's rights in
 * GlobalVars.ConfToken.UserSecurity. They then open a DataManager on a connection string from the
 * user's ConnectionStrings and run a stored procedure or SQL. On success several of them clear
 * MyCache and MySession so that later reads load fresh configuration. Most methods log failures
 * through Sentinel.logControllerErrors and rethrow them as LocalizedException, except that an
 * exception whose type name equals oc.ac() is rethrown as UnauthorizedAccessException with the
 * same message. saveView builds its query with getSqlFromProps and checks it with testView, and
 * the observer methods share one static list guarded by a lock.
 */
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text.RegularExpressions;
using OBRIVIA.Caching;
using OBRIVIA.Data;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Filtering;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;
using System.Text;
using flxSysReports;
using OBRIVIA.Localization;
using OBRIVIA.Security;
using nu;

namespace OBRIVIA.UI
{
    /// <summary>
    /// Holds only static members apart from nested helper types; its only shared mutable state is
    /// the observersUsers list used by IsObserverModule.
    /// </summary>
    public class Sys
    {
        #region Administration

        /// <summary>
        /// Create a new entity using the received paratemers
        /// </summary>
        /// <param name="StoredParams">Paramaters to set the new entity</param>
        /// <returns>Returns the rows resulting from the creation</returns>
        public static List<BaseCollection> CreateObject(KeyValuePairs[] StoredParams)
        {
            // Declared outside the try so the finally block can close it; it stays null if a check
            // fails before the connection is opened, which is why finally tests for null.
            DataManager Data = null;
            // Connection on oc.v() that runs the creating stored procedure; kept separate from
            // Data, which points at the database chosen by the caller's parameters.
            DataManager SysData = null;
            // Holds every received parameter; it is sent whole to the stored procedure and also
            // read by key below to find the table, scheme and key columns.
            BaseCollection NewParamCol = new BaseCollection();

            try
            {
                // Creating requires administrator rights, while UpdateObject and most other
                // methods here only require designer rights.
                if(GlobalVars.ConfToken.UserSecurity.IsAdministrator == false)
                {
                    // The catch block compares this exception's type name with oc.ac() to decide
                    // whether it leaves as UnauthorizedAccessException or is wrapped in
                    // LocalizedException.
                    throw new System.UnauthorizedAccessException(oc.aK());
                }
                else if (GlobalVars.ConfToken.UserSecurity.IsAdministrator)
                {
                    // The configuration entry oc.g() must allow inserts, otherwise creation stops
                    // before any database work.
                    if (GlobalVars.ConfToken.ObjectsConfiguration[oc.g()].CanInsert == false)
                    {
                        throw new OBRIVIA.Exceptions.LocalizedException(oc.aR(), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.ERROR);
                    }

                    // The current context comes from the service provider; in a mock context the
                    // flag check below is skipped entirely.
                    ICurrent currentContext = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));

                    if (!currentContext.IsMockContext)
                    {

                        // Both context values are converted to booleans, and only when both are
                        // true does creation stop with InvalidOperationException carrying the
                        // oc.J() message.
                        if (Convert.ToBoolean(currentContext.LGetValue(oc.I())) && Convert.ToBoolean(currentContext.LGetValue(oc.i())))
                        {
                            throw new InvalidOperationException(oc.J());
                        }
                    }

                    // Copies each pair into the parameter collection, turning null values into
                    // DBNull.Value so the database receives SQL NULL instead of a missing value.
                    foreach (KeyValuePairs item in StoredParams)
                    {
                        if (item.Value == null)
                        {
                            NewParamCol.Add(item.Key, DBNull.Value);
                        }
                        else
                        {
                            NewParamCol.Add(item.Key, item.Value);
                        }
                    }

                    // The target database is chosen by the value stored under oc.ak() among the
                    // current user's connection strings, so the caller decides which connection
                    // the new entity uses.
                    Data = new DataManager(
                        GlobalVars.ConfToken.UserSecurity.ConnectionStrings[NewParamCol[oc.ak()].ToString()]);

                    // Because nulls were turned into DBNull, whose ToString is empty, a null table
                    // name or key list counts as blank here and skips table creation.
                    if (!string.IsNullOrWhiteSpace(NewParamCol[oc.aL()].ToString()) && !string.IsNullOrWhiteSpace(NewParamCol[oc.al()].ToString()))
                    {
                        string table = NewParamCol[oc.aL()].ToString();
                        // scheme is read from oc.aM() without its own blank check; only the table
                        // name and the key column list decide whether the table is created.
                        string scheme = NewParamCol[oc.aM()].ToString();
                        string columns = NewParamCol[oc.al()].ToString();

                        FieldSettingsCollection keys = new FieldSettingsCollection();
                        // Key columns arrive as one '|'-separated string, so "Id|Line" yields two
                        // FieldSettings, each typed as Int32.
                        string[] keysColumns = columns.Split('|');

                        foreach (string key in keysColumns)
                        {
                            // The fifth argument is keysColumns.Length == 1, so for "Id" it is
                            // true and for "Id|Line" it is false on both keys.
                            FieldSettings FSKey = new FieldSettings(Data,
                                key,
                                scheme,
                                true,
                                keysColumns.Length == 1,
                                false,
                                typeof(int),
                                false,
                                table,
                                -1,
                                false,
                                DbType.Int32,
                                0,
                                0);

                            keys.Add(FSKey);
                        }

                        // CreateTable reports failure by returning false; its LastException is
                        // rethrown so the catch block logs and wraps it like any other error.
                        if (!Data.CreateTable(table, scheme, keys))
                        {
                            throw Data.LastException;
                        }
                    }
                    else
                    {
                        // Without a table to create, the value under oc.am() must be present,
                        // since the existence queries below are built from it.
                        if (string.IsNullOrWhiteSpace(NewParamCol[oc.am()].ToString()))
                        {
                            throw new LocalizedException(oc.aN(), LocalizedException.SeverityTypes.ERROR);
                        }
                    }

                    // SysData always targets oc.v(), independent of the connection chosen for Data
                    // above.
                    SysData = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[oc.v()]);

                    // Each query is built by placing the oc.am() value between fixed fragments;
                    // doubling single quotes keeps a name like a'b inside its literal as a''b.
                    string tableExist = oc.an() + NewParamCol[oc.am()].ToString().Replace("'", "''") + oc.aO();
                    string sysExist = oc.ao() + NewParamCol[oc.am()].ToString().Replace("'", "''") + oc.aO();
                    string recordCount = oc.aP() + NewParamCol[oc.am()].ToString().Replace("'", "''") + oc.aO();

                    // Stops with the oc.ap() message when the first query reports true on Data and
                    // the count query returns 0.
                    if (Convert.ToBoolean(Data.GetValue(tableExist)) && Convert.ToInt64(Data.GetValue(recordCount)) == 0)
                    {
                        throw new LocalizedException(oc.ap(), LocalizedException.SeverityTypes.ERROR);
                    }

                    // Stops with the oc.aQ() message when the second query reports true and no key
                    // column list was supplied.
                    if (Convert.ToBoolean(Data.GetValue(sysExist)) && string.IsNullOrWhiteSpace(NewParamCol[oc.al()].ToString()))
                    {
                        throw new LocalizedException(oc.aQ(), LocalizedException.SeverityTypes.ERROR);
                    }
                    
                    // Filled by the stored procedure below and converted into the returned list.
                    DataTable Result = new DataTable();

                    // Runs stored procedure oc.aq() with every received parameter; a false result
                    // means failure and its LastException is rethrown.
                    if(!SysData.ExecuteStoredResult(oc.aq(), NewParamCol, ref Result))
                    {
                        throw SysData.LastException;
                    }

                    // Both caches are cleared only after the procedure succeeds, so later requests
                    // reload configuration that includes the new entity.
                    OBRIVIA.Caching.MyCache.Clear();
                    OBRIVIA.Web.MySession.Clear();

                    // Each result row becomes one BaseCollection; the ConfToken is passed along
                    // for the conversion.
                    return SQLUtilities.DataTableToList(Result, GlobalVars.ConfToken);
                }
                else
                {
                    throw new LocalizedException(oc.aK(), LocalizedException.SeverityTypes.ERROR);
                }
            }
            catch(Exception ex)
            {
                // Logged as critical before the exception is converted, so the log keeps the
                // original exception.
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.critical,
                    oc.ar(),
                    oc.A(),
                    oc.A(),
                    oc.v(),
                    oc.aS(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.A());

                // Matching by type name text keeps authorization failures recognizable to callers
                // instead of hiding them inside LocalizedException.
                if(ex.GetType().ToString() == oc.ac())
                {
                    throw new UnauthorizedAccessException(ex.Message);
                }

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
            finally
            {
                // Runs on success and on failure, closing only the connections that were actually
                // opened.
                if(Data != null)
                {
                    Data.Close();
                }
                if(SysData != null)
                {
                    SysData.Close();
                }
            }
        }

        /// <summary>
        /// Gets the database schema of the current database
        /// </summary>
        /// <returns> Returns the database schema of the current database</returns>
        public static Dictionary<string, Dictionary<string, List<DbSchemaColumn>>> GetDBSchema()
        {
            // Returns a map from connection id to table name to that table's columns, for every
            // enabled connection the user can reach.
            try
            {
                // Only designers may read schemas; the catch block turns this into
                // UnauthorizedAccessException again.
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner == false)
                {
                    throw new System.UnauthorizedAccessException(oc.@as());
                }

                Dictionary<string, Dictionary<string, List<DbSchemaColumn>>> connections = new Dictionary<string, Dictionary<string, List<DbSchemaColumn>>>();
                // This first DataManager is built from oc.v() directly and only reads the list of
                // connections through query oc.aT().
                DataManager DM = new DataManager(oc.v());
                DataTable connectionStrings = DM.DataTable(oc.aT());

                foreach (DataRow item in connectionStrings.Rows)
                {
                    // A row is used only when both flags are true and its id is also among the
                    // current user's ConnectionStrings; any other row is skipped without error.
                    bool enabled = Convert.ToBoolean(item[oc.at()]);
                    bool haveAccess = Convert.ToBoolean(item[oc.aU()]);

                    if (enabled && haveAccess)
                    {
                        string id = item[oc.au()].ToString();

                        if (GlobalVars.ConfToken.UserSecurity.ConnectionStrings.ContainsKey(id))
                        {
                            // DM is reassigned to the connection being described, so the schema
                            // script runs against that database.
                            DM = new DataManager(
                                GlobalVars.ConfToken.UserSecurity.ConnectionStrings[id]);

                            Dictionary<string, List<DbSchemaColumn>> tables = new Dictionary<string, List<DbSchemaColumn>>();

                            // The schema script is chosen by DM.Type, so the query matches that
                            // database engine.
                            string script = SqlResources.getDbSchema(DM.Type);
                            
                            // Groups the flat column rows by TableName: rows (Orders, Id),
                            // (Orders, Date), (Customers, Id) give Orders with two columns and
                            // Customers with one.
                            foreach (DbSchemaColumn item2 in SQLUtilities.DataTableToTypedList<DbSchemaColumn>(DM.DataSet(script).Tables[0]))
                            {
                                if (tables.ContainsKey(item2.TableName))
                                {
                                    tables[item2.TableName].Add(item2);
                                }
                                else
                                {
                                    List<DbSchemaColumn> cols = new List<DbSchemaColumn>();
                                    cols.Add(item2);

                                    tables.Add(item2.TableName, cols);
                                }
                            }

                            // Dictionary.Add throws ArgumentException if the same id appears twice
                            // in the list; the catch then wraps it.
                            connections.Add(id, tables);

                            // Each described connection is closed once its columns have been read.
                            if (DM != null)
                            {
                                DM.Close();
                            }
                        }
                    }
                }

                return connections;
            }
            catch (Exception ex)
            {
                // No logging happens here; exceptions are only converted, with authorization
                // failures keeping their type.
                if (ex.GetType().ToString() == oc.ac())
                {
                    throw new System.UnauthorizedAccessException(ex.Message);
                }

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Deserializes a JSON array of SubqueryData, test-runs each Query on connection
        /// connStringId and appends the resulting column shapes to that item's Columns. A query
        /// whose test fails leaves its item unchanged and does not stop the others. Columns has no
        /// initializer, so the JSON must supply a list (even an empty one) for every query whose
        /// test succeeds. Designer rights are required.
        /// </summary>
        public static List<SubqueryData> GetSubqueriesColumns(string subqueries, string connStringId)
        {
            try
            {
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner == false)
                {
                    throw new System.UnauthorizedAccessException(oc.aV());
                }

                List<SubqueryData> subqueriesData = JsonConvert.DeserializeObject<List<SubqueryData>>(subqueries);
                // One DataManager serves all subqueries; it is chosen by the caller's connection
                // id.
                DataManager dm = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[connStringId]);

                foreach (SubqueryData item in subqueriesData)
                {
                    string sql = item.Query;
                    // ProcessLinkedServers receives the text by ref and may rewrite it before it
                    // is cleaned and tested.
                    dm.ProcessLinkedServers(ref sql);

                    // The query is cleaned in two passes: every match of oc.av() is removed, then
                    // every match of oc.aW() is replaced with oc.aw().
                    Regex regComments = new Regex(oc.av());
                    sql = regComments.Replace(sql, string.Empty);

                    Regex regBreakLines = new Regex(oc.aW());
                    sql = regBreakLines.Replace(sql, oc.aw());

                    DataTable testTable = new DataTable();

                    // TestSql fills testTable with the result's column definitions; on false
                    // nothing is added for this item and the loop moves on.
                    if (dm.TestSql(sql, ref testTable))
                    {
                        foreach (DataColumn col in testTable.Columns)
                        {
                            // DataType holds the CLR type name of the result column, such as
                            // "Int32" or "String", and TableName takes the subquery alias rather
                            // than a real table.
                            DbSchemaColumn newColumn = new DbSchemaColumn()
                            {
                                CanBeNull = col.AllowDBNull,
                                ColumnName = col.ColumnName,
                                TableName = item.TableAlias,
                                DataType = col.DataType.Name
                            };

                            item.Columns.Add(newColumn);
                        }
                    }
                }

                return subqueriesData;
            }
            catch (Exception ex)
            {
                if (ex.GetType().ToString() == oc.ac())
                {
                    throw new System.UnauthorizedAccessException(ex.Message);
                }

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Updates the row using the received paratemers
        /// </summary>
        /// <param name="storedParams">Paramaters to set the entity</param>
        /// <returns>Returns true if not raises any exception</returns>
        public static bool UpdateObject(KeyValuePairs[] storedParams)
        {
            // Kept outside the try so finally can close it whether or not the update succeeds.
            DataManager Data = null;
            BaseCollection NewParamCol = new BaseCollection();

            try
            {
                // Updating needs designer rights, unlike CreateObject, which needs administrator
                // rights.
                if(GlobalVars.ConfToken.UserSecurity.IsDesigner == false)
                {
                    throw new System.UnauthorizedAccessException(oc.aX());
                }
                else if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    // The same configuration entry oc.g() that gates inserts must also allow
                    // updates.
                    if (GlobalVars.ConfToken.ObjectsConfiguration[oc.g()].CanUpdate == false)
                    {
                        throw new OBRIVIA.Exceptions.LocalizedException(oc.aY(), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.ERROR);
                    }
                    
                    // Updates always run on the oc.v() connection; unlike CreateObject, no
                    // connection is chosen from the parameters.
                    Data = new DataManager(
                        GlobalVars.ConfToken.UserSecurity.ConnectionStrings[oc.v()]);
                    
                    foreach (KeyValuePairs item in storedParams)
                    {
                        // Same null-to-DBNull rule as CreateObject, written with the
                        // null-coalescing operator.
                        NewParamCol.Add(item.Key, (object)item.Value ?? DBNull.Value);
                    }

                    // Stored procedure oc.ax() applies the change; caches are cleared only on
                    // success so stale configuration is dropped, and failure rethrows
                    // LastException.
                    if (Data.ExecuteStored(oc.ax(), NewParamCol))
                    {
                        OBRIVIA.Caching.MyCache.Clear();
                        OBRIVIA.Web.MySession.Clear();

                        return true;
                    }
                    else
                    {
                        throw Data.LastException;
                    }
                }
                else
                {
                    throw new LocalizedException(oc.aX(), LocalizedException.SeverityTypes.ERROR);
                }
            }
            catch (Exception ex)
            {
                // Logged as critical under operation oc.ay() before conversion.
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.critical,
                    oc.ar(),
                    oc.A(),
                    oc.A(),
                    oc.v(),
                    oc.ay(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.A());

                if (ex.GetType().ToString() == oc.ac())
                {
                    throw new UnauthorizedAccessException(ex.Message);
                }

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
            finally
            {
                // Closes the connection whether the update succeeded or threw.
                if (Data != null)
                {
                    Data.Close();
                }
            }
        }

        #endregion


        #region Skins

        /// <summary>
        /// Sets the specified variables with the value for the given skin.
        /// </summary>
        /// <param name="varValues">The variables to be modified.</param>
        /// <param name="skinId">The skin of which the variables will be set. If leaved empty, the skin from the currect user is used.</param>
        /// <returns>True if the operation is successful.</returns>
        public static bool SetSkinCacheVars(KeyValuePairs[] varValues, string skinId = "")
        {
            // Changes the skin's variable values in memory only; SaveSkinCacheVars must be called
            // afterwards to store them.
            try
            {
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner == false)
                    throw new System.UnauthorizedAccessException(oc.aZ());

                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    // A blank or whitespace skinId falls back to the skin of the current profile's
                    // active interface.
                    if (string.IsNullOrWhiteSpace(skinId))
                        skinId = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().Skin;

                    // Looks up the skin in the global GlobalVars.Skins collection, so the change
                    // is visible to every user of that skin, not just the caller.
                    Environment.Skin skin = GlobalVars.Skins[skinId];
                    // Only keys that already exist in the skin are updated; unknown keys are
                    // ignored silently, and a null value is stored as null.
                    foreach (KeyValuePairs var in varValues)
                    {
                        if (skin.Variables.ContainsKey(var.Key))
                        {
                            skin.Variables[var.Key].VarValue = var.Value?.ToString();
                        }
                    }
                    // Returns true even if no received key matched a variable.
                    return true;
                }
                else
                {
                    throw new OBRIVIA.Exceptions.LocalizedException(oc.aZ(), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.ERROR);
                }
            }
            catch(Exception ex)
            {
                // Skin failures are logged as minor rather than critical.
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.minor,
                    oc.ar(),
                    oc.A(),
                    oc.A(),
                    oc.v(),
                    oc.az(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.A());

                if (ex.GetType().ToString() == oc.ac())
                {
                    throw new UnauthorizedAccessException(ex.Message);
                }

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Saves the cached variables of the given skin.
        /// </summary>
        /// <param name="skinId">The skin whose variables will be saved. If leaved empty, the skin from the currect user is used.</param>
        /// <returns>True if the operation is successful.</returns>
        public static bool SaveSkinCacheVars(string skinId = "")
        {
            try
            {
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner == false)
                    throw new System.UnauthorizedAccessException(oc.aZ());

                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    // Same fallback as SetSkinCacheVars, so both calls act on the same skin when
                    // no id is passed.
                    if (string.IsNullOrWhiteSpace(skinId))
                        skinId = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().Skin;
                    Environment.Skin skin = GlobalVars.Skins[skinId];

                    // Persists the skin's current in-memory variables through the configuration
                    // connection string and database type; its boolean result is returned
                    // unchanged.
                    return skin.updateCachedVars(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType);
                }
                else
                {
                    throw new OBRIVIA.Exceptions.LocalizedException(oc.aZ(), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.ERROR);
                }
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.minor,
                    oc.ar(),
                    oc.A(),
                    oc.A(),
                    oc.v(),
                    oc.BA(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.A());

                if (ex.GetType().ToString() == oc.ac())
                {
                    throw new UnauthorizedAccessException(ex.Message);
                }

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Reset the skin cache
        /// </summary>
        public static bool ResetSkinCacheVars()
        {
            try
            {
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner == false)
                {
                    // Resetting needs designer rights like the other skin operations.
                    throw new System.UnauthorizedAccessException(oc.Ba());
                }

                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    // Clears the object cache, the session cache and the report schemas, so skins,
                    // configuration and report schemas are all rebuilt on next use.
                    OBRIVIA.Caching.MyCache.Clear();
                    OBRIVIA.Web.MySession.Clear();
                    Reports.clearSchemas();
                    return true;
                }
                else
                {
                    throw new OBRIVIA.Exceptions.LocalizedException(oc.Ba(), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.ERROR);
                }
            }
            catch(Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.minor,
                    oc.ar(),
                    oc.A(),
                    oc.A(),
                    oc.v(),
                    oc.BB(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.A());

                if (ex.GetType().ToString() == oc.ac())
                {
                    throw new UnauthorizedAccessException(ex.Message);
                }

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        #endregion

        #region Searchs and Filters

        /// <summary>
        /// Returns the search criteria that match FindString for the current user and object; the
        /// errors it logs carry oc.BC() followed by the search text.
        /// </summary>
        public static BaseCollection SearchObjects(string FindString, bool EnableCount, string ObjectName)
        {
            try
            {
                // A null or empty object name is replaced by oc.A() before the lookup, and that
                // replaced value is also what gets logged.
                if (string.IsNullOrEmpty(ObjectName))
                {
                    ObjectName = oc.A();
                }

                BaseCollection RetCollection = Search.GetSearchCriterias(
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    FindString,
                    ObjectName);

                if (EnableCount)
                {
                    // Each value in the collection is cast to SearchCriteria, so a value of
                    // another type throws InvalidCastException; when EnableCount is true every
                    // criterion's Count is set to 0.
                    foreach (SearchCriteria Search in (from KeyValuePair<string, object> kv in RetCollection select (SearchCriteria)kv.Value))
                    {
                        Search.Count = 0;
                    }
                }

                return RetCollection;

            }
            catch (Exception ex)
            {
                // Search errors are logged as trivial, with the object name and the search text as
                // context.
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.trivial,
                    oc.ar(),
                    ObjectName,
                    oc.A(),
                    oc.v(),
                    oc.Bb(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.BC() + FindString);

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Returns the stored search criteria settings of the current user, as Search provides
        /// them.
        /// </summary>
        public static BaseCollection GetUserSearchSettings()
        {
            try
            {
                return Search.GetUserSearchCriteriaSettings(GlobalVars.ConfToken.UserSecurity.UserId);
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.trivial,
                    oc.ar(),
                    oc.A(),
                    oc.A(),
                    oc.v(),
                    oc.Bc(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.A());

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// The ordered pairs are converted into a DataTable so they can be passed to Search as one
        /// table-valued argument.
        /// </summary>
        public static bool SaveUserSearchSettingsOrder(KeyValuePairs[] OrderedObjects)
        {
            try
            {
                return Search.SaveUserSearchCriteriaOrder(
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    SQLUtilities.ArrayToDatatable(OrderedObjects));
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.trivial,
                    oc.ar(),
                    oc.A(),
                    oc.A(),
                    oc.v(),
                    oc.BD(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.A());

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Stores whether search SearchId is checked for the current user; the result comes
        /// straight from Search.
        /// </summary>
        public static bool SaveUserSearchSettingsCheck(string SearchId, bool Checked)
        {
            try
            {
                return Search.SaveUserSearchCriteriaCheck(
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    SearchId,
                    Checked);
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.trivial,
                    oc.ar(),
                    oc.A(),
                    oc.A(),
                    oc.v(),
                    oc.Bd(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.A());

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        #endregion
        #region Object Settings

        /// <summary>
        /// Returns false without any configuration lookup when either name is null or empty;
        /// otherwise the first object's settings decide.
        /// </summary>
        public static bool AreParents(string ObjectName1, string ObjectName2)
        {
            try
            {
                if (string.IsNullOrEmpty(ObjectName1) || (string.IsNullOrEmpty(ObjectName2)))
                {
                    return false;
                }

                return GlobalVars.ConfToken.ObjectsConfiguration[ObjectName1].AreParents(ObjectName2);
            }
            catch (Exception ex)
            {
                // Errors are wrapped without logging, unlike most methods here.
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Returns the properties and related objects of an object for the designer.
        /// </summary>
        public static ObjRelatedHelper getRelatedObjetsAndProps(string ObjectName)
        {
            try
            {
                ObjRelatedHelper RetObjRelatedHelper = new ObjRelatedHelper();

                ObjectSettings objSettings = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName];

                // A collection object is replaced by the settings of its DefaultChild, one level
                // only, so the result describes the child items.
                if (objSettings.IsCollection)
                {
                    objSettings = GlobalVars.ConfToken.ObjectsConfiguration[objSettings.DefaultChild];
                }

                RetObjRelatedHelper.Properties = objSettings.PropertiesWithDefinition;
                RetObjRelatedHelper.RelatedObjects = objSettings.RelatedObjects;

                return RetObjRelatedHelper;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.trivial,
                    oc.ar(),
                    ObjectName,
                    oc.A(),
                    oc.v(),
                    oc.BE(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.A());

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        #endregion

        #region Object Views

        /// <summary>
        /// Returns the settings of the named view or of the default view, or the boolean false when
        /// none is found, so callers must check which type they received.
        /// </summary>
        public static object GetView(string ObjectName, string ViewName)
        {
            try
            {
                ObjectDataViewSettings TheView = null;

                // A blank ViewName picks the first view marked IsDefault in the order
                // DataViews.Values yields them.
                if (string.IsNullOrWhiteSpace(ViewName))
                {
                    foreach(ObjectDataViewSettings view in GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DataViews.Values)
                    {
                        if (view.IsDefault)
                        {
                            TheView = view;
                            break;
                        }
                    }
                }
                else if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DataViews.Contains(ViewName))
                {
                    TheView = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DataViews[ViewName];
                }

                if (TheView != null)
                {
                    return TheView;
                }

                return false;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.trivial,
                    oc.ar(),
                    ObjectName,
                    oc.A(),
                    oc.v(),
                    oc.Be(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.BF() + ViewName);

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Returns the object's saved filters together with two lookup lists read from a single
        /// stored procedure call.
        /// </summary>
        public static FilterManagerHelper GetFilters(string ObjectName)
        {
            try
            {
                FilterManagerHelper RetFilterManHelper = new FilterManagerHelper();

                DataManager data = new DataManager(
                    GlobalVars.ConfToken.UserSecurity.ConnectionStrings[oc.v()]);
                DataSet TheSet = new DataSet();
                // Stored procedure oc.Bf() runs without parameters; oc.BG() is passed as the extra
                // argument of ExecuteStoredResult, and the two tables are read from TheSet by name
                // below.
                data.ExecuteStoredResult(oc.Bf(), new BaseCollection(), ref TheSet, oc.BG());

                // With no object name an empty filter collection is returned, but the type lists
                // are still loaded.
                if (string.IsNullOrEmpty(ObjectName))
                {
                    RetFilterManHelper.Filters = new SearchSettingsCollection();
                }
                else
                {
                    RetFilterManHelper.Filters = List.LoadFilters(ObjectName);
                }

                // The tables named oc.Bg() and oc.BH() in the result set become Types and
                // FilterTypes respectively.
                RetFilterManHelper.Types = SQLUtilities.DataTableToList(TheSet.Tables[oc.Bg()], GlobalVars.ConfToken);
                RetFilterManHelper.FilterTypes = SQLUtilities.DataTableToList(TheSet.Tables[oc.BH()], GlobalVars.ConfToken);

                return RetFilterManHelper;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.trivial,
                    oc.ar(),
                    ObjectName,
                    oc.A(),
                    oc.v(),
                    oc.Bh(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.A());

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Saves a filter through stored procedure oc.Bl(), reloads the object's search settings
        /// and returns the value held under the oc.Bi() parameter afterwards.
        /// </summary>
        public static string saveFilter(string SearchId,
            string FilterName,
            string ObjectName,
            string Type,
            bool Generic,
            FilterSaveHelper[] Properties)
        {
            try
            {
                DataManager data = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[oc.v()]);
                BaseCollection ParamCol = new BaseCollection();
                string ActualObjectName = ObjectName;

                // When the lowercased SearchId contains oc.BI(), DBNull is sent in place of the
                // id; otherwise the id itself is sent.
                if (SearchId.ToLower().Contains(oc.BI()))
                {
                    ParamCol.Add(oc.Bi(), DBNull.Value);
                }
                else
                {
                    ParamCol.Add(oc.Bi(), SearchId);
                }
                ParamCol.Add(oc.BJ(), FilterName);
                ParamCol.Add(oc.Bj(), ObjectName);
                ParamCol.Add(oc.BK(), Type);
                ParamCol.Add(oc.Bk(), Generic);
                // The current user's id is always sent with the filter.
                ParamCol.Add(oc.aG(), GlobalVars.ConfToken.UserSecurity.UserId);
                // The chosen properties travel to the procedure as one DataTable built from the
                // array.
                ParamCol.Add(oc.BL(), SQLUtilities.ArrayToDatatable(Properties));

                // The procedure receives the name as given, but a collection object's reload is
                // done for its DefaultChild, where the search settings live.
                if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    ActualObjectName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                }

                if (data.ExecuteStored(oc.Bl(), ParamCol))
                {
                    // The reload and the SearchSettings call run only after the procedure
                    // succeeds, so a failed save leaves the cached settings untouched.
                    GlobalVars.ConfToken.ObjectsConfiguration.Reload(ActualObjectName, ObjectSettings.eReloadType.search);

                    GlobalVars.ConfToken.ObjectsConfiguration[ActualObjectName].SearchSettings();

                    // Reads the collection after the call; if that entry still holds DBNull.Value,
                    // the result is an empty string.
                    return ParamCol[oc.Bi()].ToString();
                }
                else
                {
                    throw data.LastException;
                }
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.trivial,
                    oc.ar(),
                    ObjectName,
                    oc.A(),
                    oc.v(),
                    oc.BM(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.Bm() + FilterName);

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Tests the SQL for a data view and either saves it or returns it, depending on Mode.
        /// Blank SQL is first generated from Properties by getSqlFromProps. A blank Mode, oc.Bn()
        /// or oc.BO() saves the view through oc.Bq() and returns the reloaded view settings; any
        /// other Mode returns the SQL text without saving.
        /// </summary>
        public static object saveView(string ObjectName, string ViewName, string Mode, FilterSaveHelper[] Properties, string SQL)
        {
            try
            {
                // Saving views needs designer rights; the catch block keeps the
                // UnauthorizedAccessException type.
                if(GlobalVars.ConfToken.UserSecurity.IsDesigner == false)
                {
                    throw new System.UnauthorizedAccessException(oc.BN());
                }

                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    DataManager data = new DataManager(
                        GlobalVars.ConfToken.UserSecurity.ConnectionStrings[oc.v()]);
                    BaseCollection ParamCol = new BaseCollection();

                    if (string.IsNullOrWhiteSpace(SQL))
                    {
                        // When the caller sends no SQL it is generated from the property list, so
                        // Properties must then contain the fields to show.
                        SQL = getSqlFromProps(ObjectName, Properties);
                    }

                    // testView returns true or throws, so a failing query leaves through the catch
                    // block rather than skipping this branch.
                    if (testView(ObjectName, SQL))
                    {
                        if (string.IsNullOrWhiteSpace(Mode) || Mode == oc.Bn() || Mode == oc.BO())
                        {
                            ParamCol.Add(oc.Bj(), ObjectName);
                            // ViewName is sent under both oc.Bo() and oc.BP().
                            ParamCol.Add(oc.Bo(), ViewName);
                            ParamCol.Add(oc.BP(), ViewName);
                            ParamCol.Add(oc.Bp(), SQL);
                            // The property table is sent only when properties were given, so a
                            // hand-written SQL view can be saved without them.
                            if (Properties != null)
                            {
                                ParamCol.Add(oc.BQ(), SQLUtilities.ArrayToDatatable(Properties));
                            }

                            if (data.ExecuteStored(oc.Bq(), ParamCol))
                            {
                                // The datagrid settings are reloaded before DataViews is read, so
                                // the returned view reflects what was just stored.
                                GlobalVars.ConfToken.ObjectsConfiguration.Reload(ObjectName, ObjectSettings.eReloadType.datagrid);

                                return GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DataViews[ViewName];
                            }
                            else
                            {
                                throw data.LastException;
                            }
                        }
                        else
                        {
                            // Any other Mode returns the tested SQL without storing anything.
                            return SQL;
                        }
                    }
                }
                else
                {
                    throw new OBRIVIA.Exceptions.LocalizedException(oc.BN(), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.ERROR);
                }

            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.trivial,
                    oc.ar(),
                    ObjectName,
                    oc.A(),
                    oc.v(),
                    oc.BR(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.BF() + ViewName);

                if (ex.GetType().ToString() == oc.ac())
                {
                    throw new UnauthorizedAccessException(ex.Message);
                }

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }

            return null;
        }
        /// <summary>
        /// Returns true when testView accepts the SQL; otherwise it logs the failure with the SQL
        /// text and throws a wrapped exception, so it never returns false.
        /// </summary>
        public static bool validateView(string ObjectName, string SQL)
        {
            try
            {
                testView(ObjectName, SQL);

                return true;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.minor,
                    oc.ar(),
                    ObjectName,
                    oc.A(),
                    oc.v(),
                    oc.Br(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.BS() + SQL);

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Runs the SQL on the object's own connection and checks that its result contains every
        /// key field of the object. Returns true or throws, never false, and has no try/catch of
        /// its own, so saveView and validateView do the logging and wrapping.
        /// </summary>
        public static bool testView(string ObjectName, string SQL)
        {
            DataManager data = new DataManager(
                GlobalVars.ConfToken.UserSecurity.ConnectionStrings[GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].ConnStringId]);

            // Only SQL containing oc.Bs() is passed to ParseDefaultVars, which substitutes the
            // current user's default variables before the test.
            if (SQL.Contains(oc.Bs()))
            {
                SQL = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(SQL);
            }

            DataTable testTable = new DataTable();

            // TestSql fills testTable with the result's columns; a false result rethrows the
            // DataManager's LastException.
            if (data.TestSql(SQL, ref testTable))
            {
                foreach (FieldSettings key in GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Keys.Values)
                {
                    // Each key field must appear by name among the result columns; the first
                    // missing one throws with oc.BT() and that field name.
                    if (!testTable.Columns.Contains(key.FieldName))
                    {
                        throw new LocalizedException(oc.BT(), key.FieldName);
                    }
                }

                return true;
            }
            else
            {
                throw data.LastException;
            }
        }

        /// <summary>
        /// Builds the SELECT text for a view from the chosen properties: the object's key fields
        /// come first, then one column per property under its label. Properties reached through
        /// related objects add joins along their path, and lookup-style properties add a subquery
        /// join. Duplicate labels are rejected, and any failure is rethrown wrapped with oc.be()
        /// and the object name.
        /// </summary>
        public static string getSqlFromProps(string ObjectName, FilterSaveHelper[] Properties)
        {
            try
            {
                string RetSql = oc.A();

                StringBuilder Fields = new StringBuilder();
                StringBuilder Joins = new StringBuilder();

                // Prefix for the subquery aliases; combined with JoinsCount, the first lookup join
                // gets StrResult + "1", the next StrResult + "2", and so on.
                string StrResult = oc.Bt();
                ObjectSettings objectSetting = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName];
                // Remembers which parent-son joins were already written, so a path shared by
                // several properties adds its join only once.
                ArrayList LoadedJoins = new ArrayList();
                int JoinsCount = 1;
                List<String> FieldsLabels = new List<string>();

                // This DataManager is used only for its quote characters and QuoteName, so the
                // generated SQL uses the quoting of the object's database.
                DataManager db = new DataManager(objectSetting.ConnStringId);

                // Seeded with the root object name; the checks below look up parent-son pair keys.
                LoadedJoins.Add(ObjectName);

                //Agregar llaves primarias
                foreach (FieldSettings Key in objectSetting.Keys.Values)
                {
                    // A separator is added only between fields, never before the first one.
                    if (!string.IsNullOrEmpty(Fields.ToString()))
                    {
                        Fields.Append(oc.BU());
                    }

                    Fields.Append(string.Format(db.OpenQuote + oc.Bu() + db.CloseQuote + oc.BV() + db.OpenQuote + oc.Bv() + db.CloseQuote,
                        Key.TableName,
                        Key.FieldName));

                    // Key field names count as taken labels, so a property may not be labelled
                    // like a key column.
                    FieldsLabels.Add(Key.FieldName);
                }

                foreach (FilterSaveHelper helper in Properties)
                {
                    // A second use of the same label throws with oc.BW() and that label, since two
                    // result columns would share one name.
                    if (FieldsLabels.Contains(helper.Label))
                    {
                        throw new LocalizedException(oc.BW(), helper.Label);
                    }

                    if (helper.ObjectPath.Contains(oc.Bw()))
                    {
                        // The path is split on '|' into consecutive pairs: a path "A|B|C" produces
                        // joins for (A, B) and then (B, C).
                        string[] ObjectsPath = helper.ObjectPath.ToString().Split('|');
                        OBRIVIA.Objects.Settings.ObjectSettings previusObject;
                        OBRIVIA.Objects.Settings.ObjectSettings currentObject;
                        StringBuilder JoinString;
                        string customTable;

                        for (int i = 0; i < ObjectsPath.Length - 1; i++)
                        {
                            string parent = ObjectsPath[i];
                            string son = ObjectsPath[i + 1];
                            // The pair key combines parent, oc.Bw() and son, and it is what
                            // LoadedJoins stores and checks.
                            string objOper = parent + oc.Bw() + son;

                            if (!LoadedJoins.Contains(objOper))
                            {
                                currentObject = GlobalVars.ConfToken.ObjectsConfiguration[son];
                                previusObject = GlobalVars.ConfToken.ObjectsConfiguration[parent];
                                JoinString = new StringBuilder();
                                // customTable is set to oc.A() here and is not changed afterwards,
                                // so the joins below use currentObject.TableName.
                                customTable = oc.A();

                                // The join condition comes from the parent's relation to the son's
                                // ParentName; its '|'-separated parts are pairs of the form
                                // left=right.
                                string[] JoinFields = previusObject.RelatedObjects[currentObject.ParentName].Relation.Split('|');
                                foreach (string JoinField in JoinFields)
                                {
                                    if (!string.IsNullOrEmpty(JoinString.ToString()))
                                    {
                                        JoinString.Append(oc.BX());
                                    }

                                    // A side that starts with oc.aO() is used as written;
                                    // otherwise the left side is quoted against the parent's table
                                    // and the right side against the son property's own table.
                                    string JoinField1 = JoinField.Split('=')[0].StartsWith(oc.aO()) ? JoinField.Split('=')[0]
                                        : db.QuoteName(previusObject.TableName, JoinField.Split('=')[0], previusObject.Schema, previusObject.ConnStringId);

                                    string JoinField2 = JoinField.Split('=')[1].StartsWith(oc.aO()) ? JoinField.Split('=')[1]
                                        : db.QuoteName(currentObject.Properties[JoinField.Split('=')[1]].TableName, JoinField.Split('=')[1], currentObject.Schema, currentObject.ConnStringId);

                                    JoinString.Append(oc.Bx() + JoinField1 + oc.BY() + JoinField2);
                                }
                                // Writes the son table's join with its combined conditions, then
                                // any additional joins that Search adds for that object.
                                Joins.Append(string.Format(oc.By(), db.QuoteName(string.IsNullOrEmpty(customTable) ? currentObject.TableName : customTable, currentObject.Schema, currentObject.ConnStringId), JoinString.ToString()) + oc.BZ());
                                Joins.Append(Search.getAditionalJoins(string.IsNullOrEmpty(customTable) ? currentObject.TableName : customTable, currentObject, db));
                                LoadedJoins.Add(objOper);
                            }

                        }
                    }

                    ObjectProperty property = GlobalVars.ConfToken.ObjectsConfiguration[helper.ObjectName].Properties[helper.PropertyName];

                    string table1 = GlobalVars.ConfToken.ObjectsConfiguration[helper.ObjectName].TableName;
                    // When the control type is oc.Bz() or oc.bA() and the display field differs
                    // from the value field, the shown value must come from the property's own
                    // query, so a subquery join is added and the display field is selected from
                    // it.
                    if ((property.ControlType == oc.Bz() || property.ControlType == oc.bA()) && property.SQLDisplayField != property.SQLValueField)
                    {
                        table1 = StrResult + JoinsCount.ToString();

                        // The property's query, with its ORDER BY removed by RemoveOrderBy,
                        // becomes a subquery named table1 and is joined on its value field against
                        // the property's column.
                        string joinCmd = string.Format(oc.ba() + db.QuoteName(oc.Bv()) + oc.bB() + db.QuoteName(oc.Bv()) + oc.BV() + db.QuoteName(oc.bb()) + oc.BY() + db.QuoteName(oc.bC()) + oc.BV() + db.QuoteName(oc.bc()) + oc.Bx(),
                            SQLUtilities.RemoveOrderBy(property._SQlSentence),
                            table1,
                            property.SQLValueField,
                            property.TableName,
                            property.Name);

                        Joins.Append(joinCmd);

                        //Where extra
                        if (!string.IsNullOrEmpty(property.WhereSentence))
                        {
                            // Extra conditions are '|'-separated pairs a=b; each compares column a
                            // of the subquery with column b of the property's table.
                            string[] whereExtra = property.WhereSentence.Split('|');
                            foreach (string extra in whereExtra)
                            {
                                Joins.Append(string.Format(oc.bD() + db.OpenQuote + oc.Bu() + db.CloseQuote + oc.BV() + db.OpenQuote + oc.Bv() + db.CloseQuote + oc.BY() + db.OpenQuote + oc.bb() + db.CloseQuote + oc.BV() + db.OpenQuote + oc.bC() + db.CloseQuote + oc.Bx(),
                                                      table1,
                                                      extra.Split('=')[0],
                                                      property.TableName,
                                                      extra.Split('=')[1]));
                            }
                        }

                        Joins.Append(oc.BZ());

                        if (!string.IsNullOrEmpty(Fields.ToString()))
                        {
                            Fields.Append(oc.BU());
                        }
                        Fields.Append(string.Format(db.OpenQuote + oc.Bu() + db.CloseQuote + oc.BV() + db.OpenQuote + oc.Bv() + db.CloseQuote + oc.bd() + db.OpenQuote + oc.bb() + db.CloseQuote,
                                                   table1,
                                                   property.SQLDisplayField,
                                                   helper.Label));
                        // The counter only advances for lookup properties, so each subquery alias
                        // stays unique within the statement.
                        JoinsCount++;
                    }
                    else
                    {
                        // Plain properties are selected directly from their own table and renamed
                        // to the label.
                        if (!OBRIVIA.Utilities.General.Util.IsBlank(Fields.ToString()))
                        {
                            Fields.Append(oc.BU());
                        }

                        Fields.Append(string.Format(db.OpenQuote + oc.Bu() + db.CloseQuote + oc.BV() + db.OpenQuote + oc.Bv() + db.CloseQuote + oc.bd() + db.OpenQuote + oc.bb() + db.CloseQuote,
                                                   GlobalVars.ConfToken.ObjectsConfiguration[helper.ObjectName].Properties[helper.PropertyName].TableName,
                                                   helper.PropertyName,
                                                   helper.Label));
                    }
                    
                    FieldsLabels.Add(helper.Label);
                }

                // Final text: template oc.bE() filled with the field list and the quoted main
                // table, then the main object's additional joins, then the property joins.
                RetSql = RetSql + string.Format(oc.bE(),
                          Fields.ToString(),
                          db.QuoteName(objectSetting.TableName, objectSetting.Schema, oc.A()))
                          + oc.BZ();

                RetSql = RetSql + Search.getAditionalJoins(objectSetting.TableName, objectSetting, db);

                RetSql = RetSql + Joins.ToString() + oc.BZ();
                
                return RetSql;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex,
                    oc.be(),
                    ObjectName);
            }
        }

        /// <summary>
        /// Applies each revised change with one SQL statement per item, then calls stored procedure
        /// oc.bJ() with the version and false. Items whose Revised flag is false are skipped. Each
        /// item is executed separately, so the items before a failing one have already been sent
        /// when the error is thrown.
        /// </summary>
        public static bool UpdateChanges(string version, List<VersionPendingChangeHelper> changes)
        {
            try
            {
                // Applying changes needs designer rights.
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner == false)
                {
                    throw new System.UnauthorizedAccessException(oc.bF());
                }

                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    DataManager data = new DataManager(
                        GlobalVars.ConfToken.UserSecurity.ConnectionStrings[oc.v()]);

                    foreach(VersionPendingChangeHelper item in changes)
                    {
                        if (item.Revised)
                        {
                            string sql = oc.bf();
                            List<DbParameter> parameter = new List<DbParameter>();
                            
                            // ActionId is sent as an Int parameter, using the numeric value of
                            // eDifferenceActionType.
                            parameter.Add(new System.Data.SqlClient.SqlParameter(oc.bG(), System.Data.SqlDbType.Int) { Value = item.ActionId });

                            object value = DBNull.Value;

                            // ManualValue is sent only for ApplyManualValue; for the other actions
                            // the value parameter is DBNull.
                            if(item.ActionId == eDifferenceActionType.ApplyManualValue)
                            {
                                value = item.ManualValue;
                            }

                            // A size of -1 makes the NVarChar parameter unbounded, so manual
                            // values of any length fit; DifId is limited to 50 characters.
                            parameter.Add(new System.Data.SqlClient.SqlParameter(oc.bg(), System.Data.SqlDbType.NVarChar, -1) { Value = value });
                            parameter.Add(new System.Data.SqlClient.SqlParameter(oc.bH(), System.Data.SqlDbType.NVarChar, 50) { Value = item.DifId });

                            // Zero affected rows counts as failure and stops the loop with
                            // InvalidOperationException, whose text ends with the DataManager's
                            // LastException.
                            if (data.ExecuteSql(sql, parameter) <= 0)
                            {
                                throw new InvalidOperationException(oc.bh() + data.LastException.ToString());
                            }
                        }
                    }

                    BaseCollection parameters = new BaseCollection();
                    parameters.Add(oc.bI(), version);
                    parameters.Add(oc.bi(), false);

                    // The stored procedure runs only after every revised item has been applied.
                    if (data.ExecuteStored(oc.bJ(), parameters))
                    {
                        return true;
                    }
                    else
                    {
                        throw data.LastException;
                    }
                }
                else
                {
                    throw new OBRIVIA.Exceptions.LocalizedException(oc.bF(), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.ERROR);
                }
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex,
                    Sentinel.eErrorSeverity.minor,
                    oc.ar(),
                    oc.A(),
                    oc.A(),
                    oc.v(),
                    oc.bj(),
                    GlobalVars.ConfToken.UserSecurity.UserName,
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    oc.bK() + version);

                if (ex.GetType().ToString() == oc.ac())
                {
                    throw new UnauthorizedAccessException(ex.Message);
                }

                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        /// <summary>
        /// Returns the changes awaiting review for a version, or null, not an empty list, when the
        /// procedure yields no result tables or an empty oc.bl() table.
        /// </summary>
        public static List<VersionPendingChangeHelper> GetPendingReviewChanges(string version)
        {
            try
            {
                DataManager data = new DataManager(
                    GlobalVars.ConfToken.UserSecurity.ConnectionStrings[oc.v()]);

                BaseCollection parameters = new BaseCollection();
                parameters.Add(oc.bk(), version);

                DataSet ResultDataSet = new DataSet();
                // The result table is named oc.bl() by the extra argument, and the same name is
                // used to read it back.
                data.ExecuteStoredResult(oc.bL(), parameters, ref ResultDataSet, oc.bl());

                if (ResultDataSet.Tables.Count == 0 || ResultDataSet.Tables[oc.bl()].Rows.Count == 0)
                {
                    return null;
                }

                return SQLUtilities.DataTableToTypedList<VersionPendingChangeHelper>(ResultDataSet.Tables[oc.bl()]);
            }
            catch (Exception ex)
            {
                // Errors are not logged here; they become InvalidOperationException whose message
                // is oc.bM() followed by the original message.
                throw new InvalidOperationException(oc.bM() + ex.Message);
            }
        }
        #endregion

        #region Connections

        /// <summary>
        /// Reply of IsConnectionAlive; maintenanceMode stays null when no maintenance setting
        /// exists.
        /// </summary>
        public class ConnectionHelper
        {
            public string maintenanceMode;
        }

        /// <summary>
        /// Indicate if the connection is alive
        /// </summary>
        /// <returns>The connection state with the maintenance mode, if any</returns>
        public static ConnectionHelper IsConnectionAlive()
        {
            // Opens no database connection; it returns the app setting oc.bm() as maintenanceMode
            // when that key is present.
            try
            {
                ConnectionHelper result = new ConnectionHelper();

                if(Config.AppSettings.ContainsKey(oc.bm()))
                {
                    result.maintenanceMode = Config.AppSettings[oc.bm()].Value;
                }

                return result;
            }
            catch(Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
        }

        #endregion
        #region targetBlank

        /// <summary>
        /// Process-wide list shared by every request and user; IsObserverModule reads and changes
        /// it only while holding observersLock.
        /// </summary>
        public static List<moduleObserver> observersUsers { get; set; } = new List<moduleObserver>();

        /// <summary>
        /// Private lock object used only by IsObserverModule to serialize access to observersUsers.
        /// </summary>
        private static readonly object observersLock = new object();

        /// <summary>
        /// One entry per user, module, object and where-text combination; lastView records the most
        /// recent call for that combination.
        /// </summary>
        public class moduleObserver
        {
            public string userId { get; set; }
            public string userName { get; set; }
            public string moduleName { get; set; }
            public string objectName { get; set; }
            public string objectWhere { get; set; }
            public DateTime lastView { get; set; }
        }

        /// <summary>
        /// Verify if a user has the same module and item loaded in diferent browser tabs 
        /// </summary>
        public static List<moduleObserver> IsObserverModule(string UserId, string ModuleName, string ObjectName, string ObjectWhere)
        {
            // Opened before the try so that finally can close it on every path, including when the
            // name lookup fails.
            DataManager Data = new DataManager(oc.v());
            try
            {
                // Captured once, so the insert, the refresh and the expiry check all compare
                // against the same instant.
                DateTime CurrentTime = DateTime.Now;
                List<moduleObserver> FoundItems = new List<moduleObserver>();

                // The user name is read before the lock is taken, so the database call does not
                // hold up other callers; single quotes in UserId are doubled inside the oc.bN()
                // query.
                String UserName = Data.GetValue(string.Format(oc.bN(), UserId?.Replace("'", "''")), null).ToString();

                lock (observersLock)
                {
                    // Entries match when all four values are equal, compared as ordinal,
                    // case-sensitive strings; a new combination is only added, and expiry runs
                    // only when an existing one is refreshed.
                    if (!observersUsers.Exists(delegate (moduleObserver moduleUsr) { return (moduleUsr.userId == UserId && moduleUsr.moduleName == ModuleName && moduleUsr.objectName == ObjectName && moduleUsr.objectWhere == ObjectWhere); }))
                    {
                        //Insert Observer User
                        observersUsers.Add(
                            new moduleObserver()
                            {
                                userId = UserId,
                                userName = UserName,
                                moduleName = ModuleName,
                                objectName = ObjectName,
                                objectWhere = ObjectWhere,
                                lastView = CurrentTime
                            });
                    }
                    else
                    {
                        //Update last view
                        if (observersUsers.Find(delegate (moduleObserver moduleUsr) { return (moduleUsr.moduleName == ModuleName && moduleUsr.objectName == ObjectName && moduleUsr.objectWhere == ObjectWhere && moduleUsr.userId == UserId); }) != null)
                        {
                            (observersUsers.Find(delegate (moduleObserver moduleUsr) { return (moduleUsr.moduleName == ModuleName && moduleUsr.objectName == ObjectName && moduleUsr.objectWhere == ObjectWhere && moduleUsr.userId == UserId); })).lastView = CurrentTime;
                        }

                        //Clear last views
                        FoundItems = observersUsers.FindAll(delegate (moduleObserver moduleUsr) { return (moduleUsr.lastView.AddSeconds(4) < CurrentTime); });
                        // Entries idle for more than 4 seconds are removed: with lastView at 100
                        // s, a call at 105 s removes it, while a call at 104 s keeps it; the
                        // refreshed entry itself is never removed because its lastView equals
                        // CurrentTime.
                        if (FoundItems.Count > 0)
                        {
                            foreach (moduleObserver moduleObs in FoundItems)
                            {
                                observersUsers.Remove(moduleObs);
                            }
                        }
                    }

                    // Returns a new list built under the lock, so callers can enumerate it without
                    // locking; the moduleObserver objects inside are the same shared instances.
                    return new List<moduleObserver>(observersUsers);
                }
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.ERROR);
            }
            finally
            {
                if (Data != null)
                {
                    Data.Close();
                }
            }
        }

        #endregion

        #region Helpers

        /// <summary>
        /// One column of a table; GetDBSchema fills it from the schema script, while
        /// GetSubqueriesColumns sets only the name, type, nullability and table, leaving the key
        /// flags false.
        /// </summary>
        [Serializable]
        public class DbSchemaColumn
        {
            public string TableName { get; set; }
            public string ColumnName { get; set; }
            public string DataType { get; set; }
            public bool CanBeNull { get; set; }
            public bool IsForeignKey { get; set; }
            public bool IsPrimaryKey { get; set; }
        }

        /// <summary>
        /// Deserialized from JSON by GetSubqueriesColumns: Query is the input, Columns receives the
        /// tested result columns, and TableAlias becomes each column's TableName.
        /// </summary>
        [Serializable]
        public class SubqueryData
        {
            public string Name { get; set; }
            public string TableAlias { get; set; }
            public string DataConnection { get; set; }
            public List<DbSchemaColumn> Columns { get; set; }
            public string Query { get; set; }
        }

        /// <summary>
        /// Result of getRelatedObjetsAndProps, describing the child object when a collection was
        /// asked for.
        /// </summary>
        [Serializable]
        public class ObjRelatedHelper
        {
            public ObjectRelationsSettingsCollection RelatedObjects { get; set; }
            public ObjectPropertyCollection Properties { get; set; }
        }

        /// <summary>
        /// Result of GetFilters: the object's saved filters plus the two lookup lists read from one
        /// stored procedure call.
        /// </summary>
        [Serializable]
        public class FilterManagerHelper
        {
            public SearchSettingsCollection Filters { get; set; }
            public List<BaseCollection> Types { get; set; }
            public List<BaseCollection> FilterTypes { get; set; }
        }

        /// <summary>
        /// One chosen property of a filter or view; getSqlFromProps reads ObjectName, PropertyName,
        /// ObjectPath and Label, and saveFilter and saveView also send whole arrays of it as a
        /// DataTable.
        /// </summary>
        [Serializable]
        public class FilterSaveHelper
        {
            public string ObjectName { get; set; }
            public string PropertyName { get; set; }
            public string ObjectPath { get; set; }
            public int Size { get; set; }
            public int Order { get; set; }
            public string Label { get; set; }
            public string PropertySearchType { get; set; }
        }

        /// <summary>
        /// A pending difference returned by GetPendingReviewChanges and sent back to UpdateChanges,
        /// which reads DifId, ActionId, ManualValue and Revised.
        /// </summary>
        [Serializable]
        public class VersionPendingChangeHelper
        {
            public string DifId { get; set; }
            public string TableName { get; set; }
            public string FieldName { get; set; }
            public string RowKey { get; set; }
            public string OldValue { get; set; }
            public string UserValue { get; set; }
            public string NewValue { get; set; }
            public string ManualValue { get; set; }
            public eDifferenceActionType ActionId { get; set; }
            public bool Revised { get; set; }
        }

        [Serializable]
        public class UpdateHelper
        {
            public int CurrentStatus { get; set; }
            public int CurrentState { get; set; }
            public string ErrorMessage { get; set; }
            public int Progress { get; set; }
            public string StatusText { get; set; }
        }

        /// <summary>
        /// Stored as int, and UpdateChanges sends that number as an Int parameter; only
        /// ApplyManualValue causes ManualValue to be sent.
        /// </summary>
        public enum eDifferenceActionType : int
        {
            ApplyVersionValue = 0,
            ApplyUserValue = 1,
            ApplyManualValue = 2,
        }

        #endregion
    }
}
