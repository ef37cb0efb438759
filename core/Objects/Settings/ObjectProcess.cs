/*
 * Loads the processes and reports that an object's menu offers, from sysObjectProcess and
 * sysObjectReport. Each Load keys its results by name in a case-insensitive dictionary. Both build
 * their query through the shared MenuRows, which filters by object and, when a name is given, by
 * that one name, sorting by MenuOrder. A null name loads every row of the object.
 */
using System;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A process that an object's menu offers (a row of sysObjectProcess).</summary>
    [Serializable]
    public class ObjectProcess
    {
        public string ProcessName { get; set; }
        /// <summary>The object whose menu offers the process.</summary>
        public string ObjectName { get; set; }
        public string MenuText { get; set; }
        public string IconClass { get; set; }
        public string TargetId { get; set; }
        public string Defaults { get; set; }

        /// <summary>The object's processes (only processName's when given), by process name, in menu order.</summary>
        internal static Dictionary<string, ObjectProcess> Load(ConfToken confToken, string objectName, string processName)
        {
            var processes = new Dictionary<string, ObjectProcess>(StringComparer.OrdinalIgnoreCase);
            foreach (DataRow row in MenuRows(confToken, "select ProcessName, MenuText, IconClass, TargetId, Defaults from sysObjectProcess", objectName, "ProcessName", processName).Rows)
            {
                // Add throws on a duplicate key, and keys ignore case, so rows named "Print" and
                // "PRINT" fail the load. ObjectName is left unset here.
                processes.Add((string)row["ProcessName"], new ObjectProcess
                {
                    ProcessName = (string)row["ProcessName"],
                    MenuText = Util.ObjectToStr(row["MenuText"]),
                    IconClass = Util.ObjectToStr(row["IconClass"]),
                    TargetId = Util.ObjectToStr(row["TargetId"]),
                    Defaults = Util.ObjectToStr(row["Defaults"])
                });
            }
            return processes;
        }

        internal static DataTable MenuRows(ConfToken confToken, string select, string objectName, string nameField, string name)
        {
            DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
            var values = new BaseCollection { { "@ObjectName", objectName } };
            // @Name is added only when the name clause is appended below, so the parameters always
            // match the query text.
            if (name != null)
            {
                values.Add("@Name", name);
            }
            // A null table is taken as a failed query, and the data manager's LastException is
            // thrown.
            return dm.DataTable(select + " where ObjectName = @ObjectName" + (name == null ? "" : " and " + nameField + " = @Name") + " order by MenuOrder", values)
                ?? throw dm.LastException;
        }
    }

    /// <summary>A report that an object's menu offers (a row of sysObjectReport).</summary>
    [Serializable]
    public class ObjectReport
    {
        public string ReportName { get; set; }
        public string ReportDescrip { get; set; }
        public string IconClass { get; set; }
        public string ParamsTargetId { get; set; }

        /// <summary>The object's reports (only reportName's when given), by report name, in menu order.</summary>
        internal static Dictionary<string, ObjectReport> Load(ConfToken confToken, string objectName, string reportName)
        {
            var reports = new Dictionary<string, ObjectReport>(StringComparer.OrdinalIgnoreCase);
            // Reusing MenuRows requires sysObjectReport to have ObjectName and MenuOrder columns
            // too.
            foreach (DataRow row in ObjectProcess.MenuRows(confToken, "select ReportName, ReportDescrip, IconClass, ParamsTargetId from sysObjectReport", objectName, "ReportName", reportName).Rows)
            {
                reports.Add((string)row["ReportName"], new ObjectReport
                {
                    ReportName = (string)row["ReportName"],
                    ReportDescrip = Util.ObjectToStr(row["ReportDescrip"]),
                    IconClass = Util.ObjectToStr(row["IconClass"]),
                    ParamsTargetId = Util.ObjectToStr(row["ParamsTargetId"])
                });
            }
            return reports;
        }
    }
}
