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
        public static string Bj() => Hidden(nameof(Bj));
        public static string Bo() => Hidden(nameof(Bo));
        public static string Bs() => Hidden(nameof(Bs));
        public static string EC() => Hidden(nameof(EC));
        public static string KC() => Hidden(nameof(KC));
        public static string KG() => Hidden(nameof(KG));
        public static string KH() => Hidden(nameof(KH));
        public static string KJ() => Hidden(nameof(KJ));
        public static string KK() => Hidden(nameof(KK));
        public static string KM() => Hidden(nameof(KM));
        public static string KO() => Hidden(nameof(KO));
        public static string KS() => Hidden(nameof(KS));
        public static string KT() => Hidden(nameof(KT));
        public static string KV() => Hidden(nameof(KV));
        public static string KW() => Hidden(nameof(KW));
        public static string Kb() => Hidden(nameof(Kb));
        public static string Kf() => Hidden(nameof(Kf));
        public static string Kg() => Hidden(nameof(Kg));
        public static string Kj() => Hidden(nameof(Kj));
        public static string Kl() => Hidden(nameof(Kl));
        public static string Kp() => Hidden(nameof(Kp));
        public static string Ks() => Hidden(nameof(Ks));
        public static string Ku() => Hidden(nameof(Ku));
        public static string Kv() => Hidden(nameof(Kv));
        public static string Kw() => Hidden(nameof(Kw));
        public static string aO() => Hidden(nameof(aO));
        public static string bD() => Hidden(nameof(bD));
        public static string cC() => Hidden(nameof(cC));
        public static string cw() => Hidden(nameof(cw));
        public static string eC() => Hidden(nameof(eC));
        public static string kC() => Hidden(nameof(kC));
        public static string kD() => Hidden(nameof(kD));
        public static string kE() => Hidden(nameof(kE));
        public static string kc() => Hidden(nameof(kc));
        public static string kd() => Hidden(nameof(kd));
        public static string ke() => Hidden(nameof(ke));
        public static string v() => Hidden(nameof(v));
    }
}
