using System;
using System.Collections.Generic;
using PrintConductor.Common;

namespace PrintConductor.Serialization
{
    /// <summary>
    /// Compares <see cref="VisitorWrapper"/> instances by their <c>ExcludeReg</c> text, ignoring case.
    /// </summary>
    internal class InterpreterStrategy : IEqualityComparer<VisitorWrapper>
    {
        public bool Equals(VisitorWrapper value, VisitorWrapper other)
        {
            // Throws if either entry or its ExcludeReg text is null.
            return value.ExcludeReg().Equals(other.ExcludeReg(), StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// Uses the same invariant case-insensitive rule as Equals, so entries that compare equal
        /// always hash alike.
        /// </summary>
        public int GetHashCode(VisitorWrapper spec)
        {
            return StringComparer.InvariantCultureIgnoreCase.GetHashCode(spec.ExcludeReg());
        }
    } // class

} // namespace
