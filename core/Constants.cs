using OBRIVIA.Configuration.Tokens;

namespace OBRIVIA
{
    public static partial class Constants
    {
        public const string INTERNAL_CONNECTION = ConfToken.ConfConnStringIdDefault;
        public const string ID = "id";
        public const string VERSION = "version";
        /// <summary>The application as the error log names it.</summary>
        public const string Product = "OBRIVIA";
        public const string strEmpty = "";
        public const string strEmptyJson = "{}";
        /// <summary>The setting that holds the application's identification for the push service.</summary>
        public const string AppIdHashSetting = "AppIdHash";
        /// <summary>The filter of FLEXIWEB_CHARTSETTINGS on a setting's name, followed by the name as a literal.</summary>
        public const string CHART_SETTING_NAME = "ChartSettingName = ";
        public const string QUOTES = "'";
    }
}
