using System.Collections.Generic;
using System.Linq;
using OBRIVIA.flxCrystal;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects
{
    /// <summary>The reports of an object's rows (a row's, or a collection's).</summary>
    public static class EntityReports
    {
        /// <summary>The Crystal report reportName on the entity's rows that reportWhere (a SQL filter, or blank) also selects, with the parameter values given.</summary>
        public static CrystalReportDocument GetCrystalReportDocument(this IEntity entity, string reportName, string reportWhere, ReportMode.eReportModes mode, List<KeyValuePairs> reportParams)
        {
            ReportSettings settings = flxSysReports.Reports.GetSettings(reportName, entity.ConfToken);
            return new CrystalReportDocument(flxSysReports.Reports.Definition(settings), flxSysReports.Reports.Data(entity, reportWhere),
                (reportParams ?? new List<KeyValuePairs>()).GroupBy(p => p.Key).ToDictionary(p => p.Key, p => p.Last().Value));
        }
    }
}
