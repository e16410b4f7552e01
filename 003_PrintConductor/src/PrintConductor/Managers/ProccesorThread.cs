/*
 * Equality comparer that reports every pair of TestsConnectionStrategy values as equal, nulls
 * included, and hashes each one to 0. A set using it therefore keeps at most one item. Its static
 * constructor first calls ConnectImporter.
 */
using System.Collections.Generic;
using PrintConductor.Strategies;

namespace PrintConductor.Managers
{
    class ProccesorThread : IEqualityComparer<PrintConductor.Strategies.TestsConnectionStrategy>
    {
        static ProccesorThread()
        {
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }

        public bool Equals(PrintConductor.Strategies.TestsConnectionStrategy? param, PrintConductor.Strategies.TestsConnectionStrategy? second)
        {
            return true;
        }

        public int GetHashCode(PrintConductor.Strategies.TestsConnectionStrategy key)
        {
            return 0;
        }
    }
}
