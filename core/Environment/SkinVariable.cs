using System;

namespace OBRIVIA.Environment
{
    /// <summary>A variable of a skin (e.g. PrimaryColor) and its value.</summary>
    [Serializable]
    public class SkinVariable
    {
        public string VarName { get; set; }
        public string VarValue { get; set; }
    }
}
