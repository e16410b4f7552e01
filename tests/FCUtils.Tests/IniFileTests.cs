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
  }
}
