namespace OBRIVIA.flxDataManager
{
    /// <summary>The kind of database a connection is on.</summary>
    public enum eDBType { MSSQLServer, SQLServer = MSSQLServer, MSSQL = MSSQLServer, postgre }
}
