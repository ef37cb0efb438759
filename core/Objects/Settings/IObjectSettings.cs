namespace OBRIVIA.Objects.Settings
{
    /// <summary>An object's settings as pages and security read them.</summary>
    public interface IObjectSettings
    {
        string ObjectName { get; }
        string TableName { get; }
    }
}
