namespace nu
{
    /// <summary>
    /// The code's own strings, hidden behind accessors; they are not part of the project. Each accessor
    /// that the files in the build call stands here and throws, naming itself.
    /// </summary>
    public static class oc
    {
        private static string Hidden(string accessor) => throw new System.NotSupportedException("hidden string oc." + accessor + " is not part of the project");

        public static string A() => Hidden(nameof(A));
        public static string kF() => Hidden(nameof(kF));
    }
}
