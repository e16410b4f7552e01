using System.Runtime.InteropServices;

namespace Shell32
{
    /// <summary>
    /// The shell's item of a folder, as FolderItems.Item returns it; an embedded interop
    /// declaration like FolderItems, with none of its members called here.
    /// </summary>
    [ComImport, Guid("FAC32C80-CBE4-11CE-8350-444553540000"), TypeIdentifier]
    public interface FolderItem
    {
    }
}
