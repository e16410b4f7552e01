/*
 * Hex digit helpers: IsHexadecimal accepts 0-9, A-F and a-f, and GetHexadecimal maps such a digit
 * to 0-15, so 'c' gives 12.
 */
namespace Utils
{
    public static class CharExtensions
    {
        public static bool IsHexadecimal(this char c)
        {
            if (!((c >= '0') && (c <= '9') || (c >= 'A') && (c <= 'F') || (c >= 'a') && (c <= 'f')))
                return false;
            return true;
        }

        public static byte GetHexadecimal(this char c)
        {
            return (byte)(c <= '9' ? (c - '0') : (c <= 'F' ? (10 + c - 'A') : (c - 'a' + 10)));
        }
    }
}
