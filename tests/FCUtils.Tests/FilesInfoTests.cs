using System.IO;
using System.Text;
using Utils;
using Xunit;

namespace FCUtils.Tests
{
  public class FilesInfoTests
  {
    [Fact]
    public void TypeByExtensionTakesItWithoutTheDot()
    {
      var fi = new FilesInfo();

      Assert.Equal(ERetcode.rc_Ok, fi.GetFileType("Report.PDF", out FileType byPath, false));
      Assert.Equal(FileType.Pdf, byPath);
      Assert.Equal(ERetcode.rc_Ok, fi.GetFileType("docx", out FileType byExt));
      Assert.Equal(FileType.DocX, byExt);
      Assert.Equal("pdf", fi.GetFileExtensionByType(FileType.Pdf));
    }

    [Fact]
    public void TypeBySignatureIgnoresTheExtension()
    {
      var fi = new FilesInfo();
      var pdf = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".dat");
      var png = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".pdf");
      try
      {
        File.WriteAllBytes(pdf, Encoding.ASCII.GetBytes("%PDF-1.7\n%\n1 0 obj\n"));
        File.WriteAllBytes(png, new byte[] { 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A, 0, 0, 0, 13 });

        Assert.Equal(ERetcode.rc_Ok, fi.GetFileType(pdf, out FileType pdfType, true));
        Assert.Equal(FileType.Pdf, pdfType);
        Assert.Equal(ERetcode.rc_Ok, fi.GetFileType(png, out FileType pngType, true));
        Assert.Equal(FileType.Png, pngType);
      }
      finally
      {
        File.Delete(pdf);
        File.Delete(png);
      }
    }

    [Fact]
    public void XmlWithoutDeclaredEncodingConvertsToPlainText()
    {
      var xml = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xml");
      var txt = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".txt");
      try
      {
        File.WriteAllBytes(xml, Encoding.UTF8.GetBytes("<?xml version=\"1.0\"?>\n<order><item>Paper</item></order>\n"));

        Assert.True(XmlHelpers.ConvertToPlainText(xml, txt, out string errorDetails, Encoding.UTF8), errorDetails);
        Assert.Contains("Paper", File.ReadAllText(txt));
      }
      finally
      {
        File.Delete(xml);
        File.Delete(txt);
      }
    }
  }
}
