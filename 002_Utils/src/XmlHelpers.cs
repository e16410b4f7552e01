/*
 * Re-encodes XML files as UTF-16 little-endian text. GetUtf16ByteArray does the work for both
 * public converters: ConvertToUtf16 writes its bytes with a BOM, and ConvertToPlainText parses
 * them and writes only the text nodes. Failures return false or null, with the exception text in
 * errorDetails.
 */
namespace Utils {
  using System;
  using System.IO;
  using System.IO.Compression;
  using System.Linq;
  using System.Text;
  using System.Xml;

  public static class XmlHelpers {
    /// <summary>
    /// Each text node goes on its own line, indented one tab per depth, with a blank line after any
    /// subtree that gave more than one line. For
    /// &lt;a&gt;&lt;b&gt;x&lt;/b&gt;&lt;b&gt;y&lt;/b&gt;&lt;/a&gt;, "x" and "y" each get three
    /// tabs, because the document, a and b each add a level, and a blank line follows a's two
    /// lines.
    /// </summary>
    public static bool ConvertToPlainText(string filepath, string target, out string errorDetails, Encoding encoding) {
      errorDetails = "";

      // The bytes are requested without a BOM, so the decoded string starts at the markup.
      var bytes = GetUtf16ByteArray(filepath, target, false, out errorDetails);
      if(bytes == null) return false;

      var sb = new StringBuilder();
      int tab = 0;
      int txts = 0;

      void Recurse(XmlNode node) {
        ++tab;
        foreach(XmlNode x in node.ChildNodes) {
          if(x.NodeType == XmlNodeType.Text && x.Value != null) {
            sb.Append(new String('\t', tab) + x.Value.ToString() + "\n");
            ++txts;
          }
          if(x.HasChildNodes) {
            int txts0 = txts;
            Recurse(x);
            if(txts - txts0 > 1) sb.Append("\n");
          }
        }
        --tab;
      }

      try {
        var doc = new XmlDocument();
        doc.LoadXml(Encoding.Unicode.GetString(bytes));
        
        Recurse(doc);

        LongFile.WriteAllText(target, sb.ToString(), encoding);
        return true;
      } catch(Exception e) {
        errorDetails = $"{e}";
      }

      return false;
    }

    public static bool ConvertToUtf16(string filepath, string target, out string errorDetails) {
      errorDetails = "";

      var bytes = GetUtf16ByteArray(filepath, target, true, out errorDetails);
      if(bytes == null) return false;

      try {
        LongFile.WriteAllBytes(target, bytes);
        return true;
      } catch(Exception e) {
        errorDetails = $"{e}";
      }

      return false;
    }

    /// <summary>
    /// The file is parsed first only to read the declared encoding, which defaults to "utf-8"; a
    /// parse failure returns null with details.
    /// </summary>
    public static byte[] GetUtf16ByteArray(string filepath, string target, bool writeBOM, out string errorDetails) {
      errorDetails = "";

      try {
        var doc = new XmlDocument();
        using XmlReader xreader = XmlReader.Create(filepath, new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore });
        doc.Load(xreader);

        var encodingName = "utf-8";
        if(doc.FirstChild.NodeType == XmlNodeType.XmlDeclaration) {
          var declared = ((XmlDeclaration)doc.FirstChild).Encoding;
          if(!string.IsNullOrEmpty(declared)) encodingName = declared;
        }
        Encoding encoding = Encoding.GetEncoding(encodingName);

        var bytes = LongFile.ReadAllBytes(filepath);
        // Files shorter than four bytes return null with errorDetails left empty.
        if(bytes.Length < 4)
          return null;

        int remove = 0;
        // A BOM overrides the declared encoding; the three UTF-8 BOM bytes are skipped before
        // conversion.
        if(bytes[0] == 0xFF && bytes[1] == 0xFE) {    // Unicode (UTF-16) file with little-endian preamble
          encoding = Encoding.Unicode;
        } else if(bytes[0] == 0xEF && bytes[1] == 0xBB && bytes[2] == 0xBF) { // UTF-8 file with preamble
          encoding = Encoding.UTF8;
          remove = 3;
        }

        // UTF-16LE input is returned as read, except that a leading BOM is dropped when writeBOM
        // is false, and its declaration is not rewritten.
        if(encoding == Encoding.Unicode)
          return (!writeBOM && bytes[0] == 0xFF && bytes[1] == 0xFE) ? bytes.Skip(2).ToArray() : bytes;

        bytes = Encoding.Convert(encoding, Encoding.Unicode, bytes, remove, bytes.Length - remove);

        // Matching the declared name as UTF-16 text is case-sensitive. For "windows-1251", 12
        // characters, the 24 bytes after the match are replaced by "utf-16", so the declaration
        // matches the new encoding. If no name is found, the converted bytes are returned as they
        // are.
        int replace = Func.ByteArrayFind(bytes, Encoding.Unicode.GetBytes(encodingName));

        if(replace != -1) {
            byte[] newEncodingName = Encoding.Unicode.GetBytes("utf-16");
            using MemoryStream ms = new MemoryStream();
            // The BOM is written ahead of the contents only on this path.
            if(writeBOM) {
              ms.WriteByte(0xFF);
              ms.WriteByte(0xFE);
            }
            ms.Write(bytes, 0, replace);
            ms.Write(newEncodingName, 0, newEncodingName.Length);
            ms.Write(bytes, replace + encodingName.Length * 2, bytes.Length - replace - encodingName.Length * 2);
            bytes = ms.ToArray();
        }

        return bytes;
      } catch(Exception e) {
        errorDetails = $"{e}";
      }

      return null;
    }
  }
}
