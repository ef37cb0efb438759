using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using OBRIVIA.Data;
using OBRIVIA.flxDataManager;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>Every configured object's settings as the system sees them (every right), read from the configuration database.</summary>
    [Serializable]
    public class SystemObjectSettings
    {
        private readonly Dictionary<string, ObjectSettings> objects = new Dictionary<string, ObjectSettings>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Reads every object of sysObject on the configuration database; the callers pass useContext false.</summary>
        public SystemObjectSettings(string confConnString, eDBType dbType, bool useContext)
        {
            var dm = new DataManager(confConnString, dbType, useContext);
            try
            {
                DataTable names = dm.DataTable("select ObjectName from sysObject order by ObjectName") ?? throw dm.LastException;
                foreach (DataRow name in names.Rows)
                {
                    objects.Add((string)name["ObjectName"], new ObjectSettings((string)name["ObjectName"], dm, null));
                }
            }
            finally
            {
                dm.Close();
            }
        }

        /// <summary>Every object's settings, by object name.</summary>
        public Dictionary<string, ObjectSettings> Objects() => objects;

        /// <summary>The settings of the objects that stand for a collection of rows, by object name.</summary>
        public Dictionary<string, ObjectSettings> Collections() => objects.Values.Where(o => o.IsCollection).ToDictionary(o => o.ObjectName, StringComparer.OrdinalIgnoreCase);
    }
}
