namespace OBRIVIA
{
    /// <summary>Names and texts of SysProcess's jobs: events, formats, the maintenance setting and the page script.</summary>
    public static class ProcessTexts
    {
        public static string MaintenanceEventName() => "MaintenanceMode";
        public static string RefreshEventName() => "RefreshScreen";
        /// <summary>Both formats drop the seconds, so a time reformatted through them keeps the minute.</summary>
        public static string SourceDateFormat() => "yyyy-MM-dd HH:mm";
        public static string ParseDateFormat() => "yyyy-MM-dd HH:mm";
        public static string MaintenanceDateFormat() => "yyyy-MM-ddTHH:mm:ss";
        /// <summary>The Settings row (db/60_sys.sql) whose value holds the maintenance date.</summary>
        public static string SettingsObjectName() => "Settings";
        public static string SettingsFilter() => "SettingName = 'MaintenanceDate'";
        public static string MaintenanceDateField() => "SettingValue";
        /// <summary>The page's script; {0} is the quoted date or the null literal.</summary>
        public static string MaintenanceScript() => "obrivia.maintenance.setDate({0});";
        public static string NullLiteral() => "null";
        public static string Quote() => "'";
    }
}
