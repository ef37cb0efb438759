namespace OBRIVIA.UI
{
    /// <summary>SQL of the form designer.</summary>
    public static class SQLQueries
    {
        /// <summary>A property's definition (its position and layout), under the column names of the designer's object ad_object_properties; the name in any case, as the table's columns come.</summary>
        public const string Query_GetObjectPropertiesPos = "SELECT * FROM ad_object_properties WHERE ObjectName = @ObjectName AND lower(PropertyName) = lower(@PropertyName)";
    }
}
