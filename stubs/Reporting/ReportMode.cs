// Crystal reports stand-in (not Crystal): the modes a report is produced in; the stand-in produces every one as a PDF.
namespace OBRIVIA.flxCrystal
{
    public class ReportMode
    {
        public enum eReportModes { Portable }
    }
}
