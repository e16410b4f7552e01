/*
 * A record of one file entry, kept as public fields with no behaviour: its location and archive,
 * size and timestamp, page count, per-file settings, session and mail-delivery details, and its
 * list type and status.
 */
using System;
using System.IO.Compression;

namespace PrintConductor
{
    #region Exchange = to save space
    public class FileEntry_Exchange
    {
        public string path;
        public string archive;
        public int root;
        public long size;
        public DateTime lastModifiedTime;
        public FileEntry_SeparateSettings separateSettings;
        public int pages;
        public bool isTemporaryInCurrentSession;
        public DateTime? _mailDeliveryTime;
        public FileEntry.ListItemType listItemType;
        public FileEntry.Status status;
    }
    #endregion
}
