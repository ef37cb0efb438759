namespace OBRIVIA.Objects
{
    /// <summary>A column of an object's data view: its name and its type's name.</summary>
    public class DataViewFieldSchema
    {
        public string FieldName { get; set; }
        public string FieldType { get; set; }
    }
}
