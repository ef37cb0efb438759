using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A report's parameters, by name.</summary>
    [Serializable]
    public class ObjectReportsParamCollection : ObjectPropertyCollection
    {
    }
}
