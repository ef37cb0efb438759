using System;

namespace OBRIVIA.Utilities.General
{
    public static class StringEnum
    {
        /// <summary>The enum value of that name.</summary>
        public static object Parse(Type type, string value, bool ignoreCase) => Enum.Parse(type, value, ignoreCase);
    }
}
