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
    public void FontSurvivesSaveAndReload()
    {
      var font = new Tp_Font { family = "Arial", size = 12.5M, weight = 800, italic = true, underline = true, color = 0xFF112233 };
      var ini = new IniFile();
      font.Set(ini, "Txt", "Filter");

      var back = Tp_Font.FromIni(Reload(ini), "Txt", "Filter");

      Assert.Equal(("Arial", 12.5M, 800, true, true, 0xFF112233u),
        (back.family, back.size, back.weight, back.italic, back.underline, back.color));
      Assert.True(back.IsBold);
    }

    [Fact]
    public void MarginsSurviveSaveAndReload()
    {
      var ini = new IniFile();
      new Tp_Margins { left = 10, top = 8.5M, right = 12, bottom = 0.25M }.Set(ini, "Txt", "Page");

      var back = Tp_Margins.FromIni(Reload(ini), "Txt", "Page", 1, 1, 1, 1);

      Assert.Equal((10M, 8.5M, 12M, 0.25M), (back.left, back.top, back.right, back.bottom));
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
    public void FormatSaveSettingsSurviveSaveAndReload()
    {
      var pdf = new Pdf_SaveSettings { PdfA = true, Text2Curves = true, PageCreationWidth = 8.5M, PageCreationHeight = 11, MinSize = true, MultipageType = MultipageType.Split, CombineFile = "all" };
      var gif = new Gif_SaveSettings { Colors = 16, Interlace = true, CreateGlobalPalette = false, NearbyFramesInterpolation = true, AlphaThreshold = 99 };
      var tiff = new Tiff_SaveSettings { Ocr = true, InsertTo = 4, HorResolution = 150, VerResolution = 200 };
      var ini = new IniFile();
      pdf.Save(ini, "PDF", false);
      gif.Save(ini, "GIF", false);
      tiff.Save(ini, "TIFF", false);
      ini = Reload(ini);

      var pdf2 = new Pdf_SaveSettings();
      var gif2 = new Gif_SaveSettings();
      var tiff2 = new Tiff_SaveSettings();
      pdf2.Load(ini, "PDF");
      gif2.Load(ini, "GIF");
      tiff2.Load(ini, "TIFF");

      Assert.Equal((true, true, 8.5M, 11M, (bool?)true, (MultipageType?)MultipageType.Split, "all"),
        (pdf2.PdfA, pdf2.Text2Curves, pdf2.PageCreationWidth, pdf2.PageCreationHeight, pdf2.MinSize, pdf2.MultipageType, pdf2.CombineFile));
      Assert.Equal((16, true, false, true, 99), (gif2.Colors, gif2.Interlace, gif2.CreateGlobalPalette, gif2.NearbyFramesInterpolation, gif2.AlphaThreshold));
      Assert.Equal(((bool?)true, (int?)4, 150, 200), (tiff2.Ocr, tiff2.InsertTo, tiff2.HorResolution, tiff2.VerResolution));
    }

    // Mode and Sampling are written as numbers and read back as such.
    [Fact]
    public void JpegModeAndSamplingSurviveSaveAndReload()
    {
      var jpeg = new Jpeg_SaveSettings { Mode = JpegMode.mrSOF2, Quality = 70, Sampling = 0x22111111, Opthuff = true, Interleaved = false };
      var ini = new IniFile();
      jpeg.Save(ini, "JPEG", false);

      var back = new Jpeg_SaveSettings();
      back.Load(Reload(ini), "JPEG");

      Assert.Equal((JpegMode.mrSOF2, 70, 0x22111111u, true, false), (back.Mode, back.Quality, back.Sampling, back.Opthuff, back.Interleaved));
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
      Assert.Equal(ERetcode.rc_Ok, communicator.GetFileType(@"C:ooks.cb7", fi, out FileType fromFile));
      Assert.Equal(ERetcode.rc_Ok, communicator.GetFileType(@"C:ooks.cbr", fi, out FileType fromGrid));
      Assert.Equal((FileType.SevenZip, FileType.Rar), (fromFile, fromGrid));
    }
  }
}
