// DevExpress XtraReports stand-in (not DevExpress): a report parameter, by name.
namespace DevExpress.XtraReports.Parameters
{
    public class Parameter
    {
        public string Name { get; set; }
        public object Value { get; set; }
    }
}
