namespace OBRIVIA.UI
{
    /// <summary>SQL of the form designer.</summary>
    public static class SQLQueries
    {
        /// <summary>A property's row of sysObjectProperty (its position and layout).</summary>
        public const string Query_GetObjectPropertiesPos = "SELECT * FROM sysObjectProperty WHERE ObjectName = @ObjectName AND PropertyName = @PropertyName";
    }
}
