/*
 * Supplies calendar settings and events for a scheduler view. GetSchedulerTemplate reads the
 * display options of a module's scheduler from an entity record. GetSchedulerConfig reads every
 * CRM_SCHEDULERS_CONFIG row for a scheduler name, giving the source object, field names and rights
 * for each. Those field names then feed GetSchedulerResult, which queries one object's view for a
 * date window and turns each row into an event with normalized dates and times. ToMin and
 * EscapeSql support the event and filter building, and every public method rethrows failures as
 * LocalizedException.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Security;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;

namespace OBRIVIA.UI
{
    public class Scheduler
    {

        /// <summary>
        /// Display settings for one scheduler, copied from the *_EDIT fields of its configuration
        /// record. Most stay strings as stored; the three bools come from text fields.
        /// </summary>
        [Serializable()]
        public class SchedulerItemHelper
        {
            public string SchedulerName;
            public string ActiveMode;
            public string MonthView;
            public string AgendaWeekView;
            public string AgendaDayView;
            public string ListWeekView;
            public string SQLValueField;
            public string SQLDisplayField;
            public string SQLFilterField;
            public string DirectTemplate;
            public string ObjectName;
            public string ViewName;
            public string MaxTime;
            public string MinTime;
            public string OnClickEvent;
            public string OnClickJS;
            public string OnClickDayJS;
            public string TokenDefault;
            public string AllDaySlot;
            public string SlotDuration;
            public string PageType;
            public string Target;
            public bool EventLimit;
            public bool DisableResize;
            public bool DisableDrag;
        }

        /// <summary>
        /// Loads the scheduler settings for a module. A module without SchedulerName reads its own
        /// object and filter. Otherwise the matching CRM_SCHEDULERS_CONFIG record is loaded, with
        /// quotes in the name doubled.
        /// </summary>
        public static SchedulerItemHelper GetSchedulerTemplate(string ModuleName)
        {
            try
            {
                Localization.Translator Tr = new Localization.Translator();
                OBRIVIA.Environment.ModuleDefinition ModDef = (OBRIVIA.Environment.ModuleDefinition)GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName);
                OBRIVIA.Objects.EntityObject NewObject;
                // SchedulerName is called with ToString before the comparison, so a null value
                // fails here and is wrapped as a LocalizedException.
                if (ModDef.SchedulerName.ToString() == "")
                {
                    NewObject = new OBRIVIA.Objects.EntityObject(ModDef.ObjectName, ModDef.ObjectFilter, GlobalVars.ConfToken);
                }
                else
                {
                    NewObject = new Objects.EntityObject("CRM_SCHEDULERS_CONFIG", "FILTER_SCHEDULER='" + EscapeSql(ModDef.SchedulerName.ToString()) + "'", GlobalVars.ConfToken);
                }
                SchedulerItemHelper Config = new SchedulerItemHelper();
                Config.SchedulerName = NewObject["SCHEDULER_NAME_EDIT"].ToString();
                Config.ActiveMode = NewObject["STR_ACTIVE_MODE_EDIT"].ToString();
                Config.MonthView = NewObject["STR_MONTH_MODE_EDIT"].ToString();
                Config.AgendaWeekView = NewObject["STR_AGENDA_MODE_EDIT"].ToString();
                Config.AgendaDayView = NewObject["STR_AGENDADAY_MODE_EDIT"].ToString();
                Config.ListWeekView = NewObject["STR_LIST_MODE_EDIT"].ToString();
                Config.SQLValueField = NewObject["SELECT_VALUE_EDIT"].ToString();
                Config.SQLDisplayField = NewObject["SELECT_DISPLAY_EDIT"].ToString();
                Config.SQLFilterField = NewObject["SELECT_FILTER_EDIT"].ToString();
                // Only the template text goes through the translator; the other fields are copied
                // unchanged.
                Config.DirectTemplate = Tr.TranslateMarker(NewObject["TEMPLATE_HTML_EDIT"].ToString());
                Config.ObjectName = NewObject["FILTER_OBJECT_EDIT"].ToString();
                Config.ViewName = NewObject["FILTER_VIEW_EDIT"].ToString();
                Config.MaxTime = NewObject["MAX_TIME_EDIT"].ToString();
                Config.MinTime = NewObject["MIN_TIME_EDIT"].ToString();
                Config.OnClickEvent = NewObject["EVENT_CLICK_EDIT"].ToString();
                Config.OnClickJS = NewObject["WINDOW_EVENT_CLICK_JS_EDIT"].ToString();
                Config.OnClickDayJS = NewObject["WINDOW_DAY_CLICK_JS_EDIT"].ToString();
                Config.TokenDefault = NewObject["FILTER_TOKEN_EDIT"].ToString();
                Config.AllDaySlot = NewObject["BOOL_ALL_DAYS_SLOT_EDIT"].ToString();
                Config.SlotDuration = NewObject["TIME_SLOT_EDIT"].ToString();
                Config.PageType = NewObject["EVENT_CLICK_PAGE_TYPE_EDIT"].ToString();
                Config.Target = NewObject["EVENT_CLICK_PAGE_TARGET_EDIT"].ToString();
                // Convert.ToBoolean on a string accepts only "True" or "False" (any case,
                // surrounding spaces allowed). Any other text, including an empty field, throws
                // and the whole call fails.
                Config.EventLimit = Convert.ToBoolean(NewObject["REDIRECT_EVENTS_EDIT"].ToString());
                Config.DisableResize = Convert.ToBoolean(NewObject["LIMIT_EVENT_RESIZE_EDIT"].ToString());
                Config.DisableDrag = Convert.ToBoolean(NewObject["LIMIT_EVENT_DRAG_EDIT"].ToString());
                // Empty page type and target fall back to "page" and "_blank", so callers always
                // get a value for these two.
                if (Config.PageType == "")
                { Config.PageType = "page"; };
                if (Config.Target == "")
                { Config.Target = "_blank"; };
                return Config;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// One data source of a scheduler: the object, view and column names that
        /// GetSchedulerResult needs, plus the key field names, table name, icon and the user's
        /// rights on that object.
        /// </summary>
        [Serializable()]
        public class SchedulerHelper
        {
            public System.Collections.ArrayList key;
            public string table;
            public string SQLSentence;
            public string SchedulerName;
            public string ObjectName;
            public string ObjectDescrip;
            public string ViewName;
            public string StartDateField;
            public string EndDateField;
            public string StartTimeField;
            public string EndTimeField;
            public string DurationField;
            public string ColorField;
            public string DescripTemplate;
            public string Icon;
            public string UserIdField;
            public string TextColorField;
            public bool CanInsert;
            public bool CanView;
            public bool CanEdit;
            public string AllDayField;
        }

        /// <summary>
        /// Returns one entry per CRM_SCHEDULERS_CONFIG row whose SCHEDULER_NAME_EDIT matches, so a
        /// scheduler can combine several objects; no match gives an empty list. The DataManager is
        /// closed in finally whether the loop completes or throws.
        /// </summary>
        public static List<SchedulerHelper> GetSchedulerConfig(string Scheduler)
        {
            DataManager DT = new DataManager("", false);
            try
            {
                List<SchedulerHelper> Lobjcol = new List<SchedulerHelper>();
                System.Data.DataTable LobjTable;
                string table = "";
                // The name is bound as a VarChar(50) parameter rather than spliced into the SQL
                // text.
                List<DbParameter> Parameters = new List<DbParameter>(new SqlParameter[] { new System.Data.SqlClient.SqlParameter("@SCHEDULER_NAME_FILTER", System.Data.SqlDbType.VarChar, 50) { Value = Scheduler } });
                string Query = "SELECT * FROM CRM_SCHEDULERS_CONFIG WHERE SCHEDULER_NAME_EDIT=@SCHEDULER_NAME_FILTER";
                LobjTable = DT.DataTable(Query, Parameters);
                foreach (System.Data.DataRow dr in LobjTable.Rows)
                {
                    ArrayList key = new ArrayList();
                    string ObjectName = dr["FILTER_OBJECT_EDIT"].ToString();
                    string ObjectDescrip = dr["SC_DESCRIPTION"].ToString();
                    string ViewName = dr["FILTER_VIEW_EDIT"].ToString();
                    string StartDateField = dr["SELECT_START_DATE_EDIT"].ToString();
                    string EndDateField = dr["SELECT_END_DATE_EDIT"].ToString();
                    string StartTimeField = dr["SELECT_START_TIME_EDIT"].ToString();
                    string EndTimeField = dr["SELECT_END_TIME_EDIT"].ToString();
                    string DurationField = dr["SELECT_DURATION_EDIT"].ToString();
                    string ColorField = dr["SELECT_COLOR_EDIT"].ToString();
                    string DescripTemplate = dr["TEMPLATE_HTML_EDIT"].ToString();
                    string UserIdField = dr["SELECT_FILTER_EDIT"].ToString();
                    string TextColorField = dr["SELECT_TEXT_COLOR_EDIT"].ToString();
                    string AllDayField = dr["SELECT_ALL_DAY_EDIT"].ToString();
                    // The entity is built with an empty filter, only to read its table name, key
                    // fields, icon and insert and view rights.
                    OBRIVIA.Objects.EntityObject ObjectPage = new Objects.EntityObject(ObjectName, "", GlobalVars.ConfToken);
                    table = ObjectPage.TableName;
                    UserObjectSecurityCollection ObjectsSecurity = GlobalVars.ConfToken.UserSecurity.ObjectSecurity;
                    Boolean CanUpdate;
                    // Edit rights default to allowed when the user's object security has no entry
                    // for this object; only a listed entry can deny them.
                    if (ObjectsSecurity.Contains(ObjectName))
                    {
                        CanUpdate = ObjectsSecurity[ObjectName]._CanUpdate;
                    }
                    else
                    {
                        CanUpdate = true;
                    }
                    if (Util.IsBlank(CanUpdate))
                    {
                        CanUpdate = true;
                    }
                    // Key field names are kept in KeyCollection order; GetSchedulerResult reads
                    // the same names back as column names to build each event's Id.
                    if (ObjectPage.KeyCollection.Count > 0)
                    {
                        foreach (KeyValuePair<string, object> k in ObjectPage.KeyCollection)
                        {
                            key.Add(k.Key.ToString());
                        }
                    }
                    SchedulerHelper Scheduler1 = new SchedulerHelper();
                    Scheduler1.SchedulerName = Scheduler;
                    Scheduler1.key = key;
                    Scheduler1.table = table;
                    Scheduler1.ObjectName = ObjectName;
                    Scheduler1.ObjectDescrip = ObjectDescrip;
                    Scheduler1.ViewName = ViewName;
                    Scheduler1.StartDateField = StartDateField;
                    Scheduler1.EndDateField = EndDateField;
                    Scheduler1.StartTimeField = StartTimeField;
                    Scheduler1.EndTimeField = EndTimeField;
                    Scheduler1.DurationField = DurationField;
                    Scheduler1.ColorField = ColorField;
                    Scheduler1.DescripTemplate = DescripTemplate;
                    // The icon comes from the object's configuration, not from the scheduler row.
                    Scheduler1.Icon = ObjectPage.Configuration.IconClass;
                    Scheduler1.UserIdField = UserIdField;
                    Scheduler1.TextColorField = TextColorField;
                    Scheduler1.CanInsert = ObjectPage.CanInsert;
                    Scheduler1.CanView = ObjectPage.CanView;
                    Scheduler1.CanEdit = CanUpdate;
                    Scheduler1.AllDayField = AllDayField;
                    Lobjcol.Add(Scheduler1);
                };
                return Lobjcol;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
            finally
            {
                // The connection is closed even when a row fails to load.
                if (DT != null) DT.Close();
            }
        }

        /// <summary>
        /// One calendar event: key values, translated description, the full row, dates as
        /// yyyy-MM-dd, times as text, colors and the all-day flag.
        /// </summary>
        [Serializable()]
        public class SchedulerResult
        {
            public System.Collections.ArrayList Id;
            public string Descrip;
            public OBRIVIA.Utilities.General.BaseCollection Row;
            public string StartDate;
            public string EndDate;
            public string StartTime;
            public string EndTime;
            public string Duration;
            public string Color;
            public string TextColor;
            public bool AllDayField;
        }

        /// <summary>
        /// Returns the rows of ViewName that overlap the window from Start to End as events.
        /// Column-name arguments (StartDate, EndDate, StartTime, EndTime, Duration, Color,
        /// TextColor, AllDayField, UserIdField) name fields of each row; an empty one means the
        /// field is not used. Start and End are compared as quoted text in SQL.
        /// </summary>
        public static SchedulerResult[] GetSchedulerResult(string ObjectName, string ViewName, string Start, string End, string StartDate, string EndDate, string StartTime, string EndTime, string Duration, string DescripTemplate, string[] Keys, string Color, string UserIdField, string Filter, string TextColor, string AdditionalWhere, string TokenDefault, string AllDayField)
        {
            try
            {
                // Rows are queried through the parent object of ObjectName, taken from the object
                // configuration.
                OBRIVIA.Objects.EntityCollection objCol = new Objects.EntityCollection(GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].ParentName, "", GlobalVars.ConfToken);
                SchedulerResult[] Lobjcol = new SchedulerResult[0];
                int Limit = 0;
                string DefaultVar = "";
                string W = "";
                Localization.Translator Tr = new Localization.Translator();
                // The token is wrapped as "@#TOKEN#@" and resolved against the current user's
                // default variables, giving for example the user's own id.
                if (TokenDefault != "")
                {
                    DefaultVar = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars("@#" + TokenDefault + "#@");
                }
                // The base filter keeps events that start before the window ends and end after it
                // starts, so events that cross either edge are included. Only Start and End have
                // quotes doubled; column names are inserted as given.
                if (UserIdField == "")
                {
                    W = StartDate + " <= '" + EscapeSql(End) + "' and " + EndDate + " >= '" + EscapeSql(Start) + "'";
                }
                else
                {
                    // With a user field, an explicit Filter value wins over the token default.
                    // With neither, no user condition is added.
                    if (Filter == "")
                    {
                        if (DefaultVar == "")
                        {
                            W = StartDate + " <= '" + EscapeSql(End) + "' and " + EndDate + " >= '" + EscapeSql(Start) + "'";
                        }
                        else
                        {
                            W = StartDate + " <= '" + EscapeSql(End) + "' and " + EndDate + " >= '" + EscapeSql(Start) + "' and " + UserIdField + "=" + Convert.ToString(DefaultVar) + " ";
                        }
                    }
                    else
                    {
                        W = StartDate + " <= '" + EscapeSql(End) + "' and " + EndDate + " >= '" + EscapeSql(Start) + "' and " + UserIdField + "=" + Filter + " ";
                    }
                }
                // AdditionalWhere is appended with no separator, so it must begin with its own "
                // and ..." clause.
                if (AdditionalWhere != null)
                {
                    W += AdditionalWhere;
                }

                // GetDataView is given 0 and 5000 along with the view and filter.
                foreach (System.Data.DataRow dr in objCol.GetDataView(ViewName, 0, 5000, W).Rows)
                {
                    SchedulerResult Lobject = new SchedulerResult();
                    ArrayList Keyf = new ArrayList();
                    // Each key name must be a column of the view, or the indexer throws and the
                    // whole call fails.
                    foreach (string k in Keys)
                    {
                        Keyf.Add(dr[k].ToString());
                    }
                    Lobject.Id = Keyf;
                    // Every event gets the same translated template; the row values go to Row for
                    // the client to fill in.
                    Lobject.Descrip = Tr.TranslateMarker(DescripTemplate);
                    Lobject.Row = OBRIVIA.Utilities.SQL.SQLUtilities.DataRowToList(dr, GlobalVars.ConfToken, false);
                    Lobject.Color = dr[Color].ToString();
                    Lobject.TextColor = dr[TextColor].ToString();
                    // With no all-day column the flag is false. The column text must read "True"
                    // or "False", so a null or numeric value fails here.
                    try
                    {
                        if (AllDayField != "")
                        {
                            Lobject.AllDayField = Convert.ToBoolean(dr[AllDayField].ToString());
                        }
                        else
                        {
                            Lobject.AllDayField = Convert.ToBoolean(0);
                        }
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, "Error in AllDayField");
                    }
                    try
                    {
                        // When the start column is a DateTime, both date and time come from it. A
                        // text start column gives only the date, and StartTime stays null until
                        // the next block.
                        if (dr[StartDate] is DateTime)
                        {
                            DateTime date = DateTime.Parse(dr[StartDate].ToString());
                            Lobject.StartDate = date.ToString("yyyy-MM-dd");
                            Lobject.StartTime = date.ToString("HH:mm:ss");
                        }
                        else
                        {
                            // DateTime.Parse uses the current culture, so text start values must
                            // be in a format it accepts.
                            DateTime date = DateTime.Parse(dr[StartDate].ToString());
                            Lobject.StartDate = date.ToString("yyyy-MM-dd");
                        }
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, "Error in StartDate");
                    }
                    try
                    {
                        // A named start-time column overrides the time taken from the start date.
                        // A blank result becomes "00:00:00".
                        if (StartTime != "")
                        {
                            Lobject.StartTime = dr[StartTime].ToString();
                        }
                        if (Util.IsBlank(Lobject.StartTime))
                        {
                            Lobject.StartTime = "00:00:00";
                        }
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, "Error in StartTime");
                    }
                    try
                    {
                        // A missing end column or a DBNull end value gives a single-day event
                        // ending on the start date. EndTime is then left to the next block.
                        if (EndDate != "")
                        {
                            if (!System.Convert.IsDBNull(dr[EndDate]))
                            {
                                if (dr[EndDate] is DateTime)
                                {
                                    DateTime date = DateTime.Parse(dr[EndDate].ToString());
                                    Lobject.EndDate = date.ToString("yyyy-MM-dd");
                                    Lobject.EndTime = date.ToString("HH:mm:ss");
                                }
                                else
                                {
                                    DateTime date = DateTime.Parse(dr[EndDate].ToString());
                                    Lobject.EndDate = date.ToString("yyyy-MM-dd");
                                }
                            }
                            else
                            {
                                Lobject.EndDate = Lobject.StartDate;
                            }
                        }
                        else
                        {
                            Lobject.EndDate = Lobject.StartDate;
                        }
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, "Error in EndDate");
                    }
                    try
                    {
                        // Same rule as the start time: the named column wins and a blank result
                        // falls back to "00:00:00".
                        if (EndTime != "")
                        {
                            Lobject.EndTime = dr[EndTime].ToString();
                        }
                        if (Util.IsBlank(Lobject.EndTime))
                        {
                            Lobject.EndTime = "00:00:00";
                        }
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, "Error in EndTime");
                    }
                    try
                    {
                        // & binds tighter than |, so this runs when Duration is named and either
                        // EndTime or EndDate is empty. The computed end replaces any end date and
                        // time set above.
                        if (Duration != "" & EndTime == "" & EndDate == "" | Duration != "" & EndTime == "" | Duration != "" & EndDate == "")
                        {
                            DateTime StartDate_ = DateTime.Parse(dr[StartDate].ToString());
                            // Only hours and minutes of the start time count. For example
                            // "09:30:00" gives 570.
                            int TimeStart = ToMin(Lobject.StartTime);
                            int Duration_;
                            if (dr[Duration].ToString() == "")
                            {
                                Duration_ = 0;
                            }
                            else
                            {
                                Duration_ = int.Parse(dr[Duration].ToString());
                            }
                            // Duration is taken as minutes, and an empty duration value counts as
                            // zero. For example 570 + 90 = 660, which becomes "11:00" on the start
                            // date.
                            int TimeEnd = TimeStart + Duration_;
                            // Each full day past midnight moves the end date forward. For example
                            // 1380 ("23:00") + 120 = 1500 becomes 60 on the next day, written
                            // "1:00". A total of exactly 1440 stays on the same date as "24:00".
                            while (TimeEnd > 1440)
                            {
                                TimeEnd = TimeEnd - 1440;
                                StartDate_ = StartDate_.AddDays(1);
                            }
                            Lobject.EndDate = StartDate_.ToString("yyyy-MM-dd");
                            // The hour is not zero-padded, unlike the HH:mm:ss times from DateTime
                            // columns.
                            Lobject.EndTime = (TimeEnd / 60) + ":" + (TimeEnd % 60).ToString("00");
                        }
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, "Error in EndDate");
                    }
                    // The array is regrown by one slot per row. Limit is the number of events so
                    // far and the index of the new one.
                    SchedulerResult[] Lobjcoltemp = Lobjcol;
                    Lobjcol = new SchedulerResult[Limit + 1];
                    if (Lobjcoltemp != null)
                    {
                        System.Array.Copy(Lobjcoltemp, Lobjcol, Math.Min((Limit + 1), Lobjcoltemp.Length));
                    }
                    Lobjcol.SetValue(Lobject, Limit);
                    Limit = Limit + 1;
                };
                return Lobjcol;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// Converts "H:mm" or "HH:mm:ss" text into minutes since midnight. Any seconds part is
        /// ignored, and text without a ':' throws on kArr[1].
        /// </summary>
        private static int ToMin(string k)
        {
            string[] kArr = k.Split(':');
            return (Convert.ToInt32(kArr[0]) * 60 + Convert.ToInt32(kArr[1]));
        }

        /// <summary>
        /// Doubles single quotes so the value can sit inside a quoted SQL literal. Null passes
        /// through as null.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

    }
}
