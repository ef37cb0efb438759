using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;

namespace OBRIVIA.Data
{
    public static class DbParameterExtensions
    {
        /// <summary>A copy of each parameter, so the list can be given to another command.</summary>
        public static List<DbParameter> Clone(this List<DbParameter> parameters) => parameters.Select(p => (DbParameter)((ICloneable)p).Clone()).ToList();
    }
}
