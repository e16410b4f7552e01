using System.IO;
using System.Linq;
using Utils;
using Xunit;

namespace FCUtils.Tests
{
  public class IniFileTests
  {
    [Fact]
    public void SaveAndReloadKeepsTypedValuesAndBlob()
    {
      var blob = Enumerable.Range(0, 3000).Select(i => (byte)(i * 7 % 251)).ToArray();
      var ini = new IniFile();
      ini.SetString("Query", "Verb", "Print");
      ini.SetInt("Query", "Copies", 3);
      ini.SetBool("Query", "Collate", true);
      ini.SetStringList("Query", "Files", new[] { "a.pdf", "b;c.docx" }.ToList());
      ini.SetBlob("Query", "CoverPageTemplate", blob);

      var path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".ini");
      try
      {
        Assert.True(ini.SaveToFile(path));

        var loaded = new IniFile();
        Assert.True(loaded.LoadFromFile(path));
        Assert.Equal("Print", loaded.GetString("Query", "Verb"));
        Assert.Equal(3, loaded.GetInt("Query", "Copies", 0));
        Assert.True(loaded.GetBool("Query", "Collate", false));
        Assert.Equal(new[] { "a.pdf", "b;c.docx" }, loaded.GetStringList("Query", "Files"));
        Assert.Equal(blob, loaded.GetBlob("Query", "CoverPageTemplate"));
      }
      finally
      {
        File.Delete(path);
      }
    }

    [Fact]
    public void CopiedEntryKeepsQuotedStringAndBlob()
    {
      var src = new IniFile();
      src.SetString("Query", "Text", "say \"hi\"\r\nbye");
      src.SetBlob("Query", "PrinterRawDevmode", new byte[] { 1, 2, 3 });

      var dst = new IniFile();
      Assert.True(dst.CopyEntryFrom(src, "Query", "Text"));
      Assert.True(dst.CopyEntryFrom(src, "Query", "PrinterRawDevmode"));
      Assert.Equal("say \"hi\"\r\nbye", dst.GetString("Query", "Text"));
      Assert.Equal(new byte[] { 1, 2, 3 }, dst.GetBlob("Query", "PrinterRawDevmode"));
    }

    [Fact]
    public void LoadTakesSpacedKeyAndEmptyFirstField()
    {
      var ini = new IniFile();
      Assert.True(ini.LoadFromString("[Query]\nCopies = 3\nPages=,5\n"));
      Assert.Equal(3, ini.GetInt("Query", "Copies", 0));
      Assert.Equal(5, ini.GetInt("Query", "Pages", 0));
    }
  }
}
