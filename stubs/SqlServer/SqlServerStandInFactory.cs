// Stand-in for SQL Server (not available on these machines): an ADO.NET provider, registered in
// <system.data><DbProviderFactories> under the invariant name "OBRIVIA.Stubs.SqlServer", that hands
// every command to PostgreSQL through Npgsql. Connection strings are Npgsql connection strings.
// What it adapts of T-SQL is listed at the top of SqlServerStandInCommand.cs.
using System.Data.Common;

namespace OBRIVIA.Stubs.SqlServer
{
    public sealed class SqlServerStandInFactory : DbProviderFactory
    {
        public static readonly SqlServerStandInFactory Instance = new SqlServerStandInFactory();

        public override DbConnection CreateConnection() => new SqlServerStandInConnection();
        public override DbCommand CreateCommand() => new SqlServerStandInCommand();
        public override DbParameter CreateParameter() => new SqlServerStandInParameter();
        public override DbDataAdapter CreateDataAdapter() => new SqlServerStandInDataAdapter();
    }

    // DbDataAdapter runs its commands through IDbCommand, so the stand-in commands adapt themselves.
    public sealed class SqlServerStandInDataAdapter : DbDataAdapter
    {
        public SqlServerStandInDataAdapter() { }
        public SqlServerStandInDataAdapter(DbCommand selectCommand) { SelectCommand = selectCommand; }
    }
}
