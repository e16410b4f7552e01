// Plain stand-in for EO.WebBrowser (a browser engine that the package feed does not serve). Only what
// CaldaZa's CEOPdfHelper calls. A browser is not rebuilt here: LoadUrlAndWait checks that the page
// file is there, and Print refuses, since laying out and printing a web page is the engine's work.
// Runtime.AddLicense accepts no key: this stand-in knows no valid key, so IsLicensed stays False.
using System;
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
        public string Url { get; private set; }

        public void LoadUrlAndWait(string url)
        {
            var uri = new Uri(url, UriKind.RelativeOrAbsolute);
            if ((!uri.IsAbsoluteUri || uri.IsFile) && !File.Exists(uri.IsAbsoluteUri ? uri.LocalPath : url))
                throw new FileNotFoundException("Page not found", url);
            Url = url;
        }

        public void Print(PrinterSettings printerSettings, PageSettings pageSettings)
        {
            throw new NotSupportedException("Printing a web page needs the EO.WebBrowser engine, which this stand-in does not hold.");
        }

        public void Dispose() { }
    }
}
