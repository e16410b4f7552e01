using System;
using System.IO;
using CaldaZa.ITaskProc;
using TaskLauncher;
using TaskProcessor.Communicator;
using Utils;
using Xunit;
using ERetCode = CaldaZa.ERetCode;

namespace TaskProcessor.Tests
{
  public class TaskProcSettingsTests
  {
    [Fact]
    public void TheAppsAllPagesValueBecomesAllAndARangeStays()
    {
      // The app writes its default range as the __Res holder's value of FileFilter_RangeAll, whose
      // stand-in answers the key.
      var ini = new IniFile();
      ini.SetString("params", "PageRange", "FileFilter_RangeAll");
      PrintQuery.SetFileSettings(ini, "params");
      Assert.Equal("all", ini.GetString("Query", "PageRange", ""));

      ini.SetString("params", "PageRange", "2-3");
      PrintQuery.SetFileSettings(ini, "params");
      Assert.Equal("2-3", ini.GetString("Query", "PageRange", ""));
    }

    [Fact]
    public void ExtractionGoesToTheHelperOfTheFilesType()
    {
      Assert.True(TaskProcSettings.TryGetExtractHelper(FileType.Eml, out EHelperID h) && h == EHelperID.Rebex);
      Assert.True(TaskProcSettings.TryGetExtractHelper(FileType.Msg, out h) && h == EHelperID.Rebex);
      Assert.True(TaskProcSettings.TryGetExtractHelper(FileType.Pdf, out h) && h == EHelperID.ABCPDF);
      Assert.True(TaskProcSettings.TryGetExtractHelper(FileType.Pst, out h) && h == EHelperID.PST);
      Assert.True(TaskProcSettings.TryGetExtractHelper(FileType.P7m, out h) && h == EHelperID.P7M);
      Assert.False(TaskProcSettings.TryGetExtractHelper(FileType.Text, out h));
    }

    [Fact]
    public void TheSeededSettingsLetTextAndHtmlHelpersConvert()
    {
      string folder = Path.Combine(Path.GetTempPath(), "tps-" + Guid.NewGuid().ToString("N"));
      Directory.CreateDirectory(folder);
      var tp = new CaldaZa.CTaskProc();
      tp.Init(new CGlobalSettings { m_bUseABC = true, m_sTempFolderPath = folder });
      try {
        tp.LoadingSettings = TaskProcSettings.Defaults();
        File.WriteAllText(Path.Combine(folder, "a.txt"), "Some text\n");
        File.WriteAllText(Path.Combine(folder, "b.html"), "<html><body><p>Some HTML</p></body></html>");
        foreach (var (file, helper) in new[] { ("a.txt", EHelperID.TEXT), ("b.html", EHelperID.EOPdf) }) {
          var de = new Convert_DataExchange { sFile = Path.Combine(folder, file), helperID = helper,
                                              SaveSettings = new CPDFSaveSettings { sOutFolder = folder } };
          de.mw.srcFilepath = de.sFile;
          de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}";
          Assert.Equal(ERetCode.rc_Ok, tp.ConvertFile(ref de));
          Assert.Single(de.saOutFilesList);
        }
      }
      finally {
        tp.Release();
        Directory.Delete(folder, true);
      }
    }

    [Fact]
    public void TheAppsTextOptionsReachCaldaZasKeys()
    {
      // As TaskInvoker writes its loading settings (names from the __Res holder: the key itself).
      var ini = new IniFile();
      new Tp_Margins { left = 25.4M, top = 12.7M, right = 25.4M, bottom = 0 }.Set(ini, "TaskInvoker_Settings_Section", "TaskInvoker_Filter_Margins");
      new Tp_Font { family = "Arial", size = 12M, weight = 700, italic = true }.Set(ini, "TaskInvoker_Settings_Section", "TaskInvoker_Filter_Font");
      ini.SetString("TaskInvoker_Settings_Section", "TaskInvoker_cad_worksheetName", "TaskInvoker_cad_worksheetName_Default");
      CLoadingSettings ls = TaskProcSettings.Defaults();
      TaskProcSettings.MapAppSettings(ini, ls);

      var m = (CPageMargins)ls.GetValue("TEXT.PageMargins");
      Assert.Equal(new float[] { 100, 50, 100, 0 }, new[] { m.left, m.top, m.right, m.bottom });
      var lf = (CLogFont)ls.GetValue("TEXT.LogFont");
      Assert.Equal(("Arial", 700, 64), (lf.sFaceName, lf.nWeight, lf.nFlags));
      Assert.Equal(12M, ls.GetValue("TEXT.FontSize"));
      // The app's default worksheet name keeps the default layout.
      Assert.Equal("*default*", ls.GetValue("CAD.WorksheetName"));
    }
  }
}
