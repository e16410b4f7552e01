/*
 * Stream helpers that read and write fixed-size data and report failure through return values
 * instead of exceptions. The struct helpers move a struct's marshalled bytes between a stream and
 * a pinned buffer or unmanaged memory, so the byte count follows Marshal.SizeOf and the struct's
 * layout. FlatedBase64 writes its header with WriteStruct.
 */
using System;
using System.IO;

using System.Runtime.InteropServices;
using System.Text;

namespace Utils
{
    public static class StreamExtensions
    {
        public static bool SetPos(this Stream stream, long pos)
        {
            try
            {
                // Only positions inside the stream are accepted, so pos equal to Length (end of
                // stream) returns false.
                if (pos < stream.Length) { stream.Position = pos; return true; }
            }
            catch { }
            return false;
        }

        public static string ReadUtf8String(this Stream stream, int len)
        {
            try
            {
                var text = new byte[len];
                // This is a single Read call; if it returns fewer than len bytes, the result is
                // null even if more data would follow.
                if (len == stream.Read(text, 0, len))
                    return Encoding.UTF8.GetString(text, 0, len);
            }
            catch { }
            return null;
        }

        public static bool ReadUInt32(this Stream stream, ref UInt32 val)
        {
            try
            {
                var u32 = new byte[sizeof(UInt32)];
                if (sizeof(UInt32) == stream.Read(u32, 0, sizeof(UInt32)))
                {
                    // BitConverter decodes in the machine's byte order.
                    val = BitConverter.ToUInt32(u32, 0);
                    return true;
                }
            }
            catch { }
            return false;
        }

        public static T ReadStruct<T>(this Stream stream) where T : struct
        {
            int s = Marshal.SizeOf(typeof(T));
            byte[] data = new byte[s];
            // Reads in a loop until the struct's size is filled or the stream ends; a short read
            // returns default(T).
            int read = 0, n;
            while (read < s && (n = stream.Read(data, read, s - read)) > 0) read += n;
            if (read < s) return default(T);

            T theStructure = default(T);
            GCHandle handle = GCHandle.Alloc(data, GCHandleType.Pinned);
            try
            {
                theStructure = (T)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(T));
            }
            catch { return default(T); }
            finally
            {
                handle.Free();
            }

            return theStructure;
        }

        public static bool WriteStruct<T>(this Stream stream, T data) where T : struct
        {
            byte[] buffer = new byte[Marshal.SizeOf(typeof(T))];

            // Pinning the boxed copy of data gives the address from which its bytes are copied.
            GCHandle handle = GCHandle.Alloc(data, GCHandleType.Pinned);
            try
            {
                Marshal.Copy(handle.AddrOfPinnedObject(), buffer, 0, buffer.Length);
                stream.Write(buffer, 0, buffer.Length);
            }
            catch { return false; }
            finally
            {
                handle.Free();
            }

            return true;
        }

        public static bool WriteInteropStruct<T>(this Stream stream, T data) where T : struct
        {
            IntPtr pdata = IntPtr.Zero;
            try
            {
                int size = Marshal.SizeOf(typeof(T));
                pdata = Marshal.AllocHGlobal(size);
                // Unlike WriteStruct, nothing is pinned: StructureToPtr marshals the struct into
                // unmanaged memory first, and its bytes are then copied out.
                Marshal.StructureToPtr(data, pdata, false);

                byte[] buffer = new byte[size];
                Marshal.Copy(pdata, buffer, 0, size);
                stream.Write(buffer, 0, buffer.Length);
            }
            catch { return false; }
            finally
            {
                // The unmanaged buffer is freed on both the success and the failure path.
                if (pdata != IntPtr.Zero) Marshal.FreeHGlobal(pdata);
            }

            return true;
        }
    }
}
