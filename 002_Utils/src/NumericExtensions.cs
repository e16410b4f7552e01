/*
 * Clamp limits a comparable value to the range from min to max using CompareTo. The Swab overloads
 * reverse the byte order of 16-, 32- and 64-bit unsigned integers.
 */
using System;

namespace Utils
{
    public static class NumericExtensions
    {
        public static T Clamp<T>(this T val, T min, T max) where T : IComparable<T>
        {
            // min is tested first, so if min exceeds max, a value below min returns min and any
            // other value beyond max returns max.
            return val.CompareTo(min) < (int)0 ? min : val.CompareTo(max) > (int)0 ? max : val;
        }

        #region endians

        /// <summary>
        /// Unlike the 32- and 64-bit overloads, this one is not an extension method. For example,
        /// 0x1234 becomes 0x3412.
        /// </summary>
        public static UInt16 Swab(UInt16 val)
        {
            return (UInt16)((UInt16)(((UInt16)val << 8)) | ((UInt16)val >> 8));
        }

        public static UInt32 Swab(this UInt32 val)
        {
            // For example, 0x11223344 becomes 0x44332211: the outer bytes shift by 24 bits and the
            // inner bytes by 8.
            return (UInt32)(((UInt32)val << 24) |
                (((UInt32)val & (UInt32)0x0000ff00) << 8) |
                (((UInt32)val & (UInt32)0x00ff0000) >> 8) |
                ((UInt32)val >> 24));
        }

        public static UInt64 Swab(this UInt64 val)
        {
            // Each byte moves to its mirror position. The lowest byte shifts left 56 and the
            // highest right 56, and the inner pairs shift by 40, 24 and 8.
            return
                (((UInt64)val << 56) |
                ((UInt64)val >> 56) |
                (((UInt64)val & (UInt64)(0x000000000000ff00ul)) << 40) |
                (((UInt64)val & (UInt64)(0x0000000000ff0000ul)) << 24) |
                (((UInt64)val & (UInt64)(0x00000000ff000000ul)) << 8) |
                (((UInt64)val & (UInt64)(0x000000ff00000000ul)) >> 8) |
                (((UInt64)val & (UInt64)(0x0000ff0000000000ul)) >> 24) |
                (((UInt64)val & (UInt64)(0x00ff000000000000ul)) >> 40));
        }

        #endregion
    }
}
