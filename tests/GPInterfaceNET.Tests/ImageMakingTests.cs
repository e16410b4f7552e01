using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using GPInterfaceNET;
using Utils;
using Xunit;

namespace GPInterfaceNET.Tests
{
  public class ImageMakingTests
  {
    static string NewPath(string name) => Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName, name);

    // Read back with System.Drawing, not with the engine.
    static Bitmap Load(string path) => (Bitmap)Image.FromStream(new MemoryStream(File.ReadAllBytes(path)));

    // An uncompressed little-endian RGB TIFF of 40x40 pages, one colour a page.
    static void WriteTiff(string path, params Color[] pages)
    {
      using (var w = new BinaryWriter(File.Create(path)))
      {
        w.Write(0x002A4949);
        w.Write(8);
        for (int p = 0, at = 8; p < pages.Length; p++, at += 4920)
        {
          int[] e = { 256, 4, 1, 40, 257, 4, 1, 40, 258, 3, 3, at + 114, 259, 3, 1, 1, 262, 3, 1, 2,
                      273, 4, 1, at + 120, 277, 3, 1, 3, 278, 4, 1, 40, 279, 4, 1, 4800 };
          w.Write((short)9);
          for (int i = 0; i < e.Length; i += 4)
          {
            w.Write((short)e[i]); w.Write((short)e[i + 1]); w.Write(e[i + 2]); w.Write(e[i + 3]);
          }
          w.Write(p + 1 < pages.Length ? at + 4920 : 0);
          w.Write(0x00080008); w.Write((short)8);
          for (int i = 0; i < 1600; i++)
          {
            w.Write(pages[p].R); w.Write(pages[p].G); w.Write(pages[p].B);
          }
        }
      }
    }

    // A 200x100 collage of two 100x100 cells a page, of the files given.
    static IniFile CollageOfTwoColumns(string outFile, params string[] files)
    {
      var ini = new IniFile();
      for (int i = 0; i < files.Length; i++)
        ini.SetString("Collage", "F_" + i, files[i]);
      ini.SetInt("Collage", "Columns", 2);
      ini.SetInt("Collage", "Rows", 1);
      ini.SetInt("Collage", "CollageWidth", 200);
      ini.SetInt("Collage", "CollageHeight", 100);
      ini.SetString("Collage", "OutFile", outFile);
      return ini;
    }

    [Fact]
    public void CollageMakerPlacesEachPageInItsCellAndWritesAPageForEachFullGrid()
    {
      string a = NewPath("a.tif"), b = NewPath("b.tif"), outFile = NewPath("out.tif");
      WriteTiff(a, Color.Red, Color.Lime);
      WriteTiff(b, Color.Blue);
      var ini = CollageOfTwoColumns(outFile, a, b);

      using (var collage = new CollageMaker())
        Assert.Equal(ERetcode.rc_Ok, collage.Build(ini));

      using (var img = Load(outFile))
      {
        Assert.Equal(2, img.GetFrameCount(FrameDimension.Page));
        // Cells are 100x100; a 40x40 page is centred at 30..69 in its cell.
        var pages = new[] { new[] { Color.Red, Color.Lime }, new[] { Color.Blue, Color.White } };
        for (int p = 0; p < 2; p++)
        {
          img.SelectActiveFrame(FrameDimension.Page, p);
          Assert.Equal(new Size(200, 100), img.Size);
          for (int cell = 0; cell < 2; cell++)
          {
            Assert.Equal(pages[p][cell].ToArgb(), img.GetPixel(cell * 100 + 30, 30).ToArgb());
            Assert.Equal(pages[p][cell].ToArgb(), img.GetPixel(cell * 100 + 69, 69).ToArgb());
            Assert.Equal(Color.White.ToArgb(), img.GetPixel(cell * 100 + 29, 50).ToArgb());
            Assert.Equal(Color.White.ToArgb(), img.GetPixel(cell * 100 + 70, 50).ToArgb());
            Assert.Equal(Color.White.ToArgb(), img.GetPixel(cell * 100 + 50, 70).ToArgb());
          }
        }
      }
    }

    [Fact]
    public void CollageMakerBuildFailsWhenThePageCannotBeSaved()
    {
      string a = NewPath("a.tif"), outFile = Path.Combine(Path.GetDirectoryName(a), "missing", "out.tif");
      WriteTiff(a, Color.Red, Color.Lime);
      var ini = CollageOfTwoColumns(outFile, a);

      using (var collage = new CollageMaker())
        Assert.NotEqual(ERetcode.rc_Ok, collage.Build(ini));
      Assert.False(File.Exists(outFile));
    }

    [Fact]
    public void StrippedImageSavesItsStripesOneUnderAnother()
    {
      string outFile = NewPath("stripes.tif");
      var ini = new IniFile();
      ini.SetInt("Image", "Width", 60);
      ini.SetInt("Image", "Height", 30);
      ini.SetInt("Image", "StripeHeight", 10);
      ini.SetString("Image", "OutFilepath", outFile);
      var colors = new[] { Color.Red, Color.Lime, Color.Blue };

      using (var img = new StrippedImage())
      {
        Assert.Equal(ERetcode.rc_Ok, img.Create(ini));
        for (int i = 0; i < 3; i++)
          using (var stripe = new Bitmap(60, 10, PixelFormat.Format24bppRgb))
          {
            using (var g = Graphics.FromImage(stripe))
              g.Clear(colors[i]);
            Assert.Equal(ERetcode.rc_Ok, img.AddStripe(i, stripe));
          }
        Assert.Equal(ERetcode.rc_Ok, img.SaveToFile());
      }

      using (var saved = Load(outFile))
      {
        Assert.Equal(new Size(60, 30), saved.Size);
        for (int y = 0; y < 30; y++)
        {
          Assert.Equal(colors[y / 10].ToArgb(), saved.GetPixel(0, y).ToArgb());
          Assert.Equal(colors[y / 10].ToArgb(), saved.GetPixel(59, y).ToArgb());
        }
      }
    }

    [Fact]
    public void SaveToFileViaGPWritesTheBitmapAsATiff()
    {
      string outFile = NewPath("halves.tif");
      using (var bmp = new Bitmap(40, 20))
      {
        using (var g = Graphics.FromImage(bmp))
        {
          g.Clear(Color.Red);
          g.FillRectangle(Brushes.Blue, 20, 0, 20, 20);
        }
        Assert.Equal(ERetcode.rc_Ok, bmp.SaveToFileViaGP(outFile, new IniFile()));
      }

      using (var saved = Load(outFile))
      {
        Assert.Equal(new Size(40, 20), saved.Size);
        Assert.Equal(Color.Red.ToArgb(), saved.GetPixel(0, 0).ToArgb());
        Assert.Equal(Color.Red.ToArgb(), saved.GetPixel(19, 19).ToArgb());
        Assert.Equal(Color.Blue.ToArgb(), saved.GetPixel(20, 0).ToArgb());
        Assert.Equal(Color.Blue.ToArgb(), saved.GetPixel(39, 19).ToArgb());
      }
    }
  }
}
