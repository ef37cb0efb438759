// Reporting stand-in (not the DevExpress or Crystal engine): writes lines of text as a plain PDF 1.4 document.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace OBRIVIA.Stubs.Reporting
{
    /// <summary>A PDF of A4 pages, 60 lines of 10-point Helvetica each, text in WinAnsi (Latin-1) encoding.</summary>
    internal static class PdfListing
    {
        private const int LinesPerPage = 60;
        /// <summary>
        /// Characters outside Latin-1 are written as '?' by this encoding's default fallback, so
        /// such text does not appear as a DevExpress or Crystal report would show it.
        /// </summary>
        private static readonly Encoding Latin1 = Encoding.GetEncoding("ISO-8859-1");

        public static void Write(Stream output, IList<string> lines)
        {
            List<List<string>> pages = lines.Select((line, i) => new { line, i }).GroupBy(l => l.i / LinesPerPage, l => l.line).Select(g => g.ToList()).ToList();
            if (pages.Count == 0)
            {
                pages.Add(new List<string>());
            }
            // Objects: 1 catalog, 2 page tree, 3 font, then a page and its content for each page.
            var objects = new List<byte[]>
            {
                Latin1.GetBytes("<< /Type /Catalog /Pages 2 0 R >>"),
                Latin1.GetBytes("<< /Type /Pages /Kids [" + string.Join(" ", pages.Select((p, i) => (4 + 2 * i) + " 0 R")) + "] /Count " + pages.Count + " >>"),
                Latin1.GetBytes("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            };
            for (int i = 0; i < pages.Count; i++)
            {
                var text = new StringBuilder("BT /F1 10 Tf 12 TL 40 800 Td\n");
                foreach (string line in pages[i])
                {
                    text.Append('(').Append(Escape(line)).Append(") Tj T*\n");
                }
                byte[] content = Latin1.GetBytes(text.Append("ET").ToString());
                objects.Add(Latin1.GetBytes("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " + (5 + 2 * i) + " 0 R >>"));
                objects.Add(Latin1.GetBytes("<< /Length " + content.Length + " >>\nstream\n").Concat(content).Concat(Latin1.GetBytes("\nendstream")).ToArray());
            }

            var pdf = new MemoryStream();
            Append(pdf, "%PDF-1.4\n");
            var offsets = new List<long>();
            for (int i = 0; i < objects.Count; i++)
            {
                offsets.Add(pdf.Position);
                Append(pdf, (i + 1) + " 0 obj\n");
                pdf.Write(objects[i], 0, objects[i].Length);
                Append(pdf, "\nendobj\n");
            }
            long xref = pdf.Position;
            Append(pdf, "xref\n0 " + (objects.Count + 1) + "\n0000000000 65535 f \n");
            foreach (long offset in offsets)
            {
                Append(pdf, offset.ToString("D10") + " 00000 n \n");
            }
            Append(pdf, "trailer\n<< /Size " + (objects.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
            pdf.Position = 0;
            pdf.CopyTo(output);
        }

        private static string Escape(string line)
        {
            return (line ?? "").Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)").Replace("\r", " ").Replace("\n", " ");
        }

        private static void Append(Stream stream, string text)
        {
            byte[] bytes = Latin1.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}
