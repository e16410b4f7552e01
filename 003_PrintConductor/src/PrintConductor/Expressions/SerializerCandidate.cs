/*
 * A WPF window built from a Comparator.StateCollectionMock that keeps a Comparator and a flag. It
 * has two routed-event handlers, a validity check and a text builder. IsValid reports true and
 * GetText returns null, whatever state they are given.
 */
using System.Windows;
using System.Windows.Controls;

using PrintConductor.Common;
using PrintConductor.Licensing;
using PrintConductor.Stubs;

namespace PrintConductor.Expressions
{
    public partial class SerializerCandidate : Window
    {
        private Comparator _comparator;
        private bool _flag;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public SerializerCandidate(Comparator.StateCollectionMock state)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void VisitError(object sender, RoutedEventArgs e)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void SelectError(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Returns true on every call; no field or argument affects the result.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool IsValid()
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string GetText(Comparator.StateCollectionMock state)
        {
            return null;
        }

        /// <summary>
        /// The runtime runs this type initializer once, before SerializerCandidate is first used,
        /// so StubCandidateLicense.ViewStrategy is called first.
        /// </summary>
        static SerializerCandidate()
        {
            StubCandidateLicense.ViewStrategy();
        }
    }
}
