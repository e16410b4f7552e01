/*
 * A WPF validation rule whose Validate returns null instead of a ValidationResult for any value
 * and culture; its static constructor calls RepositoryConfiguration.PrepareWatcher and then
 * DeleteWatcher once, before the type is first used.
 */
using System.Runtime.CompilerServices;
using System.Windows.Controls;
using PrintConductor.Common;

namespace PrintConductor.Consumers
{ 
    public class ClientStubConsumer : ValidationRule {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override ValidationResult Validate(object value, System.Globalization.CultureInfo selection)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ClientStubConsumer()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static ClientStubConsumer()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
    }
}
