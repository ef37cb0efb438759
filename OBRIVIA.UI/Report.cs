/*
 * Builds reports and exports for configured entity objects and collections: it reads a report's
 * configuration through a stored procedure, renders a report to a Base64 PDF with either
 * DevExpress or Crystal, and writes query results to Excel files whose download link is returned
 * as HTML. Most methods first check whether the named object is configured as a collection and
 * build an EntityCollection or an EntityObject to match, and then use that entity to parse
 * bracketed tokens in text. The Excel export path runs GetExcelExport, then GetExcelExportDataSet,
 * which picks the SQL and connection, then ParseSQLText, ExecuteExcelExport and GetSortFieldString
 * in that order. All methods read the shared GlobalVars.ConfToken, except the PDF method, which
 * can take its own token.
 */
using DevExpress.XtraReports.UI;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.flxCrystal;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Exceptions;
using OBRIVIA.Security;
using OBRIVIA.Web;
using OBRIVIA.Utilities;
using OBRIVIA.Utilities.Cryptography;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Localization;
using OBRIVIA.UI;
using flxSysReports;
using Newtonsoft.Json;
using System;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Text;
using System.Linq;
using System.Collections.Generic;

namespace OBRIVIA.UI
{
    public class Report
    {
        /// <summary>
        /// Get report config
        /// </summary>
        public static OBRIVIA.Utilities.General.BaseCollection GetReportConfig(string ReportName, string ObjectName, string ObjectWhere)
        {
            // Only ReportName, plus ObjectName when it is not blank, is sent to
            // SP_GetReportConfig. ObjectWhere is used only to load the entity that parses
            // descriptions.
            DataManager dt = new DataManager(GlobalVars.ConfToken.ConnStringId);
            OBRIVIA.Utilities.General.BaseCollection Result = new OBRIVIA.Utilities.General.BaseCollection();
            Result.Add("ReportName", ReportName.ToString());
            if (!Util.IsBlank(ObjectName))
            {
                Result.Add("ObjectName", ObjectName);
            }
            DataTable tbl = new DataTable();
            dt.ExecuteStoredResult("SP_GetReportConfig", Result, ref tbl);

            if (tbl.Rows.Count > 0)
            {
                Translator tran = new OBRIVIA.Localization.Translator();
                OBRIVIA.Utilities.General.BaseCollection Item;
                // This lookup runs even when ObjectName is blank, since the blank check above only
                // decides whether the parameter is sent.
                if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    EntityCollection objReport = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                    foreach (DataRow r in tbl.Rows)
                    {
                        // Every row's Description is translated and then token-parsed against the
                        // loaded entity, but only the first row is returned below.
                        r["Description"] = objReport.ParseString(tran.Translate(r["Description"].ToString(), eTranslation_Areas.Objects), false);
                    }
                    Item = SQLUtilities.DataTableToList(tbl, GlobalVars.ConfToken, false)[0];
                    // When the row's PreWhere value is above zero, the collection's item count is
                    // added as TotalItems. For example, a collection of 12 records with PreWhere 1
                    // gives TotalItems 12.
                    if ((int)Item["PreWhere"] > 0)
                    {
                        Item.Add("TotalItems", objReport.Count);
                    }
                }
                else
                {
                    EntityObject objReport = new OBRIVIA.Objects.EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                    foreach (DataRow r in tbl.Rows)
                    {
                        r["Description"] = objReport.ParseString(tran.Translate(r["Description"].ToString(), eTranslation_Areas.Objects), false);
                    }
                    Item = SQLUtilities.DataTableToList(tbl, GlobalVars.ConfToken, false)[0];
                }
                return Item;
            }
            else
                throw new ArgumentException("Report not found!");
        }
        /// <summary>
        /// Get report in Base64 string
        /// </summary>
        public static string GetReportPDFBase64(string ObjectName, string ObjectWhere, string ReportName, string ReportWhere, string ReportTypeId, string Params, string Defaults, string HasParams, ConfToken conftoken = null)
        {
            XtraReport myReport = null;

            // A caller-supplied token takes priority. Otherwise the global token is used for every
            // object lookup and entity load below.
            ConfToken conf = conftoken ?? GlobalVars.ConfToken;

            try
            {
                List<KeyValuePairs> ReportParams = null;
                if (String.IsNullOrEmpty(ReportName))
                {
                    throw new LocalizedException("Report name is empty");
                }
                if (String.IsNullOrEmpty(ObjectName))
                {
                    throw new LocalizedException("ObjectName is empty");
                }
                KeyValuePairs[] JsonDefaults = null;
                // Malformed Defaults JSON is ignored and treated as no defaults. Malformed Params
                // JSON, by contrast, goes to the outer catch.
                try
                {
                    if (!Util.IsBlank(Defaults))
                    {
                        JsonDefaults = JsonConvert.DeserializeObject<KeyValuePairs[]>(Defaults);
                    }
                }
                catch (Exception)
                {
                    JsonDefaults = null;
                }
                // Parameters come from one of three sources in priority order: explicit Params
                // JSON, the report's configured parameter defaults when HasParams is not blank, or
                // none at all, in which case ReportParams stays null.
                if (!Util.IsBlank(Params))
                {
                    ReportParams = JsonConvert.DeserializeObject<List<KeyValuePairs>>(Params);
                } else if (!Util.IsBlank(HasParams))
                {
                    ObjectReportsParamCollection paramList;
                    if (conf.ObjectsConfiguration.AllObjects()[ObjectName].IsCollection)
                    {
                        // A collection passes no entity instance to the defaults builder. A single
                        // object passes its loaded instance, so its defaults can come from that
                        // record.
                        paramList = Edit.ReportParamsDefaults(new ReportSettings(ReportName).Params, null, JsonDefaults);
                    } else
                    {
                        paramList = Edit.ReportParamsDefaults(new ReportSettings(ReportName).Params, new EntityObject(ObjectName, ObjectWhere, conf), JsonDefaults);
                    }                    
                    ReportParams = new List<KeyValuePairs>();
                    // Each configured parameter becomes a name and value pair, with the property's
                    // DefaultValue as the value.
                    foreach (ObjectProperty p in paramList.Values)
                    {
                        KeyValuePairs param = new KeyValuePairs
                        {
                            Key = p.Name,
                            Value = p.DefaultValue
                        };
                        ReportParams.Add(param);
                    }
                }
                IEntity objReport = null;
                if (conf.ObjectsConfiguration.AllObjects()[ObjectName].IsCollection)
                {
                    objReport = new EntityCollection(ObjectName, ObjectWhere, conf);
                }
                else
                {
                    objReport = new EntityObject(ObjectName, ObjectWhere, conf);
                }
                // Either of two identifiers selects the DevExpress engine, and any other
                // ReportTypeId falls to the Crystal branch. The non-short-circuit | evaluates both
                // comparisons, which has no side effect here.
                if (ReportTypeId == "00000000-0000-0000-0000-000000000Ma" | ReportTypeId == "1")
                {

                    // Impersonation is turned on only when the ImpersonateReportEngine app setting
                    // exists and equals "true" in any letter case.
                    if(Config.AppSettings.ContainsKey("ImpersonateReportEngine") && Config.AppSettings["ImpersonateReportEngine"].Value.ToLower() == "true")
                    {

                        myReport = (XtraReport)new Impersonate().startImpersonation(() => Reports.getReportDocument(objReport, ReportName, ReportWhere, ReportMode.eReportModes.Portable, ReportParams, conf));
                    } else
                    {
                        myReport = Reports.getReportDocument(objReport, ReportName, ReportWhere, ReportMode.eReportModes.Portable, ReportParams, conf);
                    }
                    

                    
                    // A null report document skips the export, so the method ends by returning the
                    // empty string.
                    if (myReport!=null)
                    {
                        //set collection visualization reports parameters
                        foreach (DevExpress.XtraReports.Parameters.Parameter p in myReport.Parameters)
                        {
                            // Values are copied onto the report's parameters by exact name match,
                            // and the first matching pair wins. A null ReportParams becomes an
                            // empty list, so the report keeps its own values.
                            foreach (KeyValuePairs r in ReportParams ?? new List<KeyValuePairs>())
                            {
                                if (r.Key == p.Name)
                                {
                                    p.Value = r.Value;
                                    break;
                                }
                            }
                        }

                    using (MemoryStream stream = new MemoryStream())
                    {
                        myReport.ExportToPdf(stream);
                        // The return runs before the finally block, so the report is disposed only
                        // after its PDF bytes are captured.
                        return Convert.ToBase64String(stream.ToArray());
                    }
                    }
                }
                else
                {
                    Stream stream;
                    if (Config.AppSettings.ContainsKey("ImpersonateReportEngine") && Config.AppSettings["ImpersonateReportEngine"].Value.ToLower() == "true")
                    {
                        // The Crystal document is built from the entity itself and returns a
                        // stream. That stream is copied into memory so the whole content can be
                        // Base64-encoded.
                        stream = (Stream)new Impersonate().startImpersonation(() => objReport.GetCrystalReportDocument(ReportName, ReportWhere, flxCrystal.ReportMode.eReportModes.Portable, ReportParams).GetReportStream());
                    }
                    else
                    {
                        stream = objReport.GetCrystalReportDocument(ReportName, ReportWhere, flxCrystal.ReportMode.eReportModes.Portable, ReportParams).GetReportStream();
                    }

                    using (MemoryStream newStream = new MemoryStream())
                    {
                        stream.CopyTo(newStream);
                        return Convert.ToBase64String(newStream.ToArray());

                    }
                }
            }
            catch (Exception e)
            {
                // The report is disposed and set to null here, so the finally block does not
                // dispose it a second time.
                if (myReport != null)
                {
                    myReport.Dispose();
                    myReport = null;
                }

                // Exceptions with this particular HResult are swallowed, and the method then
                // returns the empty string. All other exceptions are rethrown wrapped together
                // with the Params text.
                if (e.HResult != -2146233040)
                {
                    throw new LocalizedException(e, "Error: GetReport " + Params);
                }
            }
            finally
            {
                // Make sure the report instance is destroyed properly
                if (myReport != null)
                {
                    myReport.Dispose();
                    myReport = null;
                }
            }

            // Reached only when no DevExpress report was produced or a matching exception was
            // swallowed. Callers get "" instead of Base64 content.
            return "";
        }

        #region ReportExcel

        /// <summary>
        /// Result of an Excel export. Success stays false and Link stays null unless the file was
        /// written.
        /// </summary>
        [Serializable]
        public class ReportExcelHelper
        {
            public bool Success;
            public string Link;
        }

        public static ReportExcelHelper GetReportExcel(string ObjectName, string ObjectWhere, string ReportName, string AdditionalWhere = null, string Params = null, string Defaults = null)
        {
            ReportExcelHelper Report = new ReportExcelHelper();

            Impersonate imp = new Impersonate();
            try
            {
                // Null or blank JSON in either argument gives an empty array. The two arrays are
                // then joined with Params entries first, followed by Defaults.
                KeyValuePairs[] ReportParams = (!Util.IsBlank(Params)) ? JsonConvert.DeserializeObject<KeyValuePairs[]>(Params) ?? Array.Empty<KeyValuePairs>() : Array.Empty<KeyValuePairs>();
                KeyValuePairs[] JsonDefaults = (!Util.IsBlank(Defaults)) ? JsonConvert.DeserializeObject<KeyValuePairs[]>(Defaults) ?? Array.Empty<KeyValuePairs>() : Array.Empty<KeyValuePairs>();
                KeyValuePairs[] AllDefaults = ReportParams.Concat(JsonDefaults).ToArray();

                // The export definition is looked up by AuxCode, with single quotes doubled, among
                // active rows. This lookup runs before impersonation starts.
                EntityObject objAux = new EntityObject("Aux_ObjectsSilverlightMap", "WHERE AuxCode = '" + ReportName?.Replace("'", "''") + "' AND Active = 1", GlobalVars.ConfToken);
                return (ReportExcelHelper)imp.startImpersonation(() =>
                {
                    string SQL;
                    DataSet ExcelDSet;
                    Translator Tran = new Translator();
                    if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        EntityCollection objParent = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                        // ExecProc names the data view to run, with 0 and 1000000 passed as its
                        // range arguments. Collections and single objects call different
                        // GetDataView overloads.
                        ExcelDSet = objParent.GetDataView(objAux["ExecProc"].ToString(), 0, 1000000, AdditionalWhere, null, AllDefaults).DataSet;
                        // Despite its name, SQL holds the translated and parsed Description, which
                        // becomes part of the output file name.
                        SQL = objParent.ParseString(Tran.Translate(objAux["Description"].ToString(), eTranslation_Areas.Objects), false);
                    }
                    else
                    {
                        EntityObject objParent = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                        ExcelDSet = objParent.GetDataView(objAux["ExecProc"].ToString(), 0, 1000000, AdditionalWhere, "", "", null, AllDefaults).DataSet;
                        SQL = objParent.ParseString(Tran.Translate(objAux["Description"].ToString(), eTranslation_Areas.Objects), false);
                    }
                    // The same mapped path is built twice: once to write the file, then again for
                    // the Download object that deletes the file after it is downloaded.
                    if (Util.DataSetToExcel(GlobalVars.ConfToken.MapPath((@"~/Maintenance/Output/mnt_repXLS_" + SQL + ".xlsx")), ExcelDSet))
                    {
                        Download d = new Download();
                        d.Path = GlobalVars.ConfToken.MapPath((@"~/Maintenance/Output/mnt_repXLS_" + SQL + ".xlsx"));
                        d.DeleteAfterDownload = true;
                        Report.Success = true;
                        Report.Link = String.Format("<a href='{0}'>Link</a>", GlobalVars.ConfToken.ResolveUrl(d.GetLink()));
                    }

                    return Report;
                });
            }
            catch (Exception e)
            {
                throw new LocalizedException(e);
            }
        }

        public static ReportExcelHelper GetExcelExport(string ObjectName, string ObjectWhere, string ModuleName, string AdditionalWhere, string[] InactiveFields, List<PropertyOrder> OrderInfo, string ViewId, KeyValuePairs[] Defaults = null)
        {
            ReportExcelHelper Report = new ReportExcelHelper();
            try
            {
                EntityCollection objAux = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                // The export definition row is looked up by Id equal to ModuleName, with quotes
                // doubled.
                EntityObject objReport = new EntityObject("Rpt_ExcelExport", "WHERE Id = '" + ModuleName?.Replace("'", "''") + "'", GlobalVars.ConfToken);
                DataSet ds = GetExcelExportDataSet(objReport, ObjectName, ObjectWhere, AdditionalWhere, OrderInfo, ViewId, Defaults);

                if (!Util.IsBlank(InactiveFields))
                {
                    foreach (string f in InactiveFields)
                    {
                        // Listed columns are removed from the first table only.
                        // DataColumnCollection.Remove throws for a name that is not present, which
                        // ends in the catch below.
                        ds.Tables[0].Columns.Remove(f);
                    }
                }

                // Naming rules: a Title of "*" uses the collection's Description, and a blank
                // result falls back to ModuleName. For example, Title "Sales" becomes "Sales_"
                // followed by a 32-hex-digit GUID, so repeated exports never overwrite each other.
                string ExportedFilename = objReport["Title"].ToString();
                if(ExportedFilename == "*")
                {
                    ExportedFilename = objAux.Description;
                }
                if (Util.IsBlank(ExportedFilename))
                {
                    ExportedFilename = ModuleName;
                }
                ExportedFilename += "_" + Guid.NewGuid().ToString("N");

                if (Util.DataSetToExcel(GlobalVars.ConfToken.MapPath(@"~/Maintenance/Output/mnt_repXLS_" + ExportedFilename + ".xlsx"), ds))
                {
                    Download d = new Download();
                    d.Path = GlobalVars.ConfToken.MapPath(@"~/Maintenance/Output/mnt_repXLS_" + ExportedFilename + ".xlsx");
                    d.DeleteAfterDownload = true;
                    Report.Success = true;
                    Report.Link = String.Format("<a href='{0}'>Link</a>", GlobalVars.ConfToken.ResolveUrl(d.GetLink()));
                }
                return Report;
            }
            catch (Exception e)
            {
                throw new LocalizedException(e);
            }
        }

        private static DataSet GetExcelExportDataSet(EntityObject objReport, string ObjectName, string ObjectWhere, string AdditionalWhere, List<PropertyOrder> OrderInfo, string ViewId, KeyValuePairs[] Defaults)
        {
            if (!Util.IsBlank(AdditionalWhere))
            {
                // The two filters are combined into one clause. For example, ObjectWhere "Status =
                // 1" and AdditionalWhere "Year = 2020" give "WHERE (Status = 1) AND (Year =
                // 2020)".
                ObjectWhere = "WHERE (" + ObjectWhere + ")" + " AND (" + AdditionalWhere + ")";
            }
            string SQL;
            string CS;
            // EntityType chooses the SQL source. "Entity" uses the definition's own query and
            // connection. "Collection" uses the collection's list template. Any other value uses
            // an Aux_ObjectsCollectionReports row for the given view.
            if (objReport["EntityType"].ToString() == "Entity")
            {
                CS = objReport["ConnId"].ToString();
                SQL = objReport["SQLQuery"].ToString();
            }
            else if (objReport["EntityType"].ToString() == "Collection")
            {
                EntityCollection objParent = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                // The template gets all rows and the requested order. Its TableSQL is stored
                // encrypted, so it is decrypted before use.
                Template tmp = objParent.GetDefaultEditListTemplate(0, Int32.MaxValue, AdditionalWhere, OrderInfo);
                SQL = (new Encryption()).DeCrypt(tmp.TableSQL);
                CS = objParent.Configuration.ConnStringId;
                // In the collection branches, ObjectWhere is replaced by the collection's own
                // Where. The merged filter above then affects only how the collection was loaded.
                ObjectWhere = objParent.Where;
            }
            else
            {
                EntityCollection objParent = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                // The row is found by view Id and by the child configuration's object name, among
                // active rows only.
                EntityObject objChild = new EntityObject("Aux_ObjectsCollectionReports", "WHERE Collection_Id = '" + ViewId?.Replace("'", "''") + "' AND Report_id = '" + objParent.ChildConfiguration.ObjectName + @"' AND Active = 1", GlobalVars.ConfToken);
                SQL = objChild["SQLQuery"].ToString();
                CS = objChild["ConnId"].ToString();
                ObjectWhere = objParent.Where;
            }


            SQL = ParseSQLText(SQL, ObjectName, ObjectWhere, Defaults);

            return ExecuteExcelExport(CS, SQL, ObjectWhere, OrderInfo);
        }


        private static DataSet ExecuteExcelExport(string connId, string SQL, string ObjectWhere, List<PropertyOrder> OrderInfo)
        {
            // The connection id is looked up in the current user's connection strings. When the
            // connection defines an SQL context, a DataManager is built that also gets its pre and
            // post context.
            UserConnection uc = GlobalVars.ConfToken.UserSecurity.ConnectionStrings[connId];
            DataManager dm;
            if (uc.SQLContext == null)
            {
                dm = new DataManager(uc.ConnString, uc.DBType);
            }
            else 
            {
                dm = new DataManager(uc.ConnString, uc.DBType, true, uc.SQLContext, uc.PreSQLContext, uc.PostSQLContext);
            }

            // The filter is added before the sort lookup, so the schema probe and the final query
            // both run against the filtered SQL.
            SQL = SQLUtilities.AddWhere(SQL, ObjectWhere, true);
            string sortField = GetSortFieldString(SQL, OrderInfo, dm);
            if (!Util.IsBlank(sortField))
            {
                SQL = SQLUtilities.addOrderBy(SQL, sortField);
            }

            return dm.DataSet(SQL);
        }


        /// <summary>
        /// Each stage below runs only while a "[$" token is still present. Earlier stages therefore
        /// take priority: user security variables first, then the supplied defaults, then tokens
        /// from the loaded collection, and finally the two legacy master tokens.
        /// </summary>
        private static string ParseSQLText(string SQL, string ObjectName, string ObjectWhere, KeyValuePairs[] Defaults)
        {
            if (Util.IsBlank(SQL))
            {
                // Null or blank SQL is returned unchanged, so the Contains calls below never see
                // null.
                return SQL;
            }

            if (SQL.Contains(@"[$"))
            {
                SQL = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(SQL);
            }

            if (!Util.IsBlank(Defaults) && SQL.Contains(@"[$"))
            {
                SQL = Utils.ParseTextWithDefaults(SQL, Defaults);
            }


            // Collection parsing needs both an object name and a filter. Without either, the
            // remaining tokens are left to the legacy replacement.
            if (!Util.IsBlank(ObjectName) && !Util.IsBlank(ObjectWhere) && SQL.Contains(@"[$"))
            {
                EntityCollection objColl = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                SQL = objColl.ParseString(SQL, false); ;
            }

            if (SQL.Contains(@"[$"))  //Legacy for old methods
            {
                SQL = Util.ReplaceStr(SQL, @"[$Master_OBJECTS]", ObjectName);
                SQL = Util.ReplaceStr(SQL, @"[$Master_WHERE]", ObjectWhere);
            }
            return SQL;
        }

        private static string GetSortFieldString(string SQL, List<PropertyOrder> OrderInfo, DataManager dm)
        {
            // Null or empty order info returns null, and the caller then adds no ORDER BY.
            if(Util.IsBlank(OrderInfo))
            {
                return null;
            }
            if(OrderInfo.Count == 0)
            {
                return null;
            }

            DataTable SqlSchemaTable = new System.Data.DataTable();
            // The query is test-run only to read its column schema. On failure, the DataManager's
            // last exception is rethrown.
            if (!dm.TestSql(SQL, ref SqlSchemaTable))
            {
                throw dm.LastException;
            }
            StringBuilder OrderBy = new StringBuilder(); 
            
            foreach (PropertyOrder item in OrderInfo)
            {
                // Sorting uses 1-based column positions, not names, and names are compared
                // case-insensitively. For example, with columns Id, Name, Date and the order Date
                // descending then Name ascending, the result is "3 DESC, 2 ASC".
                for (int i=0; i <= SqlSchemaTable.Columns.Count - 1; i++)
                {
                    if (item.PropertyName.ToLower() == SqlSchemaTable.Columns[i].ColumnName.ToLower())
                    {
                        if (!Util.IsBlank(OrderBy.ToString()))
                            OrderBy.Append(", ");

                        OrderBy.Append((i + 1).ToString() + ((bool)item.Asc ? " ASC" : " DESC").ToString());
                    }
                }
            }
            // Properties that match no column are skipped. If none match, the empty string is
            // returned and the caller leaves the SQL unsorted.
            return OrderBy.ToString();
        }

        #endregion
    }
}
