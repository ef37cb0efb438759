namespace OBRIVIA.Class
{
    /// <summary>A column (or table) of the schema, by name.</summary>
    public sealed class Column
    {
        public string Name { get; }

        public Column(string name) => Name = name;
    }

    public static class sysUFieldsCols
    {
        public static readonly Column SfIdTag = new Column("SfIdTag");
    }

    public static class sysUEmailTemplateCols
    {
        public static readonly Column SetName = new Column("SetName");
        public static readonly Column SetSendTo = new Column("SetSendTo");
    }

    /// <summary>Tags (ETId) of the field defaults.</summary>
    public static class eTags
    {
        public const int CompanyDelegationDefault = 1;
    }
}
