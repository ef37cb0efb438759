namespace OBRIVIA.Localization
{
    /// <summary>
    /// The code's own strings, hidden behind accessors (read as properties); they are not part of the project. Each
    /// accessor that the files in the build read stands here and throws, naming itself.
    /// </summary>
    public static class Translations
    {
        private static string Hidden(string accessor) => throw new System.NotSupportedException("hidden string Translations." + accessor + " is not part of the project");

        public static string DZX => Hidden(nameof(DZX));
        public static string DZY => Hidden(nameof(DZY));
        public static string JU => Hidden(nameof(JU));
        public static string cQ => Hidden(nameof(cQ));
        public static string cv => Hidden(nameof(cv));
        public static string dR => Hidden(nameof(dR));
        public static string iQ => Hidden(nameof(iQ));
        public static string iR => Hidden(nameof(iR));
        public static string iS => Hidden(nameof(iS));
        public static string iT => Hidden(nameof(iT));
        public static string iU => Hidden(nameof(iU));
        public static string iV => Hidden(nameof(iV));
        public static string iX => Hidden(nameof(iX));
        public static string iY => Hidden(nameof(iY));
    }
}
