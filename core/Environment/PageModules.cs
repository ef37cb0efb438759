using System;
using System.Collections.Generic;

namespace OBRIVIA.Environment
{
    /// <summary>A page's modules by module name, in their order.</summary>
    [Serializable]
    public class PageModules : Dictionary<string, PageModule>
    {
        public PageModules() : base(StringComparer.OrdinalIgnoreCase) { }

        protected PageModules(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }
}
