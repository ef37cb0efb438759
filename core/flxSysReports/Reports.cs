using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using DevExpress.XtraReports.UI;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;
using static OBRIVIA.flxCrystal.ReportMode;

namespace flxSysReports
{
    /// <summary>The application's reports (sysReport): a report's definition loaded into the reporting engine and bound to an object's rows.</summary>
    public static class Reports
    {
        /// <summary>The report definitions read so far, by report name.</summary>
        private static readonly ConcurrentDictionary<string, ReportSettings> schemas = new ConcurrentDictionary<string, ReportSettings>(System.StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// The DevExpress report reportName on the entity's rows that reportWhere (a SQL filter, or blank) also selects; each
        /// parameter given takes its value, the others keep their defaults.
        /// </summary>
        public static XtraReport getReportDocument(IEntity entity, string reportName, string reportWhere, eReportModes mode, List<KeyValuePairs> reportParams, ConfToken confToken)
        {
            ReportSettings settings = GetSettings(reportName, confToken);
            var report = new XtraReport();
            report.LoadLayout(Definition(settings));
            report.DataSource = Data(entity, reportWhere);
            foreach (DevExpress.XtraReports.Parameters.Parameter parameter in report.Parameters)
            {
                KeyValuePairs value = reportParams?.Find(p => p.Key == parameter.Name);
                if (value != null)
                {
                    parameter.Value = value.Value;
                }
            }
            return report;
        }

        /// <summary>Forgets the report definitions read so far: the next report reads its definition again.</summary>
        public static void clearSchemas()
        {
            schemas.Clear();
        }

        internal static ReportSettings GetSettings(string reportName, ConfToken confToken)
        {
            return schemas.GetOrAdd(reportName, name => new ReportSettings(name, confToken));
        }

        internal static Stream Definition(ReportSettings settings) => new MemoryStream(Encoding.UTF8.GetBytes(settings.Layout));

        /// <summary>The entity's rows (a row's, or a collection's) that reportWhere also selects.</summary>
        internal static DataTable Data(IEntity entity, string reportWhere)
        {
            switch (entity)
            {
                case EntityObject row: return row.GetDataView(null, 0, int.MaxValue, reportWhere, null);
                case EntityCollection rows: return rows.GetDataView(null, 0, int.MaxValue, reportWhere);
                default: return null;
            }
        }
    }
}
