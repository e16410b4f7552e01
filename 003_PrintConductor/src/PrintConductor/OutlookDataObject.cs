using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using ComTypes = System.Runtime.InteropServices.ComTypes;

namespace PrintConductor
{
    /// <summary>
    /// Reads the mail attachments a mail client drops on the file list (MainWindow.FileList_Drop):
    /// "FileGroupDescriptorW" gives the file names, "FileContents" one stream per file, in the same
    /// order. Any other format is read from the dropped data as it is.
    /// </summary>
    public class OutlookDataObject
    {
        const string FileGroupDescriptorW   = "FileGroupDescriptorW";
        const string FileContents           = "FileContents";

        // FILEDESCRIPTORW: flags, clsid, sizel, pointl, attributes, three FILETIMEs, size
        // high/low (72 bytes), then cFileName, WCHAR[260].
        const int DescriptorSize            = 592;
        const int FileNameOffset            = 72;
        const int FileNameChars             = 260;

        readonly IDataObject data;

        public OutlookDataObject(IDataObject data)
        {
            this.data                       = data;
        }

        public object GetData(string format)
        {
            switch (format)
            {
                case FileGroupDescriptorW:
                    return GetFileNames(data.GetData(FileGroupDescriptorW) as MemoryStream);
                case FileContents:
                    var names               = GetFileNames(data.GetData(FileGroupDescriptorW) as MemoryStream);
                    var contents            = new MemoryStream[names.Length];
                    for (int i = 0; i < names.Length; i++)
                        contents[i]         = GetFileContents(i);
                    return contents;
                default:
                    return data.GetData(format);
            }
        }

        /// <summary>
        /// The names in a FILEGROUPDESCRIPTORW: a count, then one fixed-size descriptor per file.
        /// </summary>
        internal static string[] GetFileNames(MemoryStream descriptor)
        {
            if (descriptor == null)
                return new string[0];

            byte[] bytes                    = descriptor.ToArray();
            int count                       = BitConverter.ToInt32(bytes, 0);
            var names                       = new string[count];
            for (int i = 0; i < count; i++)
            {
                string name                 = Encoding.Unicode.GetString(bytes, 4 + i * DescriptorSize + FileNameOffset, FileNameChars * 2);
                int end                     = name.IndexOf('\0');
                names[i]                    = end < 0 ? name : name.Substring(0, end);
            }
            return names;
        }

        /// <summary>
        /// The contents of the file at index i: the plain data object holds only the first, so the
        /// underlying COM data object is asked with the index.
        /// </summary>
        MemoryStream GetFileContents(int index)
        {
            var comData                     = data as ComTypes.IDataObject;
            if (comData == null)
                return data.GetData(FileContents) as MemoryStream;

            var format                      = new ComTypes.FORMATETC
            {
                cfFormat                    = (short)DataFormats.GetDataFormat(FileContents).Id,
                dwAspect                    = ComTypes.DVASPECT.DVASPECT_CONTENT,
                lindex                      = index,
                ptd                         = IntPtr.Zero,
                tymed                       = ComTypes.TYMED.TYMED_ISTREAM | ComTypes.TYMED.TYMED_HGLOBAL,
            };
            comData.GetData(ref format, out ComTypes.STGMEDIUM medium);
            try
            {
                switch (medium.tymed)
                {
                    case ComTypes.TYMED.TYMED_ISTREAM:
                        var stream          = (ComTypes.IStream)Marshal.GetObjectForIUnknown(medium.unionmember);
                        stream.Stat(out ComTypes.STATSTG stat, 1);
                        var buffer          = new byte[stat.cbSize];
                        stream.Read(buffer, buffer.Length, IntPtr.Zero);
                        Marshal.ReleaseComObject(stream);
                        return new MemoryStream(buffer);
                    case ComTypes.TYMED.TYMED_HGLOBAL:
                        int size            = (int)GlobalSize(medium.unionmember);
                        var bytes           = new byte[size];
                        Marshal.Copy(GlobalLock(medium.unionmember), bytes, 0, size);
                        GlobalUnlock(medium.unionmember);
                        return new MemoryStream(bytes);
                    default:
                        return null;
                }
            }
            finally
            {
                ReleaseStgMedium(ref medium);
            }
        }

        [DllImport("ole32.dll")]
        static extern void ReleaseStgMedium(ref ComTypes.STGMEDIUM pmedium);
        [DllImport("kernel32.dll")]
        static extern IntPtr GlobalLock(IntPtr hMem);
        [DllImport("kernel32.dll")]
        static extern bool GlobalUnlock(IntPtr hMem);
        [DllImport("kernel32.dll")]
        static extern UIntPtr GlobalSize(IntPtr hMem);
    }
}
