using System;
using System.Data;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A report's row of sysReport and its parameters (sysReportParam, configured as an object's properties).</summary>
    [Serializable]
    public class ReportSettings
    {
        public string ReportName { get; }
        public string ReportDescrip { get; }
        public string LoadProcessName { get; }
        public ObjectReportsParamCollection Params { get; } = new ObjectReportsParamCollection();

        public ReportSettings(string reportName)
        {
            var confToken = GlobalVars.ConfToken;
            DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
            var name = new BaseCollection { { "@ReportName", reportName } };
            DataTable report = dm.DataTable("select ReportName, ReportDescrip, LoadProcessName from sysReport where ReportName = @ReportName", name) ?? throw dm.LastException;
            if (report.Rows.Count == 0)
            {
                throw new LocalizedException("Report " + reportName + " is not configured.");
            }
            ReportName = (string)report.Rows[0]["ReportName"];
            ReportDescrip = Util.ObjectToStr(report.Rows[0]["ReportDescrip"]);
            LoadProcessName = Util.ObjectToStr(report.Rows[0]["LoadProcessName"]);
            foreach (DataRow row in dm.DataTable("select * from sysReportParam where ReportName = @ReportName order by PropertyOrder", name).Rows)
            {
                Params.Add((string)row["PropertyName"], ObjectProperty.FromRow<ObjectReportsParam>(row));
            }
        }
    }
}
