/*
 * Loads one report's definition from the configuration database. Its sysReport row fills the
 * read-only properties, then its parameters are read in ParamOrder, then the dependencies between
 * those parameters are added. All three queries go through one DataManager taken from the token's
 * connection, and they share the same @ReportName parameter collection.
 */
using System;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A report's row of sysReport: its definition (the reporting engine's layout) and its parameters (sysReportParam).</summary>
    [Serializable]
    public class ReportSettings
    {
        public string ReportName { get; }
        public string Description { get; }
        /// <summary>"1": a DevExpress report; anything else: a Crystal report.</summary>
        public string ReportTypeId { get; }
        public string Layout { get; }
        public string ReportDescrip => Description;
        /// <summary>The form-logic process run when the report's parameters form opens.</summary>
        public string LoadProcessName { get; }
        public ObjectReportsParamCollection Params { get; } = new ObjectReportsParamCollection();

        /// <summary>The report of that name, read for the session's user.</summary>
        public ReportSettings(string reportName) : this(reportName, GlobalVars.ConfToken) { }

        public ReportSettings(string reportName, ConfToken confToken)
        {
            DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
            var name = new BaseCollection { { "@ReportName", reportName } };
            // A null table means the query failed, so the DataManager's last exception is rethrown
            // rather than reporting the report as missing.
            DataTable report = dm.DataTable("select ReportName, Description, ReportTypeId, Layout, LoadProcessName from sysReport where ReportName = @ReportName", name)
                ?? throw dm.LastException;
            // Only the first row is read below; no row at all becomes a LocalizedException that
            // names the report.
            if (report.Rows.Count == 0)
            {
                throw new LocalizedException("Report " + reportName + " is not configured.");
            }
            // ReportName is cast, so the column must hold text; the optional columns go through
            // Util.ObjectToStr instead.
            ReportName = (string)report.Rows[0]["ReportName"];
            Description = Util.ObjectToStr(report.Rows[0]["Description"]);
            ReportTypeId = Util.ObjectToStr(report.Rows[0]["ReportTypeId"]);
            Layout = Util.ObjectToStr(report.Rows[0]["Layout"]);
            LoadProcessName = Util.ObjectToStr(report.Rows[0]["LoadProcessName"]);
            // Parameters are added in ParamOrder, keyed by their Name.
            foreach (DataRow param in dm.DataTable("select * from sysReportParam where ReportName = @ReportName order by ParamOrder", name).Rows)
            {
                var reportParam = ObjectProperty.FromRow<ObjectReportsParam>(param);
                // DefaultValue is set after FromRow, as the row's text.
                reportParam.DefaultValue = Util.ObjectToStr(param["DefaultValue"]);
                Params.Add(reportParam.Name, reportParam);
            }
            // This runs after the loop, once Params holds every parameter of the report.
            ObjectProperty.AddDependencies(Params, dm.DataTable("select * from sysReportParamDependency where ReportName = @ReportName", name));
        }
    }
}
