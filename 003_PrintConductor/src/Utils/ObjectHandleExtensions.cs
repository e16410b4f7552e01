/*
 * Wraps GCHandle: ToGcHandle allocates a normal handle that keeps an object alive, and the
 * ToIntPtr overloads turn an object or a handle into an IntPtr for native code. Path2 returns a
 * path's extension without its leading dot, optionally lowercased, or null if anything throws.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Security;

namespace Utils
{
    public static class ObjectHandleExtensions
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static IntPtr ToIntPtr(this object target)
        {
            // The handle allocated here is not returned, so it can be freed only by recovering it
            // from the IntPtr with GCHandle.FromIntPtr.
            return ToIntPtr(GCHandle.Alloc(target));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static GCHandle ToGcHandle(this object target)
        {
            return GCHandle.Alloc(target);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static IntPtr ToIntPtr(this GCHandle target)
        {
            return GCHandle.ToIntPtr(target);
        }
    }

    public static class Path2
    {
        /// <summary>
        /// Возвращает расширение файла без первого символа
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetExt(string filepath)
        {
            try
            {
                string ext = Path.GetExtension(filepath);
                if (!ext.IsNullOrEmpty())
                {
                    // For example, "b.PDF" gives ".PDF" and then "PDF".
                    ext = ext.Remove(0, 1);
                }
                return ext;
            }
            catch { }
            return null;
        }

        /// <summary>
        /// Возвращает расширение файла в нижнем регистре без первого символа
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetExtLower(string filepath)
        {
            try
            {
                string ext = Path.GetExtension(filepath);
                if (!ext.IsNullOrEmpty())
                {
                    ext = ext.Remove(0, 1);
                }
                // When Path.GetExtension returns null for a null path, ToLowerInvariant throws and
                // the catch turns that into null.
                return ext.ToLowerInvariant();
            }
            catch { }
            return null;            
        }
    }
}
