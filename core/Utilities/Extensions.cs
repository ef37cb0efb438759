using OBRIVIA.Utilities.General;

namespace OBRIVIA.Utilities.SQL
{
    public static class ObjectExtensions
    {
        /// <summary>True for null, DBNull and white space (Util.IsBlank).</summary>
        public static bool IsBlank(this object value) => Util.IsBlank(value);
    }
}
