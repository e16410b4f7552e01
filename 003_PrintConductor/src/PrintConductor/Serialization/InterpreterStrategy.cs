using System;
using System.Collections.Generic;
using Utils;

namespace PrintConductor
{
    /// <summary>
    /// Compares <see cref="FileEntry"/> instances by their full path (an archive entry's under its archive), ignoring case.
    /// </summary>
    internal class FEcmprByPath : IEqualityComparer<FileEntry>
    {
        public bool Equals(FileEntry value, FileEntry other)
        {
            // Throws if either entry or its path is null.
            return ExcludeReg(value).Equals(ExcludeReg(other), StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// Uses the same invariant case-insensitive rule as Equals, so entries that compare equal
        /// always hash alike.
        /// </summary>
        public int GetHashCode(FileEntry spec)
        {
            return StringComparer.InvariantCultureIgnoreCase.GetHashCode(ExcludeReg(spec));
        }

        // The entry's path inside its archive combined under the archive's Path, or the file's own path.
        static string ExcludeReg(FileEntry fe)
        {
            if (!fe.Archive.IsNullOrEmpty()) return LongPath.Combine(fe.Path, fe.Fullpath.TrimStart('\\')); else return fe.Fullpath;
        }
    } // class

} // namespace
