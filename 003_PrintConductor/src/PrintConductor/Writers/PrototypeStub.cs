/*
 * Overrides CallbackAdvisor.RevertWatcher to return true for any string, null included, without
 * reading it; the static constructor calls PrepareWatcher and then DeleteWatcher once, before
 * first use.
 */
using System.Runtime.CompilerServices;
using PrintConductor.Common;

namespace PrintConductor.Writers
{
    internal class PrototypeStub : CallbackAdvisor
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override bool RevertWatcher(string value)
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static PrototypeStub()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
    }
}
