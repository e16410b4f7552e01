using TaskProcessor.Communicator;
using Utils;
using Xunit;

namespace PrintConductor.Tests
{
  public class PrintSettingsTests
  {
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
      new WorkerCfg(new Printer()) { copyCount = 2, singleJob = true, PrinterName = "PDF" }.Save(ini, "Printer", false);

      // The Settings dialog's Common tab writes copies and collation into the printer section; OK
      // hands the INI over as text (SetNewConfig), from which the settings are loaded again.
      ini.SetInt("Printer", "Copies", 5);
      ini.SetInt("Printer", "Collate", (int)CollationMode.BySetOfDocuments);
      var read = new WorkerCfg(new Printer());
      read.Load(IniFile.FromString(ini.ToString()), "Printer");

      Assert.Equal(5, read.copyCount);
      Assert.Equal(CollationMode.BySetOfDocuments, read.collationMode);
      Assert.True(read.singleJob);
      Assert.Equal("PDF", read.PrinterName);
    }
  }
}
