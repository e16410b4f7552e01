/*
 * Code-behind for a WPF window that also implements PolicyResolver, so it can serve as one step of
 * a wizard through ShowAsWizardPage. A static constructor calls IssuerHelperRecord.RunProperty
 * once for the type before the first window is built. The instance constructor then loads the
 * markup through InitializeComponent. The private methods that take (object, RoutedEventArgs)
 * match the RoutedEventHandler delegate, so they can be attached to routed events such as Click;
 * the others take no event arguments.
 */
using System.Windows;
using PrintConductor.Readers;

namespace PrintConductor.Authentication
{
    /// <summary>
    /// Interaktionslogik für ExporterCandidateAuth.xaml
    /// </summary>
    public partial class ExporterCandidateAuth : Window, PrintConductor.Exporters.PolicyResolver 
    {
        /// <summary>
        /// Being readonly, this can be assigned only in an initializer or a constructor of this
        /// class; the constructor below leaves it unassigned, so it keeps its default of null.
        /// </summary>
        private readonly Info interpreterResolver;
        /// <summary>
        /// Holds another PolicyResolver; unlike the field above it is not readonly, so it can be
        /// reassigned at any time after construction.
        /// </summary>
        private PrintConductor.Exporters.PolicyResolver HelperResolver;

        /// <summary>
        /// Implements the PolicyResolver member. NoInlining, set on each instance method in this
        /// class, keeps the JIT from inlining the body into its callers, so every call stays a
        /// separate frame in stack traces.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public PrintConductor.Exporters.PolicyResolver ShowAsWizardPage()
        {
            // Callers receive null from this method and must check for it before calling any
            // member on the result.
            return null;
        }

        /// <summary>
        /// InitializeComponent loads the compiled XAML and creates the named elements, so none of
        /// the window's markup exists until this call has run.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ExporterCandidateAuth(Window owner)
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// The sender is the element that raised the routed event, and the arguments carry the
        /// event's route data.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void MoveSerializer(object asset, System.Windows.RoutedEventArgs map)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void GetSerializer()
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void CreateSerializer(object task, System.Windows.RoutedEventArgs cont)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void SetSerializer(object asset, System.Windows.RoutedEventArgs ivk)
        {

        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void DestroySerializer(object setup, System.Windows.RoutedEventArgs cust)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ReflectSerializer()
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ExcludeSerializer(string asset)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void CancelSerializer(PrintConductor.Resolver.SystemValueResolver.ComboBoxState setup)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void MapSerializer(object asset, System.Windows.RoutedEventArgs result)
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ForgotSerializer()
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ResetSerializer()
        {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void IncludeSerializer()
        {
        }

        /// <summary>
        /// A static constructor runs at most once per application domain, before the first instance
        /// is created or any static member is used, so RunProperty has completed before any
        /// ExporterCandidateAuth constructor runs.
        /// </summary>
        static ExporterCandidateAuth()
        {
            global::Utils.Records.IssuerHelperRecord.RunProperty();
        }
    }
}
