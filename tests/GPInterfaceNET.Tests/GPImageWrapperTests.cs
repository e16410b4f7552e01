using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using GPInterfaceNET;
using Utils;
using Xunit;

namespace GPInterfaceNET.Tests
{
  public class GPImageWrapperTests
  {
    [Fact]
    public void WrapperTakesABitmapConvertsItAndReportsItsSize()
    {
      using (var bmp = new Bitmap(5, 3, PixelFormat.Format32bppArgb))
      using (var img = new GPImageWrapper())
      {
        bmp.SetPixel(4, 2, Color.FromArgb(255, 10, 20, 30));
        Assert.Equal(ERetcode.rc_Ok, img.Create());

        var bd = bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, bmp.PixelFormat);
        var create = new GPInterface.Data_CreateImage
        {
          mpx = new GPInterface.Data_MemoryPixmap
          {
            width = bd.Width,
            height = bd.Height,
            stride = bd.Stride,
            pixelType = (uint)GPInterface.PixelFormat2PixelType(bd.PixelFormat),
            scan0 = bd.Scan0,
          }
        };
        var rc = GPInterface.ProcessImage(img.Handle, GPInterface.TaskId.CreateFromMemoryPixmap, create, out object _);
        bmp.UnlockBits(bd);
        Assert.Equal(ERetcode.rc_Ok, rc);

        Assert.Equal(ERetcode.rc_Ok, img.ConvertColorspace(PixelFormat.Format24bppRgb));
        Assert.Equal(5, img.Width);
        Assert.Equal(3, img.Height);
        Assert.Equal((uint)PixelType.PT_RGB_24, img.Info.pixelType);

        Assert.Equal(ERetcode.rc_Ok, img.GetPageBitmapData(out GpBitmapData page));
        using (page)
        {
          Assert.Equal(PixelFormat.Format24bppRgb, page.PixelFormat);
          Assert.Equal(new byte[] { 30, 20, 10 }, page.Data.Skip(2 * page.Stride + 4 * 3).Take(3).ToArray());
        }
      }
    }

    [Fact]
    public void ConvertViaGPReturnsNoBitmapAndTheEngineCodeWhenATaskFails()
    {
      using (var bmp = new Bitmap(4, 4, PixelFormat.Format24bppRgb))
      {
        // The stand-in builds no palettes, so the ConvertColorspace task to an indexed type fails.
        var result = bmp.ConvertColorspaceViaGP(out ERetcode rc, PixelFormat.Format8bppIndexed);

        Assert.Null(result);
        Assert.Equal(ERetcode.rc_UnsupportedFeature, rc);
      }
    }
  }
}
