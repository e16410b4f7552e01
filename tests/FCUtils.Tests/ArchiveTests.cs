using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using SharpCompress.Archives.Zip;
using SharpCompress.Common;
using Utils;
using Xunit;

namespace FCUtils.Tests
{
  public class ArchiveTests
  {
    [Fact]
    public void ListsAndExtractsFilesOfAZip()
    {
      var folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
      Directory.CreateDirectory(folder);
      var zip = Path.Combine(folder, "pack.zip");
      try
      {
        using (var archive = ZipArchive.Create())
        {
          archive.AddEntry("a.txt", new MemoryStream(Encoding.ASCII.GetBytes("first")), true);
          archive.AddEntry("docs/b.txt", new MemoryStream(Encoding.ASCII.GetBytes("second file")), true);
          using (var fs = File.Create(zip))
            archive.SaveTo(fs, new SharpCompress.Writers.WriterOptions(CompressionType.Deflate));
        }

        Assert.Equal(ERetcode.rc_Ok, Archive.GetFiles(zip, out var entries));
        Assert.Equal(new[] { "a.txt", "docs/b.txt" }, entries.Select(e => e.path).OrderBy(p => p));
        Assert.Equal(11, entries.Single(e => e.path == "docs/b.txt").size);

        var outFolder = Path.Combine(folder, "out");
        Directory.CreateDirectory(outFolder);
        Assert.Equal(ERetcode.rc_Ok, Archive.ExtractFileTo(zip, "DOCS/B.TXT", outFolder, out string extracted));
        Assert.Equal("second file", File.ReadAllText(extracted));
        Assert.Equal(ERetcode.rc_FileNotFound, Archive.ExtractFileTo(zip, "c.txt", outFolder, out _));
      }
      finally
      {
        Directory.Delete(folder, true);
      }
    }

    [Fact]
    public void ExtractByMaskFindsNothingWhenEveryFileIsExcluded()
    {
      var folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
      Directory.CreateDirectory(folder);
      var zip = Path.Combine(folder, "pack.zip");
      try
      {
        using (var archive = ZipArchive.Create())
        {
          archive.AddEntry("b.log", new MemoryStream(Encoding.ASCII.GetBytes("second")), true);
          using (var fs = File.Create(zip))
            archive.SaveTo(fs, new SharpCompress.Writers.WriterOptions(CompressionType.Deflate));
        }

        var param = new Archive.ExtractFilesParam { extractExcludeMask = new List<string> { "*.log" } };
        Assert.Equal(ERetcode.rc_FilesNotFound, Archive.ExtractFilesByMaskTo(zip, Path.Combine(folder, "out"), out var files, param));
        Assert.Empty(files);
      }
      finally
      {
        Directory.Delete(folder, true);
      }
    }
  }
}
