// Plain stand-in for EO.Pdf (an HTML renderer that the package feed does not serve). Only what CaldaZa's
// CEOPdfHelper calls. A renderer is not rebuilt here: ConvertHtml takes the page's text (markup,
// scripts and styles dropped, entities decoded) and writes it with PdfPig in Helvetica 10 pt into
// the output area of pages of the requested size. Runtime.AddLicense accepts no key:
// this stand-in knows no valid key, so IsLicensed stays False.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text.RegularExpressions;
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
        private const double FontSize = 10, LineHeight = 12;

        public static void ConvertHtml(string html, string fileName, HtmlToPdfOptions options)
        {
            string text = Regex.Replace(html ?? "", @"<(script|style|head)\b.*?</\1\s*>", "", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            text = Regex.Replace(text, @"<(br|/p|/div|/tr|/h\d|/li)\b[^>]*>", "\n", RegexOptions.IgnoreCase);
            text = System.Net.WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", ""));
            var area = options.OutputArea;
            double left = area.Left * 72, top = (options.PageSize.Height - area.Top) * 72, bottom = top - area.Height * 72;
            using (var builder = new PdfDocumentBuilder())
            {
                var font = builder.AddStandard14Font(Standard14Font.Helvetica);
                PdfPageBuilder page = null;
                double y = bottom;
                foreach (var line in Wrap(text, area.Width * 72))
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

        // Printable ASCII only, as PdfPig writes the standard 14 fonts.
        private static List<string> Wrap(string text, double width)
        {
            var res = new List<string>();
            using (var mb = new PdfDocumentBuilder())
            {
            var font = mb.AddStandard14Font(Standard14Font.Helvetica);
            var measure = mb.AddPage(10, 10);
            foreach (var raw in text.Replace("\r", "").Split('\n'))
            {
                string para = Regex.Replace(new string(raw.Select(c => c < 32 || c > 126 ? ' ' : c).ToArray()), " {2,}", " ").Trim();
                var line = "";
                foreach (var word in para.Split(' '))
                {
                    string next = line.Length == 0 ? word : line + " " + word;
                    if (line.Length > 0 && measure.MeasureText(next, FontSize, new PdfPoint(0, 0), font).Last().EndBaseLine.X > width)
                    {
                        res.Add(line);
                        next = word;
                    }
                    line = next;
                }
                res.Add(line);
            }
            }
            return res;
        }
    }
}
