using System.Data;
using System.Data.Common;

namespace OBRIVIA.Data
{
    /// <summary>The data provider of a data manager's connection, which makes parameters of its own type.</summary>
    public class DbConnector
    {
        private readonly string providerName;

        public DbConnector(string providerName)
        {
            this.providerName = providerName;
        }

        /// <summary>A parameter of the provider with that name, type and size (-1: no limit).</summary>
        public DbParameter GetDbParameter(string name, DbType type, int size)
        {
            DbParameter parameter = Config.GetFactory(providerName).CreateParameter();
            parameter.ParameterName = name;
            parameter.DbType = type;
            parameter.Size = size;
            return parameter;
        }
    }
}
