/*
 * Two AccountContainer objects count as equal when their VerifyAlgo strings match, ignoring case
 * under the invariant culture. Hashed collections and Distinct can then group them.
 */
using System;
using System.Collections.Generic;

namespace PrintConductor.Visitors {
    class ListenerModelVisitor : IEqualityComparer<AccountContainer> {
        public bool Equals(AccountContainer ident, AccountContainer cont) {
            return ident.VerifyAlgo().Equals(cont.VerifyAlgo(), StringComparison.InvariantCultureIgnoreCase);
        }

        public int GetHashCode(AccountContainer value) {
            // Hashing with the same case-insensitive comparer gives "ABC" and "abc" equal hash
            // codes, which keeps hashing consistent with Equals.
            return StringComparer.InvariantCultureIgnoreCase.GetHashCode(value.VerifyAlgo());
        }
    }
}
