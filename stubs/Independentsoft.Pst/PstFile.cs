// Plain stand-in for Independentsoft.Pst (a PST/OST reader that the package feed does not serve).
// Only what CaldaZa's CPSTHelper calls. Reading the PST node and table structures is that library's
// work and is not rebuilt: PstFile checks the file's header ("!BDN" and a known format version) and
// refuses anything else; the mailbox root, named after the file, holds no folders and no items.
using System;
using System.Collections.Generic;
using System.IO;

namespace Independentsoft.Pst
{
    public class PstFile : IDisposable
    {
        public PstFile(string fileName)
        {
            var head = new byte[12];
            using (var fs = File.OpenRead(fileName))
                if (fs.Read(head, 0, head.Length) < head.Length)
                    throw new InvalidDataException("Not a PST file: too short.");
            if (head[0] != (byte)'!' || head[1] != (byte)'B' || head[2] != (byte)'D' || head[3] != (byte)'N')
                throw new InvalidDataException("Not a PST file: no '!BDN' signature.");
            int nVersion = BitConverter.ToUInt16(head, 10);
            if (nVersion != 14 && nVersion != 15 && nVersion != 23 && nVersion != 36)
                throw new InvalidDataException("Unknown PST format version " + nVersion + ".");
            MailboxRoot = new Folder(1, 0, Path.GetFileNameWithoutExtension(fileName));
        }

        public Folder MailboxRoot { get; }

        public void Dispose() { }
    }

    public class Folder
    {
        internal Folder(long id, long parentId, string displayName) { Id = id; ParentId = parentId; DisplayName = displayName; }

        public long Id { get; }
        public long ParentId { get; }
        public string DisplayName { get; }

        public IList<Folder> GetFolders(bool recursive) => new List<Folder>();
        public IList<Item> GetItems() => new List<Item>();
    }

    public class Item
    {
        public long ParentId { get; internal set; }
        public string Subject { get; internal set; }
        public long Size { get; internal set; }
        public DateTime LastModificationTime { get; internal set; }
        public DateTime MessageDeliveryTime { get; internal set; }

        public void Save(string fileName) => throw new NotSupportedException("Items can't be read by this PST stand-in.");
    }
}
