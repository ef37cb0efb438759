using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A parameter of a report (a row of sysReportParam).</summary>
    [Serializable]
    public class ObjectReportsParam : ObjectProperty
    {
        public ObjectReportsParam() { }
    }
}
