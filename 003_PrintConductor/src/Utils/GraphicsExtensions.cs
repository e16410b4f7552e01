using System.Runtime.CompilerServices;

namespace Utils
{
    public static class GraphicsExtensions
    {
        public const int DefaultJpegQuality = 85;

        /// <summary>
        /// Чиосло выборок для пиксела по количеству компонентов, R-выборок, G-выборок, B-выборок, A-прозрачности
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static uint SamplesPerPixel(this PixelType pt)
        {
            // The pixel type value keeps the sample count in bits 8 to 15, for example 0x0308
            // gives 3 samples.
            return ((uint)pt >> 8) & 0xff;
        }

        /// <summary>
        /// Бит на выборку для отдельного компонента
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static uint BitsPerSample(this PixelType pt)
        {
            // The low byte holds the bits per sample, for example 0x0308 gives 8.
            return (uint)pt & 0xff;
        }

        /// <summary>
        /// Бит на одной пиксел по количеству бит выборки и коммпонентов
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static uint BitsPerPixel(this PixelType pt)
        {
            // For example 3 samples of 8 bits give 24 bits per pixel.
            return pt.BitsPerSample() * pt.SamplesPerPixel();
        }

        /// <summary>
        /// Байт на один пиксел по количеству бит на пиксел
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static uint BytesPerPixel(this PixelType pt)
        {
            // The division rounds down, so formats under 8 bits per pixel give 0 bytes and 12 bits
            // per pixel gives 1.
            return pt.BitsPerPixel() >> 3;
        }

        /// <summary>
        /// Format ARGB in UINT
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static uint ARGB(byte a, byte r, byte g, byte b)
        {
            // Alpha takes the top byte and blue the lowest, for example a=0xFF, r=0x10, g=0x20,
            // b=0x30 gives 0xFF102030.
            return (((uint)a) << 24) + (((uint)r) << 16) + (((uint)g) << 8) + (uint)b;
        }

        /// <summary>
        /// Возвращает значение синей компоненты по формату ARGB  или ABGR
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static byte GetBlue(this uint rgba)
        {
            // Only the lowest byte is kept; in ABGR order that byte is red rather than blue.
            return (byte)(rgba);
        }

        /// <summary>
        /// Возвращает значение зеленой компоненты по формату ARGB  или ABGR
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static byte GetGreen(this uint rgba)
        {
            return (byte)(rgba >> 8);
        }

        /// <summary>
        /// Возвращает значение красной компоненты по формату ARGB или ABGR
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static byte GetRed(this uint rgba)
        {
            return (byte)(rgba >> 0x10);
        }

        /// <summary>
        /// Возвращает значение компоненты прозрачности по формату ARGB или ABGR
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static byte GetAlpha(this uint rgba)
        {
            return (byte)(rgba >> 0x18);
        }

        /// <summary>
        /// Возвращает размер строки в байтах. gap=true -  строка дополняется фиктивными байтами, четыре байта адресация в ОЗУ
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int GetLineBytes(int width, int bpp, bool gap)
        {
            //Данный код преобразует биты в байты с округлением до цельного байта в большую сторону, т.е
            //если на одной строке 10 битовых точек - надо 2 байта.
            if (!gap) //если нет выравнивания на 32бита, то получаем количество байт, округленное в большую сторону, т.е., если
            {         //нужно 9 битов- получим 2, если 7- 1, если 8 - 1 
                return (width * bpp + 7) >> 3;
            }

            //пиксел и бит на пиксел определяют количество бит на одну строку
            var nWidthByte = width * bpp;

            //помещаем биты в 4байтовые слова, округленные в большую сторону
            var _4Byte = (nWidthByte + 31) >> 5;

            //преобразую в байты
            return _4Byte << 2;
        }
    }
}
