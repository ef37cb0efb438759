using System.Collections.Concurrent;
using System.Data;

namespace flxSysReports
{
    /// <summary>The reports' data schemas, kept by report name once read.</summary>
    public static class Reports
    {
        private static readonly ConcurrentDictionary<string, DataSet> schemas = new ConcurrentDictionary<string, DataSet>();

        /// <summary>Forgets every kept schema, so each report reads its schema again.</summary>
        public static void clearSchemas()
        {
            schemas.Clear();
        }
    }
}
