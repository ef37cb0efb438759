// Crystal reports stand-in (not Crystal): no renderer. A document is its definition (ReportLayout's XML form), the
// data bound to it and its parameter values; its stream is a PDF that lists them.
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using OBRIVIA.Stubs.Reporting;

namespace OBRIVIA.flxCrystal
{
    public class CrystalReportDocument
    {
        private readonly ReportLayout layout;
        private readonly DataTable data;
        private readonly List<KeyValuePair<string, object>> parameters;

        /// <summary>The report of definition, on data; a parameter without a value given takes the definition's default.</summary>
        public CrystalReportDocument(Stream definition, DataTable data, IDictionary<string, object> parameterValues)
        {
            layout = ReportLayout.Load(definition);
            this.data = data;
            parameters = layout.Parameters.Select(p => new KeyValuePair<string, object>(p.Key, parameterValues != null && parameterValues.TryGetValue(p.Key, out object value) ? value : p.Value)).ToList();
        }

        /// <summary>The report as a PDF, read from its start.</summary>
        public Stream GetReportStream()
        {
            var stream = new MemoryStream();
            PdfListing.Write(stream, layout.Lines(data, parameters));
            stream.Position = 0;
            return stream;
        }
    }
}
