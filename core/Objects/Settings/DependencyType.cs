namespace OBRIVIA.Objects.Settings
{
    /// <summary>The state of a property that a dependency sets.</summary>
    public enum DependencyType { Custom, Enabled, Visibility, Required, SQL, Value, Class, Label }
}
