namespace OBRIVIA.UI
{
    /// <summary>The part of Entity that its record calls share: the empty value and the name its errors are logged under.</summary>
    public partial class Entity
    {
        private const string NA = "";
        private const string ErrorLogDetail = "Entity";
    }
}
