/*
 * Holds shared Column instances, each built once from a database name and reached through the
 * static fields of small classes grouped by that name's prefix.
 */
using OBRIVIA.Class;

namespace OBRIVIA.Users
{
    public static class sysUUsersCols
    {
        /// <summary>
        /// Unlike the other fields, this one is built from the name its class carries without the
        /// Cols ending.
        /// </summary>
        public static readonly Column UserTable = new Column("sysUUsers");
        public static readonly Column SuIdCo = new Column("SuIdCo");
    }

    public static class sysUEmployeeCols
    {
        public static readonly Column SeId = new Column("SeId");
        public static readonly Column SeLogin = new Column("SeLogin");
        public static readonly Column SeName = new Column("SeName");
        public static readonly Column SeSurName = new Column("SeSurName");
        public static readonly Column SeEMail = new Column("SeEMail");
        public static readonly Column SeIdDept = new Column("SeIdDept");
        public static readonly Column SeIdDEle = new Column("SeIdDEle");
        public static readonly Column SeDelId = new Column("SeDelId");
    }

    public static class sysUEmListCols
    {
        public static readonly Column SuIdUser = new Column("SuIdUser");
    }
}
