/*
 * Implements the WPF IDataObject contract around a wrapped WPF data object, keeping a COM
 * IDataObject beside it. A nested class declares the OLE and Win32 interop: the shell's file-group
 * and file descriptor layouts in ANSI and Unicode, the ILockBytes and IStorage COM interfaces, and
 * calls that build a compound file in global memory and hand back its handle.
 */
using Microsoft.Win32;
using System;
using System.IO;
using System.IO.Packaging;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows;
using System.Windows.Controls;
using Utils.Consumers;

namespace Utils.Templates
{
    /// <summary>
    /// The three GetData, three GetDataPresent, two GetFormats and four SetData overloads make up
    /// the whole System.Windows.IDataObject surface, so an instance can stand wherever WPF expects
    /// a data object.
    /// </summary>
    public class ClassModel : System.Windows.IDataObject
    {
        /// <summary>
        /// underlyingDataObject and oleUnderlyingDataObject use the WPF data-object interface;
        /// comUnderlyingDataObject uses the COM one, so native calls need no extra wrapping.
        /// </summary>
        private System.Windows.IDataObject underlyingDataObject;
        private System.Runtime.InteropServices.ComTypes.IDataObject comUnderlyingDataObject;
        private System.Windows.IDataObject oleUnderlyingDataObject;
        private System.Reflection.MethodInfo _PublisherModel;

        /// <summary>
        /// Runs once, before the first instance is built or any static member is touched.
        /// </summary>
        static ClassModel()
        {
            TestThreadConsumer.ConnectImporter();
        }

    	/// <summary>
    	/// The parameter has the same name as the field, so inside this body the field must be
    	/// written as this.underlyingDataObject.
    	/// </summary>
    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public ClassModel(System.Windows.IDataObject underlyingDataObject)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public object GetData(Type format)
    	{
    		return default(object);
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public object GetData(string format)
    	{
    		return default(object);
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public object GetData(string format, bool autoConvert)
    	{
    		return default(object);
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public MemoryStream ResetAuthentication(string format, int index)
    	{
    		return default(MemoryStream);
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public bool GetDataPresent(Type format)
    	{
    		return true;
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public bool GetDataPresent(string format)
    	{
    		return true;
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public bool GetDataPresent(string format, bool autoConvert)
    	{
    		return true;
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public string[] GetFormats()
    	{
    		return default(string[]);
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public string[] GetFormats(bool autoConvert)
    	{
    		return default(string[]);
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public void SetData(object data)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public void SetData(Type format, object data)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public void SetData(string format, object data)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public void SetData(string format, object data, bool autoConvert)
    	{
    	}

        /// <summary>
        /// Private, so these interop types and imports can be reached only from code inside
        /// ClassModel.
        /// </summary>
        private class NativeMethods
        {
            static NativeMethods()
            {
                TestThreadConsumer.ConnectImporter();
            }

            /// <summary>
            /// Sequential layout keeps x before y, giving two 32-bit ints in 8 bytes. Static
            /// members, this static constructor included, take no space in the marshaled layout.
            /// </summary>
            [StructLayout(LayoutKind.Sequential)]
            public sealed class POINTL
            {
                public int x;
                public int y;

                static POINTL()
                {
                    TestThreadConsumer.ConnectImporter();
                }
            }

            /// <summary>
            /// Same 8-byte shape as POINTL: cx then cy, each a 32-bit int.
            /// </summary>
            [StructLayout(LayoutKind.Sequential)]
            public sealed class SIZEL
            {
                public int cx;
                public int cy;

                static SIZEL()
                {
                    TestThreadConsumer.ConnectImporter();
                }
            }

            /// <summary>
            /// Returns a pointer to the first byte of a global memory block, or IntPtr.Zero on
            /// failure. It is private, so only code inside NativeMethods can call it.
            /// </summary>
            [DllImport("kernel32.dll", EntryPoint = "GlobalLock")]
            private static extern IntPtr GlobalLock(IntPtr hMem);

            /// <summary>
            /// ANSI form of the shell's file group descriptor: cItems gives how many file
            /// descriptors the block holds.
            /// </summary>
            [StructLayout(LayoutKind.Sequential)]
            public sealed class FILEGROUPDESCRIPTORA
            {
                public uint cItems;
                public NativeMethods.FILEDESCRIPTORA[] fgd;

                static FILEGROUPDESCRIPTORA()
                {
                    TestThreadConsumer.ConnectImporter();
                }
            }

            /// <summary>
            /// With PreserveSig false, a failing HRESULT is thrown as an exception and the native
            /// out parameter becomes the return value. Passing IntPtr.Zero makes OLE allocate the
            /// memory itself, and fDeleteOnRelease true frees that memory when the lock-bytes
            /// object is released.
            /// </summary>
            [DllImport("ole32.dll", EntryPoint = "CreateILockBytesOnHGlobal", PreserveSig = false)]
            public static extern NativeMethods.ILockBytes CreateILockBytesOnHGlobal(IntPtr hGlobal, bool fDeleteOnRelease);

            /// <summary>
            /// dwFlags tells which of the later fields hold valid data. The file size is split into
            /// two halves: with nFileSizeHigh 1 and nFileSizeLow 16, the size is (1 &lt;&lt; 32) +
            /// 16 = 4294967312 bytes.
            /// </summary>
            [StructLayout(LayoutKind.Sequential)]
            public sealed class FILEDESCRIPTORA
            {
                public uint dwFlags;
                public Guid clsid;
                public NativeMethods.SIZEL sizel;
                public NativeMethods.POINTL pointl;
                public uint dwFileAttributes;
                /// <summary>
                /// Each FILETIME is a 64-bit count of 100-nanosecond intervals, stored as low and
                /// high 32-bit halves.
                /// </summary>
                public System.Runtime.InteropServices.ComTypes.FILETIME ftCreationTime;
                public System.Runtime.InteropServices.ComTypes.FILETIME ftLastAccessTime;
                public System.Runtime.InteropServices.ComTypes.FILETIME ftLastWriteTime;
                public uint nFileSizeHigh;
                public uint nFileSizeLow;
                /// <summary>
                /// The name is stored inline in a fixed 260-character buffer. The class sets no
                /// CharSet, so it marshals as ANSI and the buffer takes 260 bytes.
                /// </summary>
                [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
                public string cFileName;

                static FILEDESCRIPTORA()
                {
                    TestThreadConsumer.ConnectImporter();
                }
            }

            /// <summary>
            /// Returns the global memory handle that backs a lock-bytes object, which lets the
            /// bytes a storage wrote be read out or handed on. PreserveSig false turns the out
            /// handle into the return value and a failing HRESULT into an exception.
            /// </summary>
            [DllImport("ole32.dll", EntryPoint = "GetHGlobalFromILockBytes", CharSet = CharSet.Auto, PreserveSig = false)]
            public static extern IntPtr GetHGlobalFromILockBytes(NativeMethods.ILockBytes pLockBytes);

            /// <summary>
            /// Builds a compound-file storage on top of the lock-bytes object. grfMode carries
            /// the STGM access and creation flags, and the last argument is reserved and must be 0.
            /// </summary>
            [DllImport("ole32.dll", EntryPoint = "StgCreateDocfileOnILockBytes", CharSet = CharSet.Unicode, PreserveSig = false)]
            public static extern NativeMethods.IStorage StgCreateDocfileOnILockBytes(NativeMethods.ILockBytes plkbyt, uint grfMode, uint reserved);

            /// <summary>
            /// Unicode form of the group descriptor; it differs from the ANSI one only in the
            /// element type of fgd.
            /// </summary>
            [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
            public sealed class FILEGROUPDESCRIPTORW
            {
                public uint cItems;
                public NativeMethods.FILEDESCRIPTORW[] fgd;

                static FILEGROUPDESCRIPTORW()
                {
                    TestThreadConsumer.ConnectImporter();
                }
            }

            /// <summary>
            /// Same field order as FILEDESCRIPTORA. CharSet.Unicode makes cFileName 260 two-byte
            /// characters, so the name buffer takes 520 bytes instead of 260.
            /// </summary>
            [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
            public sealed class FILEDESCRIPTORW
            {
                public uint dwFlags;
                public Guid clsid;
                public NativeMethods.SIZEL sizel;
                public NativeMethods.POINTL pointl;
                public uint dwFileAttributes;
                public System.Runtime.InteropServices.ComTypes.FILETIME ftCreationTime;
                public System.Runtime.InteropServices.ComTypes.FILETIME ftLastAccessTime;
                public System.Runtime.InteropServices.ComTypes.FILETIME ftLastWriteTime;
                public uint nFileSizeHigh;
                public uint nFileSizeLow;
                [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
                public string cFileName;

                static FILEDESCRIPTORW()
                {
                    TestThreadConsumer.ConnectImporter();
                }
            }

            /// <summary>
            /// InterfaceIsIUnknown means the methods below fill vtable slots right after
            /// QueryInterface, AddRef and Release, in declared order. COM calls by slot, so
            /// reordering, inserting or removing a method sends calls to the wrong native method.
            /// </summary>
            [Guid("0000000B-0000-0000-C000-000000000046")]
            [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
            [ComImport]
            public interface IStorage
            {
                /// <summary>
                /// Creates a named stream inside this storage. grfMode takes STGM flags, and both
                /// reserved values are passed as 0.
                /// </summary>
                [return: MarshalAs(UnmanagedType.Interface)]
                IStream CreateStream([In][MarshalAs(UnmanagedType.BStr)] string pwcsName, [In][MarshalAs(UnmanagedType.U4)] int grfMode, [In][MarshalAs(UnmanagedType.U4)] int reserved1, [In][MarshalAs(UnmanagedType.U4)] int reserved2);

                /// <summary>
                /// Opens an existing named stream. reserved1 is a pointer-sized reserved value and
                /// reserved2 an int, and both are passed as zero.
                /// </summary>
                [return: MarshalAs(UnmanagedType.Interface)]
                IStream OpenStream([In][MarshalAs(UnmanagedType.BStr)] string pwcsName, IntPtr reserved1, [In][MarshalAs(UnmanagedType.U4)] int grfMode, [In][MarshalAs(UnmanagedType.U4)] int reserved2);

                /// <summary>
                /// Creates a child storage, which can hold streams and further storages just as
                /// this one does.
                /// </summary>
                [return: MarshalAs(UnmanagedType.Interface)]
                NativeMethods.IStorage CreateStorage([In][MarshalAs(UnmanagedType.BStr)] string pwcsName, [In][MarshalAs(UnmanagedType.U4)] int grfMode, [In][MarshalAs(UnmanagedType.U4)] int reserved1, [In][MarshalAs(UnmanagedType.U4)] int reserved2);

                /// <summary>
                /// Opens an existing child storage; pstgPriority and snbExclude are native
                /// pointers, so IntPtr.Zero passes none.
                /// </summary>
                [return: MarshalAs(UnmanagedType.Interface)]
                NativeMethods.IStorage OpenStorage([In][MarshalAs(UnmanagedType.BStr)] string pwcsName, IntPtr pstgPriority, [In][MarshalAs(UnmanagedType.U4)] int grfMode, IntPtr snbExclude, [In][MarshalAs(UnmanagedType.U4)] int reserved);

                /// <summary>
                /// Copies this storage's contents into stgDest, skipping the ciidExclude interface
                /// IDs listed in pIIDExclude.
                /// </summary>
                void CopyTo(int ciidExclude, [In][MarshalAs(UnmanagedType.LPArray)] Guid[] pIIDExclude, IntPtr snbExclude, [In][MarshalAs(UnmanagedType.Interface)] NativeMethods.IStorage stgDest);
                void MoveElementTo([In][MarshalAs(UnmanagedType.BStr)] string pwcsName, [In][MarshalAs(UnmanagedType.Interface)] NativeMethods.IStorage stgDest, [In][MarshalAs(UnmanagedType.BStr)] string pwcsNewName, [In][MarshalAs(UnmanagedType.U4)] int grfFlags);
                /// <summary>
                /// In transacted mode, changes reach the backing lock bytes only after Commit, and
                /// Revert drops changes made since the last commit.
                /// </summary>
                void Commit(int grfCommitFlags);
                void Revert();
                /// <summary>
                /// Returns an enumerator over the storage's elements as an untyped COM object,
                /// which the caller has to cast.
                /// </summary>
                void EnumElements([In][MarshalAs(UnmanagedType.U4)] int reserved1, IntPtr reserved2, [In][MarshalAs(UnmanagedType.U4)] int reserved3, [MarshalAs(UnmanagedType.Interface)] out object ppVal);
                void DestroyElement([In][MarshalAs(UnmanagedType.BStr)] string pwcsName);
                void RenameElement([In][MarshalAs(UnmanagedType.BStr)] string pwcsOldName, [In][MarshalAs(UnmanagedType.BStr)] string pwcsNewName);
                void SetElementTimes([In][MarshalAs(UnmanagedType.BStr)] string pwcsName, [In] System.Runtime.InteropServices.ComTypes.FILETIME pctime, [In] System.Runtime.InteropServices.ComTypes.FILETIME patime, [In] System.Runtime.InteropServices.ComTypes.FILETIME pmtime);
                void SetClass([In] ref Guid clsid);
                void SetStateBits(int grfStateBits, int grfMask);
            }

            /// <summary>
            /// The same slot-order rule as IStorage applies: these six methods must stay in this
            /// order after the IUnknown slots.
            /// </summary>
            [Guid("0000000A-0000-0000-C000-000000000046")]
            [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
            [ComImport]
            public interface ILockBytes
            {
                /// <summary>
                /// pcbRead is a one-element array that receives the number of bytes actually read,
                /// which can be less than cb near the end of the data.
                /// </summary>
                void ReadAt([In][MarshalAs(UnmanagedType.U8)] long ulOffset, [Out][MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1)] byte[] pv, [In][MarshalAs(UnmanagedType.U4)] int cb, [Out][MarshalAs(UnmanagedType.LPArray)] int[] pcbRead);
                /// <summary>
                /// The source bytes come through a raw pointer, so the caller must keep that memory
                /// valid for cb bytes during the call.
                /// </summary>
                void WriteAt([In][MarshalAs(UnmanagedType.U8)] long ulOffset, IntPtr pv, [In][MarshalAs(UnmanagedType.U4)] int cb, [Out][MarshalAs(UnmanagedType.LPArray)] int[] pcbWritten);
                void Flush();
                /// <summary>
                /// Resizes the byte array. Storage calls this to grow or shrink the global memory
                /// block it writes into.
                /// </summary>
                void SetSize([In][MarshalAs(UnmanagedType.U8)] long cb);
                /// <summary>
                /// dwLockType selects the kind of lock on the range starting at libOffset and
                /// running cb bytes. UnlockRegion must be given the same offset, length and type.
                /// </summary>
                void LockRegion([In][MarshalAs(UnmanagedType.U8)] long libOffset, [In][MarshalAs(UnmanagedType.U8)] long cb, [In][MarshalAs(UnmanagedType.U4)] int dwLockType);
                void UnlockRegion([In][MarshalAs(UnmanagedType.U8)] long libOffset, [In][MarshalAs(UnmanagedType.U8)] long cb, [In][MarshalAs(UnmanagedType.U4)] int dwLockType);
            }
        }
    }
}
