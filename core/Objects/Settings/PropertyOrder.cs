using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>An order a grid asks for: a property (column) and its direction.</summary>
    [Serializable]
    public class PropertyOrder
    {
        public string PropertyName { get; set; }
        public bool Asc { get; set; } = true;
    }
}
