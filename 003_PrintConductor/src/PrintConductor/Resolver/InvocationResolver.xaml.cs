/*
 * Code-behind for a WPF window that implements PolicyResolver under the local alias
 * ResolverResolver, which names the same interface type. The constructor loads the markup, and
 * ShowAsWizardPage supplies the interface member. Two handlers match RoutedEventHandler. A static
 * constructor calls IssuerHelperRecord.RunProperty once before the first instance is created.
 */
using System.Windows;
using ResolverResolver = PrintConductor.Exporters.PolicyResolver;

namespace PrintConductor.Resolver
{
    /// <summary>
    /// Interaktionslogik für InvocationResolver.xaml
    /// </summary>
    public partial class InvocationResolver : Window, ResolverResolver 
    {
        /// <summary>
        /// This is typed through the alias, so it accepts any PolicyResolver, including this window
        /// itself.
        /// </summary>
        private ResolverResolver paramResolver;

        /// <summary>
        /// Implements the interface member; callers receive null and must check for it.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ResolverResolver ShowAsWizardPage()
        {
            return null;
        }

        /// <summary>
        /// InitializeComponent builds the window from its markup; named elements exist only after
        /// it returns.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public InvocationResolver(Window first)
        {
            this.InitializeComponent();
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void CalcSerializer(object asset, System.Windows.RoutedEventArgs visitor)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void LoginSerializer(object item, System.Windows.RoutedEventArgs second)
        {
        }

        /// <summary>
        /// This runs at most once, before the first InvocationResolver is constructed.
        /// </summary>
        static InvocationResolver()
        {
            global::Utils.Records.IssuerHelperRecord.RunProperty();
        }
    }
}
