namespace OBRIVIA.Utilities.General
{
    /// <summary>A setting's value (Rss.GetVersionInfo reads the settings through it).</summary>
    public interface ISetting
    {
        string Value { get; }
    }
}
