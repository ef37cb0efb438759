/*
 * Builds calendar data for a module's scheduler in two stages. GetSchedulerConfig loads the
 * module's scheduler record and a SQL view of its calendars, and for each view row returns the
 * object, date, color and description fields together with that object's table, key fields and
 * permissions. GetSchedulerViewConfig takes that array back and, for each entry, calls
 * ShowCalendar. ShowCalendar queries the object's rows between Start and End and appends one event
 * per row to a single growing array. The config call therefore has to run first. In the final
 * array, each calendar's events follow those of the calendar before it.
 */
using OBRIVIA.Data;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;
using System;
using System.Collections.Generic;
using System.Data;

namespace OBRIVIA.UI
{
    public class SchedulerView
    {
        #region SchedulerView
        #region Serialized Classes
        /// <summary>
        /// One calendar source as read by GetSchedulerConfig. PageType, Target and the two click
        /// values are copied from the shared scheduler record, so every entry from one call carries
        /// the same values for them.
        /// </summary>
        [Serializable]
        public class SchedulerConfigResult
        {
            public string ObjectName { get; set; }
            public string ViewName { get; set; }
            public string StartDateField { get; set; }
            public string ColorField { get; set; }
            public string DescripTemplate { get; set; }
            public bool CanView { get; set; }
            public bool CanEdit { get; set; }
            public bool CanInsert { get; set; }
            public string Icon { get; set; }
            public string Table { get; set; }
            /// <summary>
            /// Names of the object's key fields, in KeyCollection order. ShowCalendar reads each
            /// row's values for these names into the event's id.
            /// </summary>
            public List<string> Key { get; set; }
            public string PageType { get; set; }
            public string Target { get; set; }
            public string OnClickJS { get; set; }
            public string OnClickDayJS { get; set; }
        }

        /// <summary>
        /// One calendar event built by ShowCalendar from a single data row. Only id, Row, Date and
        /// color depend on the row; the other fields come from the calendar's config entry.
        /// </summary>
        [Serializable]
        public class SchedulerViewResult
        {

            public string calendar;
            /// <summary>
            /// The row's values for the key fields, matched by position with key.
            /// </summary>
            public List<string> id;
            /// <summary>
            /// The same list instance as the config entry's Key, shared by every event from that
            /// calendar.
            /// </summary>
            public List<string> key;
            public string table;
            /// <summary>
            /// Computed from the description template alone, without the row.
            /// </summary>
            public string eventName;
            public BaseCollection Row;
            /// <summary>
            /// The row's date field, parsed and then reformatted with the format from nu.oc.eC().
            /// </summary>
            public string Date;
            public string color;
            public string pageType;
            public string target;
            public bool canView;
            public bool canEdit;
            public string OnClickJS;
            public string OnClickDayJS;
        }
        #endregion


        /// <summary>
        /// Returns one config entry per row of the module's scheduler view, in row order. An empty
        /// view gives an empty array, not null. Any exception raised inside is wrapped in a
        /// critical LocalizedException.
        /// </summary>
        public static SchedulerView.SchedulerConfigResult[] GetSchedulerConfig(string ModuleName)
        {
            #region Initializing Variables
            try
            {
                ModuleDefinition md = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName);
                // The module's scheduler record, loaded with a filter built around
                // md.SchedulerName. It supplies the page type, target and click values shared by
                // all entries.
                EntityObject scheduler = new EntityObject(
                        nu.oc.Kb(), nu.oc.KC() + md.SchedulerName.ToString() + nu.oc.aO(),
                        GlobalVars.ConfToken);

                string vName = nu.oc.A();
                // i is both the number of entries so far and the index where the next entry goes.
                int i = 0;

                SchedulerView.SchedulerConfigResult[] result = new SchedulerView.SchedulerConfigResult[0];

                // The view query is a fixed prefix, then the scheduler name, then a fixed suffix.
                string SQLView = nu.oc.kC() + md.SchedulerName.ToString()
                        + nu.oc.aO();

                string PageType = scheduler[nu.oc.Kl()].ToString();
                string Target = scheduler[nu.oc.KM()].ToString();

                // Page type and target fall back to fixed values when the record's fields equal
                // the nu.oc.A() value, so entries do not carry that value.
                if (PageType == nu.oc.A())
                {
                    PageType = nu.oc.cC();
                }
                if (Target == nu.oc.A())
                {
                    Target = nu.oc.KO();
                }

               // The view is read through the connection from nu.oc.v(), not through a module
               // connection.
               DataManager dm = new DataManager(
                       nu.oc.v());

                foreach (DataRow dr in dm.DataTable(SQLView).Rows)
                {
                    #region Get the key of the object
                    // A fresh list is made per row, so no two entries share a key list.
                    List<string> key = new List<string>();
                    #endregion

                    #region Assign the values in the result
                    string objName = dr[nu.oc.Bj()].ToString();
                    string viewName = dr[nu.oc.Bo()].ToString();
                    string startDateField = dr[nu.oc.Kp()].ToString();
                    string colorField = dr[nu.oc.KS()].ToString();
                    string descripTemplate = dr[nu.oc.Ks()].ToString();

                    bool canInsert;
                    bool canView;
                    bool canUpdate;
                    #endregion

                    #region Collect related data of the object
                    // Loads the object definition named in the row to read its table name, key
                    // fields, permissions and icon class.
                    EntityObject obj = new EntityObject(
                            objName, nu.oc.A(),
                            GlobalVars.ConfToken);

                    vName = obj.TableName;

                    #region Get the key of the returned table.
                    // The Count check only skips an empty loop. An object without keys yields an
                    // empty Key list, and its events later get empty id lists.
                    if (obj.KeyCollection.Count > 0)
                    {
                        foreach (KeyValuePair<string, object> item in obj.KeyCollection)
                        {
                            key.Add(item.Key.ToString());
                        }
                    }
                    #endregion

                    #region Set the permits of the object
                    // Permissions come from the object definition, not from the view row.
                    // CanUpdate is what ends up in CanEdit.
                    canInsert = obj.CanInsert;
                    canView = obj.CanView;
                    canUpdate = obj.CanUpdate;
                    #endregion
                    #endregion

                    #region Coordinate everything in the result
                    // OnClickJS and OnClickDayJS are read from the scheduler record again for
                    // every row, so all entries get the same values.
                    SchedulerView.SchedulerConfigResult newResult = new SchedulerView.SchedulerConfigResult
                    {
                        ObjectName = objName,
                        ViewName = viewName,
                        StartDateField = startDateField,
                        ColorField = colorField,
                        DescripTemplate = descripTemplate,
                        CanView = canView,
                        CanEdit = canUpdate,
                        CanInsert = canInsert,
                        Icon = obj.Configuration.IconClass,
                        Table = vName,
                        Key = key,
                        PageType = PageType,
                        Target = Target,
                        OnClickJS = scheduler[nu.oc.KJ()].ToString(),
                        OnClickDayJS = scheduler[nu.oc.Kj()].ToString()
                    };

                    #region Copy the array and add an executed one.
                    // Grows the array by one per row: the old array is copied into a new one of
                    // length i + 1, and the entry is stored at index i. For three rows the lengths
                    // go 1, 2, 3 and the indices 0, 1, 2.
                    SchedulerView.SchedulerConfigResult[] aux = result;
                    result = new SchedulerView.SchedulerConfigResult[i + 1];
                    if (aux != null)
                    {
                        System.Array.Copy(aux, result, Math.Min(i + 1, aux.Length));
                    }

                    result.SetValue(newResult, i);
                    i++;
                    #endregion

                    #endregion
                }

                return result;
            }
            catch (Exception ex)
            {
                // Wraps any exception from the steps above with critical severity, passing the
                // original exception in.
                throw new LocalizedException(ex, OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critic);
            }
            #endregion
        }

        /// <summary>
        /// Collects events for every calendar in SchedulerConfig, in array order. The module's
        /// object name and filter come from md; everything else comes from each config entry. An
        /// empty SchedulerConfig returns an empty array. A null one throws inside the try and is
        /// wrapped as a LocalizedException.
        /// </summary>
        public static SchedulerView.SchedulerViewResult[] GetSchedulerViewConfig(string ObjName, string ObjectWhere,
                string ModuleName, string Start, string End, string AdditionalWhere, SchedulerView.SchedulerConfigResult[] SchedulerConfig)
        {
            #region Initializing Variables
            try
            {
                // Starts empty rather than null, so ShowCalendar can read its Length for the first
                // calendar.
                SchedulerView.SchedulerViewResult[] result = new SchedulerView.SchedulerViewResult[0];
                ModuleDefinition md = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName);

                foreach (SchedulerView.SchedulerConfigResult item in SchedulerConfig)
                {
                    // The reassignment is required: ShowCalendar returns a new, longer array
                    // whenever it adds events, and the old reference would not contain them.
                    result = ShowCalendar(item.ObjectName, item.ViewName, Start,
                            End, item.StartDateField, item.Key,
                            item.ColorField, result, item.DescripTemplate, item.PageType,
                            item.Target, item.CanView, item.CanEdit, AdditionalWhere,
                            md.ObjectName, md.ObjectFilter, item.Table, ObjName, ObjectWhere, ModuleName,
                            item.OnClickJS, item.OnClickDayJS);
                }

                return result;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critic);
            }
            #endregion
        }


        /// <summary>
        /// Appends one event per row of the calendar's view whose Date field lies between Start and
        /// End. Events already in result keep their positions. The filter is built in this order:
        /// the date range; then the module's object filter, only when this calendar is the module's
        /// object and the module has a filter; then AdditionalWhere.
        /// </summary>
        private static SchedulerView.SchedulerViewResult[] ShowCalendar(string SchedulerObject,
                string colName, string Start, string End, string Date,
                List<string> Key, string ColCol, SchedulerView.SchedulerViewResult[] result, string DescriptionTambleate,
                string PageType, string target, bool canView, bool canEdit, string AdditionalWhere, string ModuleObjectName,
                string ModuleObjectFilter, string VarTable, string ObjName, string ObjectWhere, string ModuleName,
                string OnClickJS, string OnClickDayJS)
        {
            #region Initializes Local Variables
            try
            {
                // Rows are read through the collection named by the scheduler object's ParentName
                // in the objects configuration.
                EntityCollection ec = new EntityCollection(
                        GlobalVars.ConfToken.ObjectsConfiguration[SchedulerObject].ParentName,
                        nu.oc.A(), GlobalVars.ConfToken);

                // tot starts at the existing count, so new events are placed after those of
                // earlier calendars.
                int tot = result.Length;

                // Date-range condition on the Date field. Single quotes in Start and End are
                // doubled so each value stays inside a quoted SQL literal, and a null bound
                // becomes an empty string.
                string join = Date + nu.oc.KW() + (Start ?? string.Empty).Replace("'", "''")
                        + nu.oc.Kv() + Date + nu.oc.KV() + (End ?? string.Empty).Replace("'", "''") + nu.oc.aO();

                string moduleObject = ModuleObjectName;
                Translator translator = new Translator();
                #endregion

                #region Filter by the module object
                // A module object name that matches nu.oc.EC() in lower case is replaced by the
                // caller's ObjName.
                if (moduleObject.ToLower() == nu.oc.EC())
                {
                    moduleObject = ObjName;
                }

                // A collection object is resolved to its default child, so the comparison below is
                // made against the concrete object a calendar can use.
                if (!Util.IsBlank(moduleObject) && GlobalVars.ConfToken.ObjectsConfiguration[moduleObject].IsCollection)
                {
                    moduleObject = GlobalVars.ConfToken.ObjectsConfiguration[moduleObject].DefaultChild;
                }

                // GetModuleInfo fills ObjectWhere by reference before it is appended with the
                // nu.oc.bD() joiner. ObjName and ObjectWhere are local copies here, so the changes
                // do not reach GetSchedulerViewConfig.
                if (SchedulerObject == moduleObject && ModuleObjectFilter != nu.oc.A())
                {
                    Utils.GetModuleInfo(ref ObjName, ref ObjectWhere, ModuleName, nu.oc.A());

                    join = join + nu.oc.bD() + ObjectWhere;
                }
                #endregion

                #region Add all those AdditionalWhere conditions
                // AdditionalWhere is appended with no joiner, so the caller's text must supply its
                // own.
                if (AdditionalWhere != null)
                {
                    join += AdditionalWhere;
                }
                #endregion

                #region Getting and showing all the objects events
                // Reads view colName filtered by join; each returned row becomes one event.
                foreach (DataRow dr in ec.GetDataView(colName, 0, 5000, join, nu.oc.A()).Rows)
                {
                    #region Initializes Local Variables
                    List<string> id = new List<string>();
                    // DateTime.Parse uses the current culture and throws on a blank or unparsable
                    // date, which aborts the whole call through the catch below.
                    DateTime dateHelper = DateTime.Parse(dr[Date].ToString());

                    // id receives the row's values for the key fields, in the same order as Key.
                    foreach (string item in Key)
                    {
                        id.Add(dr[item].ToString());
                    }
                    #endregion

                    #region Declare New Result
                    // color is read from the row's ColCol column, so a missing column throws. Row
                    // holds the whole data row as converted by SQLUtilities.DataRowToList.
                    SchedulerView.SchedulerViewResult newResult = new SchedulerView.SchedulerViewResult
                    {
                        calendar = SchedulerObject.ToString(),
                        id = id,
                        key = Key,
                        table = VarTable,
                        eventName = translator.TranslateMarker(DescriptionTambleate),
                        Row = SQLUtilities.DataRowToList(dr, GlobalVars.ConfToken, false),
                        Date = dateHelper.ToString(nu.oc.eC()),
                        color = dr[ColCol].ToString(),
                        pageType = PageType,
                        target = target,
                        canView = canView,
                        canEdit = canEdit,
                        OnClickJS = OnClickJS,
                        OnClickDayJS = OnClickDayJS
                    };
                    #endregion

                    #region Copy the array and add an executed one.
                    // Same grow-by-one append as GetSchedulerConfig, indexed by tot. With two
                    // earlier events and three rows, the lengths go 3, 4, 5 and the new events
                    // land at indices 2, 3, 4.
                    SchedulerView.SchedulerViewResult[] aux = result;
                    result = new SchedulerView.SchedulerViewResult[tot + 1];
                    if (aux != null)
                    {
                        System.Array.Copy(aux, result, Math.Min(tot + 1, aux.Length));
                    }

                    result.SetValue(newResult, tot);
                    tot++;
                    #endregion
                }
                #endregion

                return result;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critic
                        , null);
            }
        }
        #endregion
    }
}
