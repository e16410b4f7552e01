/*
 * Static extension helpers for WPF windows, generic clamping and byte-order reversal, hex digits,
 * collections and binary stream I/O. The window helpers either show a window without it really
 * appearing, or find the Window that owns a visual child or template and hand it to a callback.
 * The stream helpers catch their own exceptions and report failure as false, null or default
 * rather than throwing, so callers must check what they return. ReadStruct and the two writers
 * move a struct's marshaled bytes to and from a stream.
 */
using System;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Runtime.InteropServices;

namespace Utils
{
    public static class WindowExtensions
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void ShowInvisible(this Window window)
        {
            //"as-far-as-possible-not-show-window" hack
            bool originalShowTaskbar = window.ShowInTaskbar;
            // Both settings are saved so they can be put back after the brief show.
            WindowState originalWindowState = window.WindowState;

            // Hidden from the taskbar and minimized, the Show/Hide pair makes WPF create the
            // native window with as little on-screen effect as possible.
            window.ShowInTaskbar = false;
            window.WindowState = WindowState.Minimized;
            window.Show();
            window.Hide();

            // Restored so a later real Show uses the caller's settings.
            window.ShowInTaskbar = originalShowTaskbar;
            window.WindowState = originalWindowState;
        }

        // Permits to call windows from one of its control
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void ForWindowFromChild(this object childDependencyObject, Action<Window> action)
        {
            // An input that is not a DependencyObject becomes null, the loop is skipped and the
            // action never runs.
            DependencyObject parent = childDependencyObject as DependencyObject;
            while (null != parent)
            {
                // The starting object itself is never tested, so calling this on a Window does not
                // match that window.
                parent = VisualTreeHelper.GetParent(parent);
                if (parent is Window window)
                {
                    action(window);
                    // Only the nearest Window ancestor gets the action; with none, nothing runs.
                    break;
                }
            }
        }

        // Permits to call windows from a control template permits
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void ForWindowFromTemplate(this object templateFrameworkElement, Action<Window> action)
        {
            // The direct cast throws for anything that is not a FrameworkElement, and only a
            // window that is the immediate templated parent matches.
            if (((FrameworkElement)templateFrameworkElement).TemplatedParent is Window window)
            {
                action(window);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static IntPtr GetWindowHandle(this Window window)
        {
            var wih = new WindowInteropHelper(window);
            // Handle is IntPtr.Zero until the native window exists, which ShowInvisible can force.
            return wih.Handle;
        }
    }

    public static class NumericExtensions
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static T Clamp<T>(this T val, T min, T max) where T : IComparable<T>
        {
            // Example: 15.Clamp(0, 10) gives 10 and -3 gives 0; if min exceeds max, the min test
            // wins.
            if (val.CompareTo(min) < 0)
                return min;
            else if (val.CompareTo(max) > 0)
                return max;
            else
                return val;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ushort Swab(ushort val)
        {
            // The value is promoted to int, so 0x1234 << 8 is 0x123400; the cast keeps 0x3400, and
            // OR with 0x12 gives 0x3412.
            return (ushort)(val << 8 | val >> 8);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static uint Swab(this uint val)
        {
            // Each byte moves to its mirror position, e.g. 0x11223344 becomes 0x44332211.
            return val << 24 |
                   (val & 0x0000FF00U) << 8 |
                   (val & 0x00FF0000U) >> 8 |
                   val >> 24;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ulong Swab(this ulong val)
        {
            // The two unmasked shifts move the outer bytes and discard the rest; each masked term
            // swaps one inner byte with its mirror.
            return val << 56
             | val >> 56
             | (val & 0x000000000000FF00UL) << 40
             | (val & 0x0000000000FF0000UL) << 24
             | (val & 0x00000000FF000000UL) << 8
             | (val & 0x000000FF00000000UL) >> 8
             | (val & 0x0000FF0000000000UL) >> 24
             | (val & 0x00FF000000000000UL) >> 40;
        }
    }

    public static class CharExtensions
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool IsHexadecimal(this char c) => (c >= '0' && c <= '9') || (c >= 'A' && c <= 'F') || (c >= 'a' && c <= 'f');
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static byte GetHexadecimal(this char c) => (byte)(c <= '9' ? c - '0' : (c <= 'F' ? c - 'A' : c - 'a') + 10);
    }

    public static class EnumerableExtensions
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool IsNullOrEmpty<T>(this IEnumerable<T> c) => c is null || !c.Any();

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool IsEmpty<T>(this IEnumerable<T> c) => !c.Any();

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static HashSet<T> ToHashSet<T>(this IEnumerable<T> source) => (source is null) ? default : new HashSet<T>(source);

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool UnionWithCheckNull<T>(this HashSet<T> @this, IEnumerable<T> items)
        {
            // Null or empty input returns false with the set unchanged, the same result as adding
            // a duplicate.
            if (items.IsNullOrEmpty())
                return false;

            bool success = true;
            foreach (var item in items)
            {
                // &= does not short-circuit, so every item is added even after a duplicate; true
                // only if all were new, e.g. {1} with [1,2] adds 2 and returns false.
                success &= @this.Add(item);
            }
            return success;
        }
    }

    public static class StreamExtensions
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool SetPos(this Stream stream, long pos)
        {
            try
            {
                // A position equal to Length returns false; a negative one, or a stream without
                // Length, throws inside the try and also returns false.
                if (pos < stream.Length)
                {
                    stream.Position = pos;
                    return true;
                }
            }
            catch
            {
            }
            return false;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string ReadUtf8String(this Stream stream, int len)
        {
            try
            {
                var str = new byte[len];
                // One Read call; a short read returns null although the position has moved.
                if (len == stream.Read(str, 0, len))
                {
                    return System.Text.Encoding.UTF8.GetString(str, 0, len);
                }
            }
            catch
            {
            }
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool ReadUInt32(this Stream stream, ref uint val)
        {
            try
            {
                var str = new byte[4];
                // A short read returns false and leaves val unchanged.
                if (4 == stream.Read(str, 0, 4))
                {
                    // We don't test if machine is litle-endian or big,
                    // We suppose that machine is the same for read and write in file
                    val = BitConverter.ToUInt32(str, 0);
                    return true;
                }
            }
            catch
            {
            }
            return false;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static T ReadStruct<T>(this Stream stream) where T : struct
        {
            var size = Marshal.SizeOf(typeof(T));
            var btab = new byte[size];
            int read = 0, n;
            while (read < size && (n = stream.Read(btab, read, size - read)) > 0) read += n;
            // A truncated read gives default, indistinguishable from an all-zero struct.
            if (read < size) return default;

            var result = new T();
            // Pinned so the buffer's address stays fixed while the marshaler reads it.
            var pinnedButab = GCHandle.Alloc(btab, GCHandleType.Pinned);
            try
            {
                result = (T)Marshal.PtrToStructure(pinnedButab.AddrOfPinnedObject(), typeof(T));
            }
            catch
            {
                return default;
            }
            finally
            {
                pinnedButab.Free();
            }

            return result;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool WriteStruct<T>(this Stream stream, T data) where T : struct
        {
            int len = Marshal.SizeOf(typeof(T));
            var arr = new byte[len];
            // A pinned boxed copy of data is copied byte for byte; WriteInteropStruct uses
            // StructureToPtr instead to get the marshaled layout.
            var dataHandle = GCHandle.Alloc(data, GCHandleType.Pinned);
            try
            {
                Marshal.Copy(dataHandle.AddrOfPinnedObject(), arr, 0, len);
                stream.Write(arr, 0, len);
            }
            catch
            {
                return false;
            }
            finally
            {
                dataHandle.Free();
            }

            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool WriteInteropStruct<T>(this Stream stream, T data) where T : struct
        {
            var ptr = IntPtr.Zero;
            try
            {
                int len = Marshal.SizeOf(typeof(T));
                ptr = Marshal.AllocHGlobal(len);
                // False because the fresh buffer holds no earlier structure to release.
                Marshal.StructureToPtr(data, ptr, false);
                var arr = new byte[len];
                Marshal.Copy(ptr, arr, 0, len);
                stream.Write(arr, 0, arr.Length);
            }
            catch
            {
                return false;
            }
            finally
            {
                // ptr is still zero if the allocation never succeeded, so there is nothing to
                // free.
                if (ptr != IntPtr.Zero)
                    Marshal.FreeHGlobal(ptr);
            }
            return true;
        }
    }
}
