using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Collections;

namespace Shell32
{
    /// <summary>
    /// Declares only Item; the shell supplies enumeration over the folder's entries.
    /// </summary>
    [ComImport, Guid("744129E0-CBE5-11CE-8350-444553540000"), TypeIdentifier]
    public interface FolderItems : IEnumerable
    {
        /// <summary>
        /// Item takes a VARIANT, so the index may be an integer position or a string name.
        /// </summary>
        [DispId(1610743811)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FolderItem Item([In, Optional, MarshalAs(UnmanagedType.Struct)] object index);
    }
}
