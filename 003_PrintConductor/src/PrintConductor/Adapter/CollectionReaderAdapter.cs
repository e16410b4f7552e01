/*
 * Makes any two RegistryStubConsumer objects compare equal, so a hash set or dictionary built with
 * this comparer keeps at most one consumer. A static constructor calls two RepositoryConfiguration
 * methods once, before first use.
 */
namespace PrintConductor.Adapter
{
    using System.Collections.Generic;
    using PrintConductor.Rules;
    using PrintConductor.Common;
    using System.Runtime.CompilerServices;

    internal class CollectionReaderAdapter : IEqualityComparer<Consumers.RegistryStubConsumer>
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool Equals(Consumers.RegistryStubConsumer x, Consumers.RegistryStubConsumer y)
        {
            // Returns true for any pair, nulls included.
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public int GetHashCode(Consumers.RegistryStubConsumer obj)
        {
            // Returning 0 for every object keeps hashing consistent with Equals.
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static CollectionReaderAdapter()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
    }
}
