// Reporting stand-in (not the DevExpress or Crystal engine): the definition a report loads, in the stand-in's own XML
// form, e.g. <Report Title="Receipt"><Parameter Name="Company" /><Field Name="Amount" Caption="Paid" /></Report>.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace OBRIVIA.Stubs.Reporting
{
    /// <summary>A report definition: its title, its parameters (name and default value) and the fields it lists, in order.</summary>
    internal class ReportLayout
    {
        public string Title { get; private set; } = "";
        public List<KeyValuePair<string, string>> Parameters { get; } = new List<KeyValuePair<string, string>>();
        public List<KeyValuePair<string, string>> Fields { get; } = new List<KeyValuePair<string, string>>();

        public static ReportLayout Load(Stream stream)
        {
            XElement report = XDocument.Load(stream).Root;
            if (report == null || report.Name.LocalName != "Report")
            {
                throw new InvalidDataException("A report definition is a <Report> element.");
            }
            var layout = new ReportLayout { Title = (string)report.Attribute("Title") ?? "" };
            foreach (XElement parameter in report.Elements("Parameter"))
            {
                layout.Parameters.Add(new KeyValuePair<string, string>(Required(parameter, "Name"), (string)parameter.Attribute("Value")));
            }
            foreach (XElement field in report.Elements("Field"))
            {
                string name = Required(field, "Name");
                layout.Fields.Add(new KeyValuePair<string, string>(name, (string)field.Attribute("Caption") ?? name));
            }
            return layout;
        }

        private static string Required(XElement element, string attribute)
        {
            return (string)element.Attribute(attribute) ?? throw new InvalidDataException("A report's <" + element.Name.LocalName + "> has no " + attribute + ".");
        }

        /// <summary>The report's lines: the title, each parameter with its value, the captions, then each row's fields.</summary>
        public List<string> Lines(DataTable data, IEnumerable<KeyValuePair<string, object>> parameterValues)
        {
            var lines = new List<string> { Title };
            foreach (KeyValuePair<string, object> parameter in parameterValues)
            {
                lines.Add(parameter.Key + ": " + Convert.ToString(parameter.Value, System.Globalization.CultureInfo.InvariantCulture));
            }
            lines.Add(string.Join(" | ", Fields.Select(f => f.Value)));
            foreach (DataRow row in data?.Rows.Cast<DataRow>() ?? Enumerable.Empty<DataRow>())
            {
                lines.Add(string.Join(" | ", Fields.Select(f => Value(row, f.Key))));
            }
            return lines;
        }

        private static string Value(DataRow row, string field)
        {
            if (!row.Table.Columns.Contains(field))
            {
                throw new InvalidOperationException("The report's field " + field + " is not in its data.");
            }
            return Convert.ToString(row[field], System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>The rows of a data source: a table, the first table of a data set, or none.</summary>
        public static DataTable Table(object dataSource, string dataMember)
        {
            switch (dataSource)
            {
                case null: return null;
                case DataTable table: return table;
                case DataSet set: return string.IsNullOrEmpty(dataMember) ? set.Tables[0] : set.Tables[dataMember];
                default: throw new NotSupportedException("The reporting stand-in binds a DataTable or a DataSet, not " + dataSource.GetType().Name + ".");
            }
        }
    }
}
