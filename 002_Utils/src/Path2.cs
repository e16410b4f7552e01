/*
 * Returns a path's extension without the leading dot, or null if the lookup throws. GetExtLower
 * also lower-cases it invariantly, so "a\b.TXT" gives "txt", and a path with no extension gives an
 * empty string.
 */
using System;
using System.IO;

using System.Security;

namespace Utils
{
    public static class Path2
    {
        public static string GetExt(string filepath)
        {
            try
            {
                string ext = Path.GetExtension(filepath);
                if (!ext.IsNullOrEmpty()) ext = ext.Remove(0, 1);
                return ext;
            }
            catch { }
            return null;
        }

        public static string GetExtLower(string filepath)
        {
            try
            {
                string ext = Path.GetExtension(filepath);
                if (!ext.IsNullOrEmpty()) ext = ext.Remove(0, 1);
                // A null path yields a null extension, which throws here and is turned into null
                // by the catch.
                return ext.ToLowerInvariant();
            }
            catch { }
            return null;
        }
    }
}
