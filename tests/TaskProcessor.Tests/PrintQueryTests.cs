using TaskLauncher;
using Utils;
using ITaskProc = CaldaZa.ITaskProc;
using Xunit;

namespace TaskProcessor.Tests
{
  public class PrintQueryTests
  {
    const string Query = "Query"; // Common.sn_Query (internal to FCUtils)
    const string Command = "Command"; // Tags.Command (internal to FCUtils)

    [Fact]
    public void AFilesOwnSettingsReachPrintWrappersQueryNames()
    {
      // A single print job's list: the command's settings in [Query], a document with its own
      // settings (the names FileEntry_SeparateSettings writes) and a cover page with none.
      var ini = new IniFile();
      ini.SetInt(Query, "Copies", 2);
      ini.SetInt(Query, "DuplexMode", 1);
      ini.SetString("FILE_0", "FILE_NAME", "cover.pdf");
      ini.SetString("FILE_1", "FILE_NAME", "doc.pdf");
      ini.SetInt("FILE_1", "Copies", 3);
      ini.SetInt("FILE_1", "DuplexMode", 2);
      ini.SetString("FILE_1", "PageRange", "1-3");
      ini.SetInt("FILE_1", "InputBinNumber", 7);
      ini.SetInt("FILE_1", "PageSizeID", 9);
      ini.SetString("FILE_1", "CustomText", "For Ann");

      IniFile cover = ini.Clone();
      PrintQuery.SetFileSettings(cover, "FILE_0");
      Assert.Equal(2, cover.GetInt(Query, "Copies", 0));
      Assert.Equal(1, cover.GetInt(Query, "DuplexMode", 0));

      IniFile doc = ini.Clone();
      PrintQuery.SetFileSettings(doc, "FILE_1");
      Assert.Equal(3, doc.GetInt(Query, "Copies", 0));
      Assert.Equal(2, doc.GetInt(Query, "DuplexMode", 0));
      Assert.Equal("1-3", doc.GetString(Query, "PageRange", ""));
      Assert.Equal(7, doc.GetInt(Query, "SourceTrayID", 0));
      Assert.Equal(9, doc.GetInt(Query, "PaperSizeID", 0));
      Assert.Equal("For Ann", doc.GetString(Query, "CustomText", ""));
    }

    [Fact]
    public void TheAppsRotationAlignmentAndOffsetsReachPrintWrappersQueryNames()
    {
      // The app's print settings as WorkerCfg.Save writes them into the print command's section.
      var ini = new IniFile();
      ini.SetInt(Command, "AutoRotation", (int)AutoRotation.None);
      ini.SetInt(Command, "水平位置", (int)Position.sub);
      ini.SetInt(Command, "垂直位置", (int)Position.super);
      ini.SetInt(Command, "左余白値", 12);
      ini.SetInt(Command, "上余白値", 7);
      PrintQuery.SetPrintQuery(ini);

      Assert.Equal((int)ITaskProc.EAutoRotation.None, ini.GetInt(Query, "AutoRotate", -1));
      Assert.Equal((int)ITaskProc.EHAlign.Left, ini.GetInt(Query, "HorAlign", -1));
      Assert.Equal((int)ITaskProc.EVAlign.Bottom, ini.GetInt(Query, "VerAlign", -1));
      Assert.Equal(12, ini.GetInt(Query, "HorOffset", 0));
      Assert.Equal(7, ini.GetInt(Query, "VerOffset", 0));

      ini.SetInt(Command, "AutoRotation", (int)AutoRotation.Counterclockwise);
      PrintQuery.SetPrintQuery(ini);
      Assert.Equal((int)ITaskProc.EAutoRotation.FitPageDimensions, ini.GetInt(Query, "AutoRotate", -1));
    }
  }
}
