// Plain stand-in for EO.WebBrowser (a browser engine that the package feed does not serve). Only what
// CaldaZa's CEOPdfHelper calls. A browser is not rebuilt here: LoadUrlAndWait checks that the page
// file is there, and Print prints what the EO.Pdf stand-in's conversion writes, the page's text
// (stubs/EO.Pdf/HtmlText.cs, compiled in here too), in Helvetica 10 pt lines through
// System.Drawing.Printing to the printer of the PrinterSettings handed in, with its copies and
// collation; the page settings are left to the printer's defaults.
// Runtime.AddLicense accepts no key: this stand-in knows no valid key, so IsLicensed stays False.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;

namespace EO.WebBrowser
{
    public static class Runtime
    {
        public static bool IsLicensed => false;
        public static void AddLicense(string license) { }
    }

    public class ThreadRunner : IDisposable
    {
        public WebView CreateWebView() => new WebView();
        public void Dispose() { }
    }

    public class WebView : IDisposable
    {
        private string m_sFile;

        public string Url { get; private set; }

        public void LoadUrlAndWait(string url)
        {
            var uri = new Uri(url, UriKind.RelativeOrAbsolute);
            m_sFile = !uri.IsAbsoluteUri || uri.IsFile ? (uri.IsAbsoluteUri ? uri.LocalPath : url) : null;
            if (m_sFile != null && !File.Exists(m_sFile))
                throw new FileNotFoundException("Page not found", url);
            Url = url;
        }

        public void Print(PrinterSettings printerSettings, PageSettings pageSettings)
        {
            if (m_sFile == null)
                throw new NotSupportedException("This stand-in prints local pages only.");
            string text = EO.Pdf.HtmlText.Of(File.ReadAllText(m_sFile));
            Queue<string> lines = null;
            using (var pd = new PrintDocument())
            using (var font = new Font("Helvetica", (float)EO.Pdf.HtmlText.FontSize, GraphicsUnit.Point))
            {
                pd.PrinterSettings.PrinterName = printerSettings.PrinterName;
                if (!pd.PrinterSettings.IsValid)
                    throw new InvalidPrinterException(pd.PrinterSettings);
                pd.PrinterSettings.Copies = Math.Max((short)1, printerSettings.Copies);
                pd.PrinterSettings.Collate = printerSettings.Collate;
                pd.DocumentName = Path.GetFileName(m_sFile);
                pd.PrintController = new StandardPrintController();
                pd.PrintPage += (s, e) =>
                {
                    // Drawn in points (bounds are in hundredths of an inch): lines as wide as the margins hold, 12 pt apart.
                    var area = RectangleF.FromLTRB(e.MarginBounds.Left * 0.72f, e.MarginBounds.Top * 0.72f, e.MarginBounds.Right * 0.72f, e.MarginBounds.Bottom * 0.72f);
                    e.Graphics.PageUnit = GraphicsUnit.Point;
                    if (lines == null)
                        lines = new Queue<string>(EO.Pdf.HtmlText.Wrap(text, area.Width));
                    for (float y = area.Top; lines.Count > 0 && y + EO.Pdf.HtmlText.LineHeight <= area.Bottom; y += (float)EO.Pdf.HtmlText.LineHeight)
                        e.Graphics.DrawString(lines.Dequeue(), font, Brushes.Black, area.Left, y);
                    e.HasMorePages = lines.Count > 0;
                };
                pd.Print();
            }
        }

        public void Dispose() { }
    }
}
