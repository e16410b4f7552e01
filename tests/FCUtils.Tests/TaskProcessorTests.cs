using System.Collections.Generic;
using System.Text;
using TaskProcessor.Communicator;
using Utils;
using Xunit;

namespace FCUtils.Tests
{
  /// <summary>
  /// The task processor's settings objects, written to an INI, saved as text and read back.
  /// </summary>
  public class TaskProcessorSettingsTests
  {
    static IniFile Reload(IniFile ini)
    {
      return IniFile.FromString(ini.ToString());
    }

    [Fact]
    public void PagesCollageSurvivesSaveAndReloadWithItsWatermark()
    {
      var pc = new Tp_PagesCollage
      {
        enabled = true, horPagesOnTheSheet = 2, verPagesOnTheSheet = 3, horSpace = 0.75M, verSpace = 1,
        drawFrameRect = false, frameRectColor = 0xFF00FF00,
      };
      pc.printTextWatermark.enabled = true;
      pc.printTextWatermark.template = "{srcfilename}";
      var ini = new IniFile();
      pc.Set(ini, "Query", "PagesCollage.");

      var back = Tp_PagesCollage.FromIni(Reload(ini), "Query", "PagesCollage.");

      Assert.Equal((true, 2, 3, 0.75M, 1M, false, 0xFF00FF00u, true, "{srcfilename}"),
        (back.enabled, back.horPagesOnTheSheet, back.verPagesOnTheSheet, back.horSpace, back.verSpace,
         back.drawFrameRect, back.frameRectColor, back.printTextWatermark.enabled, back.printTextWatermark.template));
    }

    [Fact]
    public void TiffCompressionSurvivesSaveAndReload()
    {
      var tiff = new Tiff_SaveSettings { Compression = TiffCompression.cmprsLZW };
      var ini = new IniFile();
      tiff.Save(ini, "Tiff", false);

      var back = new Tiff_SaveSettings();
      back.Load(Reload(ini), "Tiff");

      Assert.Equal(TiffCompression.cmprsLZW, back.Compression);
    }

    [Fact]
    public void CoverPageMacrosKeepAnUnclosedBracketAndWhatFollows()
    {
      var expander = new MacrosExpander { OnMacro = (name, args) => name == "copies" ? "2" : null };

      Assert.Equal("2 copies {note", expander.Expand("{copies} copies {note"));
    }
  }

  /// <summary>
  /// The app's side of the task process, as far as it works without the process.
  /// </summary>
  public class TaskProcessorCommunicatorTests
  {
    // A list's type is the part of its key after "extractor_".
    [Fact]
    public void FileTypeComesFromTheExtractorListThatHoldsTheExtension()
    {
      var grid = new IniFile();
      grid.SetStringList("extractor_Data", "extractor_rar", new List<string> { "unrar.exe", "cbr" });
      var ini = new IniFile();
      ini.SetStringList("adv", "extractor_7z", new List<string> { "7z.exe", "cb7" });
      ini.SetBlob("adv", "extractor_Data", Encoding.Unicode.GetBytes(grid.ToString()));
      var communicator = new Communicator();
      communicator.LoadCommunicatorSetting(ini, "adv", true);

      var fi = new FilesInfo();
      Assert.Equal(ERetcode.rc_Ok, communicator.GetFileType(@"C:\books\a.cb7", fi, out FileType fromFile));
      Assert.Equal(ERetcode.rc_Ok, communicator.GetFileType(@"C:\books\a.cbr", fi, out FileType fromGrid));
      Assert.Equal((FileType.SevenZip, FileType.Rar), (fromFile, fromGrid));
    }
  }
}
