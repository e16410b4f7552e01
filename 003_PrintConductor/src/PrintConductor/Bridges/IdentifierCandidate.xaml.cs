/*
 * A WPF window that holds a caption, a message and an accepted flag and has two routed-event
 * handlers. WritePredicate takes a caption and a message and returns a nullable bool, which is
 * null on every call.
 */
using System.Windows;
using PrintConductor.Licensing;


namespace PrintConductor.Bridges
{
    public partial class IdentifierCandidate : Window
    {
        private string _caption;
        private string _message;
        private bool _accepted;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public IdentifierCandidate()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void SortPredicate(object sender, RoutedEventArgs e)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool? WritePredicate(string caption, string message)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void InvokePredicate(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// The runtime runs this once, before the first window is created or any static member is
        /// used, so StubCandidateLicense.ViewStrategy is called ahead of the window's own code.
        /// </summary>
        static IdentifierCandidate()
        {
            StubCandidateLicense.ViewStrategy();
        }
    }
}
