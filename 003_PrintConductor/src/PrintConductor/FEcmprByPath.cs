using System;
using System.Collections.Generic;

namespace PrintConductor
{
    /// <summary>
    /// Keeps the file list unique by location: two entries are the same file when their archive
    /// and path match, ignoring case as Windows paths do.
    /// </summary>
    public class FEcmprByPath : IEqualityComparer<FileEntry>
    {
        public bool Equals(FileEntry x, FileEntry y)
        {
            if (ReferenceEquals(x, y))
                return true;
            if (x == null || y == null)
                return false;
            return string.Equals(x.Fullpath, y.Fullpath, StringComparison.InvariantCultureIgnoreCase)
                && string.Equals(x.Archive ?? "", y.Archive ?? "", StringComparison.InvariantCultureIgnoreCase);
        }

        public int GetHashCode(FileEntry fe)
        {
            return StringComparer.InvariantCultureIgnoreCase.GetHashCode(fe.Fullpath ?? "");
        }
    }
}
