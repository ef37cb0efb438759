/*
 * Builds the data a client-side chart needs for a module. GetHTML resolves the module definition,
 * runs its SQL through GetChartValues to turn each result row into a ChartData point, copies the
 * display options from the definition, and attaches the first row of a named
 * FLEXIWEB_CHARTSETTINGS record as a column-name to value collection. GetChartValues accepts one
 * SQL statement or several separated by semicolons, pairing each with a chart type and label for
 * mixed charts. GetSettings returns only the settings collection for a given name. Failures are
 * rethrown as LocalizedException.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Data;
using OBRIVIA.flxDataManager;
using OBRIVIA.Environment;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects;
using OBRIVIA.Localization;

namespace OBRIVIA.UI
{
    public class Chart
    {
        /// <summary>
        /// Serializable payload for the chart. Values holds ChartData objects from GetChartValues,
        /// Settings holds the chart-settings row, and most other fields are copied directly from
        /// the module definition.
        /// </summary>
        [Serializable]
        public class ChartHelper
        {
            public ArrayList Values;
            public string Options;
            public ModuleToolbar Buttons;
            public ArrayList columNames;
            public string Params;
            public BaseCollection Settings;
            public string Labels;
            public string Series;
            public string Value;
            public string ChartBackground;
            public string ChartBorder;
            public string Title;
            public string ChartType;
            public int Cache;
            public string MixedChartTypes;
            public string MixedChartLabels;
            public bool ChartLineBorderDash;
            public bool ChartLineFill;
        }

        public static ChartHelper GetHTML(string ObjectName, string ObjectWhere, string AdditionalWhere, string ModuleName, string PageName, KeyValuePairs[] Defaults = null)
        {
            try
            {
                // ObjectName and ObjectWhere are passed by ref, so this call can replace them. The
                // locals below hold the values after the call.
                ModuleDefinition ModuleInfo = Utils.GetModuleInfo(ref ObjectName, ref ObjectWhere, ModuleName, PageName, Defaults);

                string strObjectName = ObjectName;
                string strObjectWhere = ObjectWhere;
                
                // The filter joins the CHART_SETTING_NAME prefix with the module's setting name,
                // formatted as a quoted SQL Server string literal.
                DataSet settingsDS = new EntityObject("FLEXIWEB_CHARTSETTINGS", Constants.CHART_SETTING_NAME + SQLUtilities.FormatField(typeof(String), ModuleInfo.ChartSettingName, eDBType.MSSQLServer, true, true, Constants.QUOTES), GlobalVars.ConfToken).GetData;

                EntityObject oEntity;
                ChartHelper oChart = new ChartHelper();
                Translator oTranslator = new Translator();

                // When both an object name and a where clause are present, the toolbar is derived
                // through that entity from the module's toolbar. Otherwise the module toolbar is
                // used unchanged.
                if (!Util.IsBlank(strObjectName) && !Util.IsBlank(strObjectWhere))
                {
                    oEntity = new EntityObject(strObjectName, strObjectWhere, GlobalVars.ConfToken);
                    oChart.Values = GetChartValues(oEntity, ModuleInfo, AdditionalWhere);
                    oChart.Buttons = oEntity.GetToolBar(ModuleInfo.Toolbar);
                }
                else
                {
                    oChart.Values = GetChartValues(null, ModuleInfo, AdditionalWhere);
                    oChart.Buttons = ModuleInfo.Toolbar;
                }

                oChart.Options = ModuleInfo.JsonOptions;
                oChart.Labels = ModuleInfo.Labels;
                oChart.Series = ModuleInfo.Series;
                oChart.Value = ModuleInfo.ChartValues;
                oChart.Params = ModuleInfo.Params;
                // The title is translated in the Buttons area. ModuleInfo.Title must not be null,
                // because ToString is called on it.
                oChart.Title = oTranslator.Translate(ModuleInfo.Title.ToString(), eTranslation_Areas.Buttons);
                oChart.ChartType = ModuleInfo.ChartTypeId;
                oChart.ChartBackground = ModuleInfo.ChartBackground;
                oChart.ChartBorder = ModuleInfo.ChartBorder;
                oChart.Cache = ModuleInfo.Cache;
                oChart.MixedChartLabels = ModuleInfo.MixedChartLabels;
                oChart.MixedChartTypes = ModuleInfo.MixedChartTypes;
                oChart.ChartLineBorderDash = ModuleInfo.ChartLineBorderDash;
                oChart.ChartLineFill = ModuleInfo.ChartLineFill;

                BaseCollection values = new BaseCollection();
                // Only the first row of the first table is read. If no settings row matches,
                // Rows[0] throws, and the catch wraps that exception.
                foreach (DataColumn column in settingsDS.Tables[0].Columns)
                    values.Add(column.ColumnName, settingsDS.Tables[0].Rows[0][column]);

                oChart.Settings = values;

                return oChart;
            }
            catch (Exception Ex)
            {
                throw new LocalizedException(Ex, LocalizedException.SeverityTypes.Error);
            }
        }
        /// <summary>
        /// One data point per result row. value, serie and label come from the columns named by the
        /// module's ChartValues, Series and Labels, and the colours come from columns named
        /// backgroundColor and borderColor. chartType and chartLabel come from the statement that
        /// produced the row.
        /// </summary>
        [Serializable]
        public class ChartData
        {
            public string label;
            public string value;
            public string serie;
            public string backgroundColor;
            public string borderColor;
            public string chartType;
            public string chartLabel;
        }
        private static ArrayList GetChartValues(EntityObject oEntity, ModuleDefinition oMD, string AdditionalWhere)
        {
            // A blank SQL source fails before any database work.
            if (Util.IsBlank(oMD.SQLSentence)) throw new LocalizedException("You not specify data source", LocalizedException.SeverityTypes.Error);

            List<Dictionary<string, string>> typeAndSql = new List<Dictionary<string, string>>();

            DataTable dtResult = null;
            DataManager dmSelect = null;
            ArrayList lstChartDatas = new ArrayList();

            try
            {
                if (oMD.SQLSentence.Contains(";"))
                {
                    string[] splitSQLSentence = oMD.SQLSentence.Split(';');
                    // With several statements, MixedChartTypes and MixedChartLabels must be
                    // non-null. They are split on '|' and matched to the statements by position.
                    string[] splitMixedTypes = oMD.MixedChartTypes.Split('|');
                    string[] splitMixedLabels = oMD.MixedChartLabels.Split('|');

                    for (int i = 0; i <= splitSQLSentence.Length - 1; i++)
                    {
                        Dictionary<string, string> typeAndSqlSplit = new Dictionary<string, string>();
                        typeAndSqlSplit.Add("sql", splitSQLSentence[i]);
                        // Missing positions fall back to defaults. For example, "S0;S1;S2" with
                        // types "line|bar" and labels "A" gives S0 line/A, S1 bar/undefined1 and
                        // S2 bar/undefined2.
                        typeAndSqlSplit.Add("chartType",
                        i <= splitMixedTypes.Length - 1 ? splitMixedTypes[i] : "bar");
                        typeAndSqlSplit.Add("chartLabel",
                        i <= splitMixedLabels.Length - 1 ? splitMixedLabels[i] : "undefined" + i);
                        typeAndSql.Add(typeAndSqlSplit);
                    }
                }
                else
                {
                    // A single statement takes its type and label from ChartTypeId and Labels, not
                    // from the mixed settings.
                    Dictionary<string, string> typeAndSqlSplit = new Dictionary<string, string>();
                    typeAndSqlSplit.Add("sql", oMD.SQLSentence);
                    typeAndSqlSplit.Add("chartType", oMD.ChartTypeId);
                    typeAndSqlSplit.Add("chartLabel", oMD.Labels);
                    typeAndSql.Add(typeAndSqlSplit);
                }

                if (typeAndSql.Count > 0)
                {
                    foreach (Dictionary<string, string> item in typeAndSql)
                    {

                    string sSQL = item["sql"];
                    // A non-blank AdditionalWhere is merged into each statement through
                    // SQLUtilities.AddWhere.
                    if (!Util.IsBlank(AdditionalWhere)) sSQL = SQLUtilities.AddWhere(item["sql"], AdditionalWhere, true);

                    // Each statement gets a new DataManager on the module's connection string id.
                    dmSelect = new DataManager(oMD.ConnStringID, false, null);

                        // Otenemos los datos de la tabla
                        dtResult = dmSelect.DataTable(sSQL);

                        if (dtResult.Rows.Count > 0)
                        {
                            foreach (DataRow drResult in dtResult.Rows)
                            {
                                ChartData chartData = new ChartData();
                                foreach (DataColumn dcolumn in dtResult.Columns)
                                {
                                    // Column names are compared ignoring case. Because of the
                                    // else-if chain, a column matching several names fills only
                                    // the first match; if ChartValues and Labels both name
                                    // "Total", only value is set. Columns that match nothing are
                                    // ignored.
                                    if (dcolumn.ToString().ToLower() == oMD.ChartValues.ToString().ToLower())
                                        chartData.value = drResult[dcolumn].ToString();
                                    else if (dcolumn.ToString().ToLower() == oMD.Series.ToString().ToLower())
                                        chartData.serie = drResult[dcolumn].ToString();
                                    else if (dcolumn.ToString().ToLower() == oMD.Labels.ToString().ToLower())
                                        chartData.label = drResult[dcolumn].ToString();
                                    else if (dcolumn.ToString().ToLower() == "backgroundcolor".ToString().ToLower())
                                        chartData.backgroundColor = drResult[dcolumn].ToString();
                                    else if (dcolumn.ToString().ToLower() == "bordercolor".ToString().ToLower())
                                        chartData.borderColor = drResult[dcolumn].ToString();
                                    // These run once per column but assign the same statement
                                    // values each time.
                                    chartData.chartType = item["chartType"];
                                    chartData.chartLabel = item["chartLabel"];
                                }
                                // Points from all statements are appended in statement order to
                                // one flat list. A statement with no rows adds nothing.
                                lstChartDatas.Add(chartData);
                            }
                        }
                    }
                }

                return lstChartDatas;
            }
            catch (Exception Ex)
            {
                // Any failure is wrapped with a fixed message key.
                throw new LocalizedException(Ex, "[globalviw-val-04]", LocalizedException.SeverityTypes.Error);
            }
            finally
            {
                if (dtResult != null) dtResult.Dispose();
                if (dmSelect != null) dmSelect.Close();
            }
        }

        /// <summary>
        /// Uses the same settings lookup as GetHTML. Only Settings is filled; the other fields keep
        /// their default values.
        /// </summary>
        public static ChartHelper GetSettings(string ChartSettingName)
        {
            try
            {
                DataSet settingsDS = new EntityObject("FLEXIWEB_CHARTSETTINGS", Constants.CHART_SETTING_NAME + SQLUtilities.FormatField(typeof(String), ChartSettingName, eDBType.MSSQLServer, true, true, Constants.QUOTES), GlobalVars.ConfToken).GetData;

                ChartHelper oChart = new ChartHelper();

                BaseCollection values = new BaseCollection();
                foreach (DataColumn column in settingsDS.Tables[0].Columns)
                    values.Add(column.ColumnName, settingsDS.Tables[0].Rows[0][column]);

                oChart.Settings = values;

                return oChart;
            }
            catch (Exception Ex)
            {
                throw new LocalizedException(Ex, LocalizedException.SeverityTypes.Error);
            }
        }
    }
}
