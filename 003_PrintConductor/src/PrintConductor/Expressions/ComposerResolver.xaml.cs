using System.Windows;
using System.Windows.Controls;
using System.Runtime.CompilerServices;
using Utils.Records;

namespace PrintConductor.Expressions
{
    /// <summary>
    /// Interaction logic for ComposerResolver.xaml
    /// </summary>
    public partial class ComposerResolver : Window {
        private Readers.Info _MethodResolver;
        private bool strategyResolver;
        private bool _GetterResolver;
        /// <summary>
        /// Always reads true; the setter ignores any assigned value.
        /// </summary>
        public bool WriteRelativeFilePath { [MethodImpl(MethodImplOptions.NoInlining)]get { return true; } [MethodImpl(MethodImplOptions.NoInlining)]
set {; } }

        /// <summary>
        /// Guarantees RunProperty runs before either handler can be reached.
        /// </summary>
        static ComposerResolver() {
            IssuerHelperRecord.RunProperty();
        }

        public ComposerResolver() {
            InitializeComponent();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void RunProxy(object sender, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void PushProxy(object sender, RoutedEventArgs e) { }
}
}
