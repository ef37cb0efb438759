using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>The parameters of a report, by name.</summary>
    [Serializable]
    public class ObjectReportsParamCollection : ObjectPropertyCollection
    {
        public ObjectReportsParamCollection() { }

        protected ObjectReportsParamCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }
}
