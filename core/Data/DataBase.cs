using OBRIVIA.Web;

namespace OBRIVIA.Data
{
    /// <summary>The databases of the installation.</summary>
    public static class DataBase
    {
        /// <summary>The name of the connection to the installed (configuration) database.</summary>
        public static string GetInstalledDataBase() => GlobalVars.ConnStringConfig;
    }
}
