/*
 * Builds data for a module's year scheduler: holiday dates, per-calendar events and the settings
 * of a filter combo. Each public method first loads the module's scheduler record, found through
 * md.SchedulerName, and reads its fields. GetSchedulerHolidays reads dates from a holiday object
 * named in that record, but only when all three of its holiday fields are filled.
 * GetSchedulerYearConfig reads a SQL view of calendars and, row by row, passes a growing result
 * array through ShowSchedulerDays. ShowSchedulerDays adds each matching data row as an event and
 * can narrow the rows by a caller filter or by a default value derived from the OnClickDayJS
 * field. GetSchedulerCombo returns the record's combo fields as text.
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
using System.Collections;
using System.Collections.Generic;
using System.Data;

namespace OBRIVIA.UI
{
    public class SchedulerYear
    {
        #region SchedulerYear Functions and Serialized Classes
        #region Serialized Classes
        /// <summary>
        /// One event of the year view. Unlike SchedulerViewResult, it uses ArrayList for id and
        /// key, has no OnClickDayJS, and adds style.
        /// </summary>
        [Serializable]
        public class SchedulerYearResult
        {
            public string calendar;
            public ArrayList id;
            /// <summary>
            /// The same ArrayList instance for every event of one calendar, built once per view row
            /// in GetSchedulerYearConfig.
            /// </summary>
            public ArrayList key;
            public string table;
            public string eventName;
            public BaseCollection Row;
            public string Date;
            public string color;
            public string pageType;
            public string target;
            public bool canView;
            public bool canEdit;
            public string OnClickJS;
            /// <summary>
            /// The row's value in the column named by the calendar's style field. It stays at the
            /// nu.oc.A() value when that field is blank.
            /// </summary>
            public string style;
        }

        /// <summary>
        /// Holds one holiday date, already formatted with the nu.oc.eC() format.
        /// </summary>
        [Serializable]
        public class SchedulerItemHelper
        {
            public string Date;
        }

        /// <summary>
        /// Combo settings copied as text from the scheduler record by GetSchedulerCombo.
        /// </summary>
        [Serializable]
        public class SchedulerComboItemHelper
        {
            public string SQLValueField;
            public string SQLDisplayField;
            public string SQLFilterField;
            public string DirectTemplate;
            public string ObjectName;
            public string ViewName;
        }
        #endregion

        /// <summary>
        /// Doubles single quotes so a value can sit inside a quoted SQL literal; for example, it's
        /// becomes it''s. Null stays null, and concatenating it then adds nothing to the text.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Returns the dates between Start and End from the holiday object named in the scheduler
        /// record, one entry per row, in row order. If any of the record's three holiday fields is
        /// blank, it returns an empty array without querying.
        /// </summary>
        public static SchedulerItemHelper[] GetSchedulerHolidays(string ModuleName, string Start, string End)
        {
            try
            {
                #region Instanciates the holidays object            
                ModuleDefinition md = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName);

                SchedulerItemHelper[] rshelper = new SchedulerItemHelper[0];

                EntityObject Holidays = new EntityObject(nu.oc.Kb(), nu.oc.KC() + md.SchedulerName.ToString() + nu.oc.aO(),
                        OBRIVIA.Web.GlobalVars.ConfToken);

                int i = 0;
                #endregion

                // All three fields are needed: the first names the date column, the second the
                // object whose ParentName gives the collection, and the third the view to read.
                if (!Util.IsBlank(Holidays[nu.oc.kc()]) && !Util.IsBlank(Holidays[nu.oc.kD()]) && !Util.IsBlank(Holidays[nu.oc.kd()]))
                {
                    #region Show events
                    // Range condition on the date column, built the same way as in
                    // ShowSchedulerDays.
                    string join = Holidays[nu.oc.kc()].ToString() + nu.oc.KW() + SqlText(Start)
                            + nu.oc.Kv() + Holidays[nu.oc.kc()].ToString() + nu.oc.KV() + SqlText(End) + nu.oc.aO();

                    EntityCollection
                          strDates = new EntityCollection(GlobalVars.ConfToken.ObjectsConfiguration[Holidays[nu.oc.kD()].ToString()].ParentName,
                          nu.oc.A(), GlobalVars.ConfToken);

                    foreach (DataRow dr in strDates.GetDataView(Holidays[nu.oc.kd()].ToString(), 0, 5000, join, nu.oc.A()).Rows)
                    {
                        SchedulerItemHelper myDate = new SchedulerItemHelper();
                        // The date is read from the same column used in the range filter. An
                        // unparsable value throws and fails the whole call.
                        DateTime dateHelper = DateTime.Parse(dr[Holidays[nu.oc.kc()].ToString()].ToString());

                        myDate.Date = dateHelper.ToString(nu.oc.eC());

                        // Grow-by-one append; after each step the array length equals i, so for
                        // two rows the result holds indices 0 and 1.
                        SchedulerItemHelper[] aux = rshelper;
                        rshelper = new SchedulerItemHelper[i + 1];
                        if (aux != null)
                        {
                            System.Array.Copy(aux, rshelper, Math.Min(i + 1, aux.Length));
                        }

                        rshelper.SetValue(myDate, i);
                        i++;
                    }
                    #endregion
                }
                return rshelper;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critic);
            }
        }

        /// <summary>
        /// Returns the events of every calendar listed in the module's year scheduler view, one
        /// calendar after another in view order. Page type, target and both click values come from
        /// the scheduler record and are the same for all calendars. The date, color, description,
        /// custom-image and style field names come from each view row.
        /// </summary>
        public static SchedulerYearResult[] GetSchedulerYearConfig(string ObjName,
            string ObjectWhere, string ModuleName, string Start, string End, string AdditionalWhere, string Filter)
        {
            #region Initializing Variables
            try
            {
                ModuleDefinition md = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName);
                EntityObject scheduler = new EntityObject(
                        nu.oc.Kb(), nu.oc.KC() + md.SchedulerName.ToString() + nu.oc.aO(),
                        GlobalVars.ConfToken);

                SchedulerYearResult[] result = new SchedulerYearResult[0];
                string vName = nu.oc.A();

                // Uses a different view prefix, nu.oc.kE(), than SchedulerView does, with the same
                // scheduler name.
                string SQLView = nu.oc.kE() + md.SchedulerName.ToString()
                        + nu.oc.aO();

                string PageType = scheduler[nu.oc.Kl()].ToString();
                string Target = scheduler[nu.oc.KM()].ToString();
                // Both click values are read once here, before the loop. OnClickDayJS also feeds
                // the default filter value in ShowSchedulerDays.
                string OnClickDayJS = scheduler[nu.oc.KK()].ToString();
                string OnClickJS = scheduler[nu.oc.KJ()].ToString();

                // Same fallbacks as in SchedulerView when the page type or target equals the
                // nu.oc.A() value.
                if (PageType == nu.oc.A())
                {
                    PageType = nu.oc.cC();
                }
                if (Target == nu.oc.A())
                {
                    Target = nu.oc.KO();
                }

                DataManager dm = new DataManager(
                        nu.oc.v());
                #endregion

                #region Go to the SQL View and get the Data
                foreach (DataRow dr in dm.DataTable(SQLView).Rows)
                {
                    #region Get the key of the object
                    // Created per row; every event of this calendar shares it as its key list.
                    ArrayList key = new ArrayList();
                    #endregion

                    #region Assign the values in the result
                    string objName = dr[nu.oc.Bj()].ToString();
                    string viewName = dr[nu.oc.Bo()].ToString();
                    string startDateField = dr[nu.oc.Kp()].ToString();
                    string colorField = dr[nu.oc.KS()].ToString();
                    string descripTemplate = dr[nu.oc.Ks()].ToString();
                    // customImages is placed into the filter text as a field before the nu.oc.Kw()
                    // piece, and style names the column whose row value becomes each event's
                    // style.
                    string customImages = dr[nu.oc.KT()].ToString();
                    string style = dr[nu.oc.ke()].ToString();
                    #endregion

                    #region Collect related data of the object
                    EntityObject obj = new EntityObject(
                            objName, nu.oc.A(),
                            GlobalVars.ConfToken);

                    vName = obj.TableName;

                    #region Get the key of the returned table.
                    if (obj.KeyCollection.Count > 0)
                    {
                        foreach (KeyValuePair<string, object> item in obj.KeyCollection)
                        {
                            key.Add(item.Key.ToString());
                        }
                    }
                    #endregion

                    #region Set the permits of the object
                    // Only view and update rights are read, because the year result has no insert
                    // flag.
                    bool canView = obj.CanView;
                    bool canUpdate = obj.CanUpdate;
                    #endregion
                    #endregion

                    #region Show the results (coordination)

                    // The returned array replaces result, since ShowSchedulerDays appends by
                    // building a new array.
                    result = ShowSchedulerDays(objName, viewName, Start,
                            End, startDateField, key,
                            colorField, result, descripTemplate, PageType,
                            Target, canView, canUpdate, AdditionalWhere,
                            md.ObjectName, md.ObjectFilter, vName, ObjName, ObjectWhere, ModuleName,
                            Filter, customImages, OnClickDayJS, OnClickJS, style);

                    #endregion
                }
                #endregion

                return result;
            }
            catch (Exception ex)
            {

                throw new LocalizedException(ex, OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critic);
            }
        }

        /// <summary>
        /// Appends one event per row of the calendar's view whose date lies between Start and End,
        /// keeping earlier events in place. The filter is built in this order: the date range; the
        /// module's object filter; a custom-image condition using Filter or defaultValue; then
        /// AdditionalWhere.
        /// </summary>
        private static SchedulerYearResult[] ShowSchedulerDays(string SchedulerObject,
                string colName, string Start, string End, string Date,
                ArrayList Key, string ColCol, SchedulerYearResult[] result, string DescriptionTambleate,
                string PageType, string target, bool canView, bool canEdit, string AdditionalWhere, string ModuleObjectName,
                string ModuleObjectFilter, string VarTable, string ObjName, string ObjectWhere, string ModuleName,
                 string Filter, string CustomCSSImage, string OnClickDayJS, string OnClickJS, string style = "")
        {
            #region Initializes Local Variables
            try
            {
                EntityCollection ec = new EntityCollection(
                        GlobalVars.ConfToken.ObjectsConfiguration[SchedulerObject].ParentName,
                        nu.oc.A(), GlobalVars.ConfToken);

                // defaultValue keeps the nu.oc.A() value unless OnClickDayJS differs from it.
                string defaultValue = nu.oc.A();
                int tot = result.Length;

                string join = Date + nu.oc.KW() + SqlText(Start)
                        + nu.oc.Kv() + Date + nu.oc.KV() + SqlText(End) + nu.oc.aO();

                string moduleObject = ModuleObjectName;
                Translator translator = new Translator();
                #endregion

                #region special use for getting data from custom filter used with events from children within the container object
                if (OnClickDayJS != nu.oc.A())
                {
                    // OnClickDayJS is wrapped in two fixed pieces and passed to
                    // UserSecurity.ParseDefaultVars. The result serves as the fallback filter
                    // value, used only when Filter equals the nu.oc.A() value.
                    defaultValue = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(nu.oc.Bs() + OnClickDayJS + nu.oc.Ku());
                }

                if (moduleObject.ToLower() == nu.oc.EC())
                {
                    moduleObject = ObjName;
                }

                if (!Util.IsBlank(moduleObject) && GlobalVars.ConfToken.ObjectsConfiguration[moduleObject].IsCollection)
                {
                    moduleObject = GlobalVars.ConfToken.ObjectsConfiguration[moduleObject].DefaultChild;
                }

                // Unlike ShowCalendar, the module filter is added when either ModuleObjectFilter
                // or ObjectWhere is non-blank, and blankness is tested with Util.IsBlank.
                if (SchedulerObject == moduleObject)
                {
                    if (!Util.IsBlank(ModuleObjectFilter) || !Util.IsBlank(ObjectWhere))
                    {
                        // GetModuleInfo may rewrite the local ObjName and ObjectWhere by
                        // reference; only ObjectWhere is used afterwards.
                        Utils.GetModuleInfo(ref ObjName, ref ObjectWhere, ModuleName,
                                nu.oc.A());

                        join += nu.oc.bD() + ObjectWhere;
                    }
                }
                // The custom-image condition is added only when CustomCSSImage differs from the
                // nu.oc.A() value and either Filter or defaultValue does too. Filter takes
                // priority and goes through SqlText; defaultValue is inserted as ParseDefaultVars
                // returned it.
                if (CustomCSSImage != nu.oc.A())
                {
                    if (Filter != nu.oc.A())
                    {
                        join += nu.oc.bD() + CustomCSSImage + nu.oc.Kw() + SqlText(Filter) + nu.oc.cw();
                    }
                    else if (defaultValue != nu.oc.A())
                    {
                        join += nu.oc.bD() + CustomCSSImage + nu.oc.Kw() + Convert.ToString(defaultValue) + nu.oc.cw();
                    }
                }

                // AdditionalWhere is joined with nu.oc.bD() when join already has text; otherwise
                // it is used alone.
                if (!Util.IsBlank(AdditionalWhere))
                {
                    if (!Util.IsBlank(join))
                    {
                        join += nu.oc.bD() + AdditionalWhere;
                    }
                    else
                    {
                        join += AdditionalWhere;
                    }
                }
                #endregion

                #region Getting and showing all the objects events
                // Each row read from view colName under join becomes one event.
                foreach (DataRow dr in ec.GetDataView(colName, 0, 5000, join, nu.oc.A()).Rows)
                {
                    #region Initializes Local Variables
                    ArrayList id = new ArrayList();
                    // Parsed with the current culture; a blank or bad date throws and fails the
                    // whole call.
                    DateTime dateHelper = DateTime.Parse(dr[Date].ToString());
                    string classStyle = nu.oc.A();
                    #endregion

                    foreach (string item in Key)
                    {
                        id.Add(dr[item].ToString());
                    }

                    #region Declare New Result
                    // style names a column only when non-blank. A named column that is missing
                    // from the row throws.
                    if (!Util.IsBlank(style))
                    {
                        classStyle = dr[style].ToString();
                    }

                    SchedulerYear.SchedulerYearResult newResult = new SchedulerYear.SchedulerYearResult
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
                        style = classStyle
                    };
                    #endregion

                    #region Copy the array and add an executed one.
                    // Appends at index tot, after the events of earlier calendars. With four
                    // earlier events and two rows, the length becomes 5 and then 6.
                    SchedulerYearResult[] aux = result;
                    result = new SchedulerYearResult[tot + 1];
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

        #region SchedulerYear Combo Functions
        /// <summary>
        /// Returns the combo's value, display and filter field names, its template, object and
        /// view. All are read directly from the scheduler record, with no query of their own.
        /// </summary>
        public static SchedulerComboItemHelper GetSchedulerCombo(string ModuleName)
        {
            try
            {
                ModuleDefinition md = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName);
                EntityObject Holidays = new EntityObject(nu.oc.Kb(), nu.oc.KC() + md.SchedulerName + nu.oc.aO(),
                        OBRIVIA.Web.GlobalVars.ConfToken);

                return new SchedulerComboItemHelper
                {
                    SQLValueField = Holidays[nu.oc.Kf()].ToString(),
                    SQLDisplayField = Holidays[nu.oc.KG()].ToString(),
                    SQLFilterField = Holidays[nu.oc.Kg()].ToString(),
                    DirectTemplate = Holidays[nu.oc.KH()].ToString(),
                    ObjectName = Holidays[nu.oc.Bj()].ToString(),
                    ViewName = Holidays[nu.oc.Bo()].ToString(),
                };

            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critic);
            }
        }
        #endregion
        #endregion
    }
}
