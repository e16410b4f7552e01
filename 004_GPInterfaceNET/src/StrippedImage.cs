/*
 * Assembles an image from horizontal stripes pasted top to bottom into one canvas. Create stores
 * the ini and sizes the canvas from the Image section. AddStripe and SaveToFile both read that
 * stored ini, so Create has to run first.
 */
using System.Drawing;
using System.Drawing.Imaging;
using Utils;

namespace GPInterfaceNET
{
    public class StrippedImage : GPImageWrapper
    {
        IniFile ini;

        public ERetcode Create(IniFile ini)
        {
            this.ini = ini;

            return this.Create(ini.GetInt("Image", "Width", 1), ini.GetInt("Image", "Height", 1), (PixelFormat)ini.GetInt("Image", "StripePixelFormat", (int)PixelFormat.Format24bppRgb));
        }

        public ERetcode AddStripe(int stripeIndex, Bitmap stripeBmp)
        {
            int imW = ini.GetInt("Image", "Width", 1);
            int imH = ini.GetInt("Image", "Height", 1);
            int SH = ini.GetInt("Image", "StripeHeight", 1); ;
            // The stripe count rounds up and the last stripe takes the remainder. Height 250 and
            // StripeHeight 100 give 3 stripes, the third 50 rows tall at y0 200, and stripeIndex 3
            // is rejected.
            int n_Stripes = imH / SH + (imH % SH > 0 ? 1 : 0);
            int lastStripeHeight = imH % SH > 0 ? imH % SH : SH;

            if (stripeIndex >= n_Stripes)
            {
                return ERetcode.rc_InvalidParameter;
            }

            bool isLastStripe = stripeIndex == n_Stripes - 1;

            ERetcode retcode = ERetcode.rc_UndefinedError;

            BitmapData stripeBd = null;
            try
            {
                stripeBd = stripeBmp.LockBits(new Rectangle(0, 0, stripeBmp.Width, stripeBmp.Height), ImageLockMode.ReadOnly, stripeBmp.PixelFormat);
                // Width and pixel type come from the ini, not from stripeBmp, so the locked bits
                // are read as that width and type. The lock is released in finally even when the
                // native call throws.
                var p = new GPInterface.Data_SetRawTile()
                {
                    mpx = new GPInterface.Data_MemoryPixmap()
                    {
                        width = imW,
                        height = isLastStripe ? lastStripeHeight : SH,
                        stride = -1,
                        pixelType = (uint)GPInterface.PixelFormat2PixelType((PixelFormat)ini.GetInt("Image", "StripePixelFormat", (int)PixelFormat.Format24bppRgb)),
                        scan0 = stripeBd.Scan0
                    },
                    x0 = 0, 
                    y0 = SH * stripeIndex
                };
                object dummy;
                retcode = GPInterface.ProcessImage(Handle, GPInterface.TaskId.SetRawTile, p, out dummy);
            }
            catch 
            { }
            finally
            {
                if (stripeBd != null)
                {
                    stripeBmp.UnlockBits(stripeBd);
                }
            }
            return retcode;
        }


        public ERetcode SaveToFile()
        {
            return this.SaveToFile(ini);        
        }
    }
}
