/*
 * Derives pixel sizes from a PixelType and packs or unpacks colors. A PixelType keeps its samples
 * per pixel in bits 8–15 and its bits per sample in bits 0–7. ARGB packs four channel bytes into a
 * uint, which the Get accessors unpack again.
 */
namespace Utils
{
    public static class GraphicsExtensions
    {
        public const int DefaultJpegQuality = 85;

        public static uint SamplesPerPixel(this PixelType pt)
        {
            return ((uint)pt >> 8) & 0xFF;
        }

        public static uint BitsPerSample(this PixelType pt)
        {
            return ((uint)pt) & 0xFF;
        }

        public static uint BitsPerPixel(this PixelType pt)
        {
            return BitsPerSample(pt) * SamplesPerPixel(pt);
        }

        public static uint BytesPerPixel(this PixelType pt)
        {
            // Integer shift truncates, so any format under 8 bits per pixel gives 0.
            return BitsPerPixel(pt) >> 3;
        }

        public static uint ARGB(byte a, byte r, byte g, byte b)
        {
            return ((uint)a << 24) | ((uint)r << 16) | ((uint)g << 8) | ((uint)b << 0);
        }

        public static byte GetBlue(this uint rgba) => (byte)rgba;
        public static byte GetGreen(this uint rgba) => (byte)(rgba >> 8);
        public static byte GetRed(this uint rgba) => (byte)(rgba >> 16);
        public static byte GetAlpha(this uint rgba) => (byte)(rgba >> 24);

        /// <summary>
        /// For width 10 at 24 bpp (240 bits), no gap gives (240+7)&gt;&gt;3 = 30 bytes. With gap it
        /// gives ((240+31)&gt;&gt;5)&lt;&lt;2 = 32, padding each row to a 4-byte boundary.
        /// </summary>
        public static int GetLineBytes(int width, int bpp, bool gap)
        {
            if (!gap)
                return (width * bpp + 7) >> 3;
            else
                return ((width * bpp + 31) >> 5) << 2;
        }
    }
}
