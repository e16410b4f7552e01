// Plain stand-in for EO.Pdf (an HTML renderer that the package feed does not serve). Only what CaldaZa's
// CEOPdfHelper calls. A renderer is not rebuilt here: ConvertHtml takes the page's text (HtmlText.cs:
// markup, scripts and styles dropped, entities decoded) and writes it with PdfPig in Helvetica 10 pt into
// the output area of pages of the requested size. Runtime.AddLicense accepts no key:
// this stand-in knows no valid key, so IsLicensed stays False.
using System;
using System.Drawing;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace EO.Pdf
{
    public static class Runtime
    {
        public static bool IsLicensed => false;
        public static void AddLicense(string license) { }
    }

    public class HtmlToPdfOptions
    {
        // Inches.
        public SizeF PageSize { get; set; } = new SizeF(8.5f, 11f);
        public RectangleF OutputArea { get; set; } = new RectangleF(1f, 1f, 6.5f, 9f);
        public int MaxLoadWaitTime { get; set; }
        public string BaseUrl { get; set; }
    }

    public static class HtmlToPdf
    {
        private const double FontSize = HtmlText.FontSize, LineHeight = HtmlText.LineHeight;

        public static void ConvertHtml(string html, string fileName, HtmlToPdfOptions options)
        {
            string text = HtmlText.Of(html);
            var area = options.OutputArea;
            double left = area.Left * 72, top = (options.PageSize.Height - area.Top) * 72, bottom = top - area.Height * 72;
            using (var builder = new PdfDocumentBuilder())
            {
                var font = builder.AddStandard14Font(Standard14Font.Helvetica);
                PdfPageBuilder page = null;
                double y = bottom;
                foreach (var line in HtmlText.Wrap(text, area.Width * 72))
                {
                    if (page == null || y - LineHeight < bottom)
                    {
                        page = builder.AddPage(options.PageSize.Width * 72, options.PageSize.Height * 72);
                        y = top;
                    }
                    y -= LineHeight;
                    if (line.Length > 0)
                        page.AddText(line, FontSize, new PdfPoint(left, y), font);
                }
                if (page == null)
                    builder.AddPage(options.PageSize.Width * 72, options.PageSize.Height * 72);
                System.IO.File.WriteAllBytes(fileName, builder.Build());
            }
        }
    }
}
