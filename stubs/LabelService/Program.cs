// Plain stand-in for the ZPL label web service (Labelary's API) that CaldaZa's CZebraHelper posts to;
// the helper reaches it through the setting ZPL.ServiceUrl. A label renderer is not rebuilt here:
// for POST <prefix>v1/printers/{n}dpmm/labels/{w}x{h}/ with ZPL in the body, it answers a PDF with one
// page of w x h inches per label (^XA ... ^XZ) showing that label's ^FD field texts in Helvetica.
// Start: mono LabelService.exe [http://127.0.0.1:8089/] ; it serves until stopped (Ctrl+C, kill).
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace LabelService
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            string prefix = args.Length > 0 ? args[0] : "http://127.0.0.1:8089/";
            var listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            listener.Start();
            Console.WriteLine("Label service stand-in listening on " + prefix);
            while (true)
            {
                var ctx = listener.GetContext();
                try { Serve(ctx); }
                catch (Exception ex) { Console.Error.WriteLine(ex.Message); }
                finally { ctx.Response.Close(); }
            }
        }

        private static void Serve(HttpListenerContext ctx)
        {
            var m = Regex.Match(ctx.Request.Url.AbsolutePath, @"/v1/printers/(\d+)dpmm/labels/([\d.]+)x([\d.]+)/?(\d+)?/?$");
            if (ctx.Request.HttpMethod != "POST" || !m.Success)
            {
                ctx.Response.StatusCode = 404;
                return;
            }
            string zpl;
            using (var sr = new StreamReader(ctx.Request.InputStream, Encoding.UTF8))
                zpl = sr.ReadToEnd();
            double w = double.Parse(m.Groups[2].Value, CultureInfo.InvariantCulture) * 72;
            double h = double.Parse(m.Groups[3].Value, CultureInfo.InvariantCulture) * 72;
            var labels = Regex.Matches(zpl, @"\^XA(.*?)\^XZ", RegexOptions.Singleline).Cast<Match>().ToList();
            if (labels.Count == 0)
            {
                ctx.Response.StatusCode = 400;
                var msg = Encoding.UTF8.GetBytes("ERROR: no label found (^XA ... ^XZ)");
                ctx.Response.OutputStream.Write(msg, 0, msg.Length);
                return;
            }
            byte[] pdf;
            using (var builder = new PdfDocumentBuilder())
            {
                var font = builder.AddStandard14Font(Standard14Font.Helvetica);
                foreach (var label in labels)
                {
                    var page = builder.AddPage(w, h);
                    double y = h - 18;
                    foreach (Match fd in Regex.Matches(label.Groups[1].Value, @"\^FD(.*?)\^FS", RegexOptions.Singleline))
                    {
                        string text = new string(fd.Groups[1].Value.Select(c => c < 32 || c > 126 ? '?' : c).ToArray());
                        if (text.Length > 0 && y > 0)
                            page.AddText(text, 10, new PdfPoint(9, y), font);
                        y -= 14;
                    }
                }
                pdf = builder.Build();
            }
            ctx.Response.ContentType = "application/pdf";
            ctx.Response.ContentLength64 = pdf.Length;
            ctx.Response.OutputStream.Write(pdf, 0, pdf.Length);
        }
    }
}
