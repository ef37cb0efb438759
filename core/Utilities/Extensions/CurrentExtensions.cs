using System.Reflection;

namespace OBRIVIA.Utilities.Extensions
{
    /// <summary>The versions of what is running, as the current request sees them.</summary>
    public static class CurrentExtensions
    {
        /// <summary>The framework's version: that of the core assembly ("1.0.0.0").</summary>
        public static string getCurrentObriviaVersion(this ICurrent current)
        {
            return typeof(ICurrent).Assembly.GetName().Version.ToString();
        }

        /// <summary>The version of the product that ProductName names: the ProductVersion setting.</summary>
        public static string getCurrentProductVersion(this ICurrent current)
        {
            return Config.AppSettings["ProductVersion"].Value;
        }
    }
}
