namespace OBRIVIA.Processing
{
    /// <summary>A parameter of a process as its code or stored procedure declares it.</summary>
    public class BasicParam
    {
        public string Name { get; set; }
        /// <summary>The parameter's type: the .NET type's name, or the database's.</summary>
        public string ParamType { get; set; }
        /// <summary>The editor the parameter gets on a form (1: a text box).</summary>
        public int ControlType { get; set; } = 1;
    }
}
