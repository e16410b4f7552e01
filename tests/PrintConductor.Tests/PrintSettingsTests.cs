using System.Reflection;
using TaskProcessor.Communicator;
using Utils;
using Xunit;

namespace PrintConductor.Tests
{
  public class PrintSettingsTests
  {
    // TaskInvoker's string holder (internal to FCUtils, which Mono doesn't open to the tests).
    static string Res(string name) => (string)typeof(Printer).Assembly.GetType("TaskProcessor.Communicator.__Res")
      .GetMethod("GetString", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { name });

    [Fact]
    public void PrintSettingsAreSavedInThePrinterSectionAndReadBack()
    {
      var ini = new IniFile();
      var saved = new WorkerCfg(new Printer())
      {
        copyCount = 3,
        collationMode = CollationMode.BySetOfDocuments,
        duplexMode = DuplexMode.Vertical,
        firstPageSourceTrayId = (SourceTrayId)260,
        paperSizeId = (PaperSizeId)9,
        colorMode = PrinterColorMode.Grayscale,
        singleJob = true,
        CoverSheetCopies = 1,
      };
      saved.trays["A4"] = 7;
      saved.trays["Letter"] = 8;
      saved.Save(ini, "Printer", false);

      var read = new WorkerCfg(new Printer());
      read.Load(ini, "Printer");

      Assert.Equal(3, read.copyCount);
      Assert.Equal(CollationMode.BySetOfDocuments, read.collationMode);
      Assert.Equal(DuplexMode.Vertical, read.duplexMode);
      Assert.Equal((SourceTrayId)260, read.firstPageSourceTrayId);
      Assert.Equal((PaperSizeId)9, read.paperSizeId);
      Assert.Equal(PrinterColorMode.Grayscale, read.colorMode);
      Assert.True(read.singleJob);
      Assert.Equal(1, read.CoverSheetCopies);
      Assert.Equal(7, read.trays["A4"]);
      Assert.Equal(8, read.trays["Letter"]);
    }

    [Fact]
    public void AnEditOfThePrintSettingsTakesEffect()
    {
      var ini = new IniFile();
      new WorkerCfg(new Printer()) { copyCount = 2, singleJob = true, PrinterName = "PDF", interPageSourceTrayId = (SourceTrayId)261 }.Save(ini, "Printer", false);

      // The Settings dialog's Common tab writes copies, collation and the first page's tray into
      // the printer section; OK hands the INI over as text (SetNewConfig), from which the
      // settings are loaded again.
      ini.SetInt("Printer", "Copies", 5);
      ini.SetInt("Printer", "Collate", (int)CollationMode.BySetOfDocuments);
      ini.SetInt("Printer", "1頁目の用紙トレイ", 260);
      var read = new WorkerCfg(new Printer());
      read.Load(IniFile.FromString(ini.ToString()), "Printer");

      Assert.Equal(5, read.copyCount);
      Assert.Equal(CollationMode.BySetOfDocuments, read.collationMode);
      Assert.True(read.singleJob);
      Assert.Equal("PDF", read.PrinterName);
      Assert.Equal((SourceTrayId)260, read.firstPageSourceTrayId);
      Assert.Equal((SourceTrayId)261, read.interPageSourceTrayId);
    }

    [Fact]
    public void AnEditSettingsOkKeepsAnEntryWithNoRowAndTakesAnEditedOne()
    {
      string section = PrintCommon.Constants.Sections.Communicator;
      var current = new IniFile();
      new Printer { pageRange = "2-4" }.SaveCommunicatorSetting(current, section);
      current.SetString(section, "enabledHelpers", "ABCPDF"); // the editor has no row for it

      // Edit settings' result holds its rows, the page range edited under the section and key
      // TaskInvoker.FillPropertyItems writes it under; OK puts it over the current settings, which
      // are loaded from it.
      var result = new IniFile();
      result.SetString(Res("PropItems_Task_Section"), Res("CommunicatorSrvr_Task_PageRange"), "5-6");
      IniFile over = current.Clone();
      over.Add(result);
      var read = new Printer();
      read.LoadCommunicatorSetting(IniFile.FromString(over.ToString()), section, true);

      var saved = new IniFile();
      read.SaveCommunicatorSetting(saved, section);

      Assert.Equal("5-6", read.pageRange);
      Assert.Equal("ABCPDF", saved.GetString(section, "enabledHelpers", ""));
    }
  }
}
