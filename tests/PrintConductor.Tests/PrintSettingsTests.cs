using System.Linq;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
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

      // Edit settings: the rows show the saved values; OK writes the rows back as the settings.
      var rows = new PropertyItemList();
      new WorkerCfg(new Printer()).FillPropertyList(rows, in ini, "Printer");
      var copies = rows.OfType<UpDownItem>().Single(i => i.Name == "Copies");
      Assert.Equal(2, copies.Value);
      copies.Value = 5;
      var result = new IniFile();
      rows.ForEach(i => i.SaveToIni(result));

      var read = new WorkerCfg(new Printer());
      read.Load(IniFile.FromString(result.ToString()), "Printer");
      Assert.Equal(5, read.copyCount);
      Assert.True(read.singleJob);
      Assert.Equal("PDF", read.PrinterName);
    }
  }
}
