using System;
using System.IO;
using System.Text;
using System.Windows.Controls;
using System.Windows.Media;

namespace Utils.Controls
{
    /// <summary>
    /// Read-only hex dump of a file or a byte array: 16 bytes a line, as offset, hex bytes and the
    /// printable ASCII characters.
    /// </summary>
    public class HexViewerControl : TextBox
    {
        public HexViewerControl()
        {
            IsReadOnly = true;
            FontFamily = new FontFamily("Consolas, Courier New");
            HorizontalScrollBarVisibility = ScrollBarVisibility.Auto;
            VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
        }

        public void Open(string path)
        {
            SetBytes(File.ReadAllBytes(path));
        }

        public void SetBytes(byte[] data)
        {
            Text = Dump(data ?? new byte[0]);
        }

        public static string Dump(byte[] data)
        {
            var sb = new StringBuilder();
            for (int line = 0; line < data.Length; line += 16)
            {
                int n = Math.Min(16, data.Length - line);
                sb.AppendFormat("{0:X8}  ", line);
                for (int i = 0; i < 16; i++)
                    sb.Append(i < n ? data[line + i].ToString("X2") + " " : "   ");
                sb.Append(' ');
                for (int i = 0; i < n; i++)
                {
                    byte b = data[line + i];
                    sb.Append(b >= 0x20 && b < 0x7F ? (char)b : '.');
                }
                sb.AppendLine();
            }
            return sb.ToString();
        }
    }
}
