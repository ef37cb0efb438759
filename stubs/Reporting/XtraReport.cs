// DevExpress XtraReports stand-in (not DevExpress): no renderer. A report loads its definition (ReportLayout's XML
// form), is bound to a DataTable or DataSet and exports a PDF that lists its title, parameters and the data's rows.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DevExpress.XtraReports.Parameters;
using OBRIVIA.Stubs.Reporting;

namespace DevExpress.XtraReports.UI
{
    public class XtraReport : IDisposable
    {
        private ReportLayout layout;

        /// <summary>The report's parameters, as its definition declares them.</summary>
        public List<Parameter> Parameters { get; } = new List<Parameter>();
        public object DataSource { get; set; }
        public string DataMember { get; set; }

        /// <summary>Loads the report's definition; its parameters take their default values.</summary>
        public void LoadLayout(Stream stream)
        {
            layout = ReportLayout.Load(stream);
            Parameters.Clear();
            Parameters.AddRange(layout.Parameters.Select(p => new Parameter { Name = p.Key, Value = p.Value }));
        }

        public void ExportToPdf(Stream stream)
        {
            if (layout == null)
            {
                throw new InvalidOperationException("The report has no definition loaded.");
            }
            PdfListing.Write(stream, layout.Lines(ReportLayout.Table(DataSource, DataMember), Parameters.Select(p => new KeyValuePair<string, object>(p.Name, p.Value))));
        }

        public void ExportToPdf(string path)
        {
            using (FileStream file = File.Create(path))
            {
                ExportToPdf(file);
            }
        }

        public void Dispose()
        {
            layout = null;
            DataSource = null;
        }
    }
}
