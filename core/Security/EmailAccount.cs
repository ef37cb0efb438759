namespace OBRIVIA.Security
{
    /// <summary>A mail account: its address and the name mail from it shows.</summary>
    public class EmailAccount
    {
        public string Account { get; set; }
        public string VisibleName { get; set; }
    }
}
