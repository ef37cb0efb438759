namespace OBRIVIA.Objects.Settings
{
    /// <summary>A dependency's SQL sentence that failed, shown to administrators.</summary>
    public class DependencyError
    {
        public DependencyType Type { get; set; }
        public string LastExceptionMessage { get; set; }
        public string SqlSentence { get; set; }
    }
}
