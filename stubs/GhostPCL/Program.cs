// Plain stand-in for GhostPCL's command line (gpcl6; Debian does not serve it), the program CaldaZa's
// CGhostPCLHelper starts from the setting PCL.GhostPCLPath. A PCL interpreter is not rebuilt here:
// with -sDEVICE=pdfwrite it takes the file's printable text (PCL escape sequences and their data
// dropped), starts a page at each form feed or after 60 lines, and writes it in Courier 10 pt on
// Letter pages with PdfPig. Raster devices (tifflzw ...) are refused with exit code 1.
// Usage as GhostPCL: gpcl6 -dNOPAUSE -dBATCH [-J...] -sDEVICE=pdfwrite -sOutputFile=out.pdf in.pcl
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace GhostPCL
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string device = args.FirstOrDefault(a => a.StartsWith("-sDEVICE="))?.Substring(9);
            string output = args.FirstOrDefault(a => a.StartsWith("-sOutputFile="))?.Substring(13).Trim('"');
            string input = args.LastOrDefault(a => !a.StartsWith("-"));
            if (device == null || output == null || input == null || !File.Exists(input))
            {
                Console.Error.WriteLine("usage: gpcl6 -sDEVICE=pdfwrite -sOutputFile=out.pdf in.pcl");
                return 2;
            }
            if (device != "pdfwrite")
            {
                Console.Error.WriteLine("GhostPCL stand-in: device '" + device + "' is not available");
                return 1;
            }
            var pages = Pages(Text(File.ReadAllBytes(input)), 60);
            using (var builder = new PdfDocumentBuilder())
            {
                var font = builder.AddStandard14Font(Standard14Font.Courier);
                foreach (var lines in pages)
                {
                    var page = builder.AddPage(612, 792);
                    double y = 792 - 36;
                    foreach (var line in lines)
                    {
                        y -= 12;
                        if (line.Length > 0)
                            page.AddText(line, 10, new PdfPoint(36, y), font);
                    }
                }
                File.WriteAllBytes(output, builder.Build());
            }
            return 0;
        }

        // Printable text of a PCL stream: ESC sequences are skipped, with the data bytes that
        // ESC ... W / V commands announce.
        private static string Text(byte[] d)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < d.Length; i++)
            {
                if (d[i] != 0x1B) { sb.Append((char)d[i]); continue; }
                i++;
                if (i >= d.Length) break;
                if (d[i] < 0x21 || d[i] > 0x2F) continue;       // two-character sequence (ESC E ...)
                i++;                                             // parameterized: group character
                var num = new StringBuilder();
                for (; i < d.Length; i++)
                {
                    char c = (char)d[i];
                    if (char.IsDigit(c) || c == '.' || c == '+' || c == '-') { num.Append(c); continue; }
                    if (c >= 0x60 && c <= 0x7E) { num.Clear(); continue; }   // lower-case: more to come
                    if (c >= 0x40 && c <= 0x5E)
                    {
                        if ((c == 'W' || c == 'V') && int.TryParse(num.ToString(), out int n) && n > 0)
                            i += n;
                        break;
                    }
                }
            }
            return sb.ToString();
        }

        private static List<List<string>> Pages(string text, int linesPerPage)
        {
            var pages = new List<List<string>>();
            foreach (var chunk in text.Replace("\r\n", "\n").Replace('\r', '\n').Split('\f'))
            {
                var lines = chunk.Split('\n').Select(l => new string(l.Where(c => c >= 32 && c <= 126).ToArray())).ToList();
                while (lines.Count > 0 && lines[lines.Count - 1].Length == 0) lines.RemoveAt(lines.Count - 1);
                if (lines.Count == 0 && pages.Count > 0) continue;
                for (int i = 0; i < Math.Max(1, lines.Count); i += linesPerPage)
                    pages.Add(lines.Skip(i).Take(linesPerPage).ToList());
            }
            return pages;
        }
    }
}
