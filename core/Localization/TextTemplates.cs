/*
 * Fixed English refusal texts, one each for inserting, updating and deleting an object's records,
 * kept as compile-time constants.
 */
namespace OBRIVIA.Localization
{
    /// <summary>Texts of the messages that processes show.</summary>
    public static class TextTemplates
    {
        /// <summary>
        /// Being const, these strings are copied into calling assemblies at compile time, so
        /// changing one requires rebuilding those callers.
        /// </summary>
        public const string MM_SECURITY_INSERTERROR = "You may not insert records of this object.";
        public const string MM_SECURITY_UPDATEERROR = "You may not update records of this object.";
        public const string MM_SECURITY_DELETEERROR = "You may not delete records of this object.";
    }
}
