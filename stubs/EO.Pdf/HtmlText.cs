// Shared by the EO.Pdf and EO.WebBrowser stand-ins (compiled into both): a web page's text as
// HtmlToPdf.ConvertHtml writes it and WebView.Print prints it, in lines of Helvetica 10 pt.
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace EO.Pdf
{
    internal static class HtmlText
    {
        internal const double FontSize = 10, LineHeight = 12;

        // Markup, scripts and styles dropped, entities decoded.
        internal static string Of(string html)
        {
            string text = Regex.Replace(html ?? "", @"<(script|style|head)\b.*?</\1\s*>", "", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            text = Regex.Replace(text, @"<(br|/p|/div|/tr|/h\d|/li)\b[^>]*>", "\n", RegexOptions.IgnoreCase);
            return System.Net.WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", ""));
        }

        // Printable ASCII only, as PdfPig writes the standard 14 fonts.
        internal static List<string> Wrap(string text, double width)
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
