/*
 * An equality comparer for ReponseCandidate that treats every pair as equal and gives every object
 * the hash code 0.
 */
using System.Collections.Generic;
using PrintConductor.Licensing;
using PrintConductor.Visitors;
using Utils;
using Utils.Controls;
using PrintConductor.Stubs;

namespace PrintConductor.Strategies
{
    class ProccesorCreatorStrategy : IEqualityComparer<ReponseCandidate>
    {
        /// <summary>
        /// Because Equals is always true and GetHashCode is always 0, a HashSet or Distinct that
        /// uses this comparer keeps only the first of [a, b, c].
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool Equals(ReponseCandidate x, ReponseCandidate y)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public int GetHashCode(ReponseCandidate obj)
        {
            return 0;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ProccesorCreatorStrategy()
        {
        }

        static ProccesorCreatorStrategy()
        {
            StubCandidateLicense.ViewStrategy();
        }
    }

}
