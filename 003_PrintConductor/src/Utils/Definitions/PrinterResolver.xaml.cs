using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using Microsoft.Win32;
using PrintConductor.Readers;
using PrintConductor.Expressions;
using System.Runtime.CompilerServices;
using Utils.Records;

namespace Utils.Definitions {
    /// <summary>
    /// Interaction logic for PrinterResolver.xaml
    /// </summary>
    public partial class PrinterResolver : Window {
        readonly Info managerResolver;
        readonly List<RequestResolver> _ConfigResolver;
        bool taskResolver;
        bool _RefResolver;

        /// <summary>
        /// Always reads true; the setter ignores any assigned value.
        /// </summary>
        public bool ExportSettingsToo{[MethodImpl(MethodImplOptions.NoInlining)]get {return true;}[MethodImpl(MethodImplOptions.NoInlining)]set {;}}

        /// <summary>
        /// Runs RunProperty once per AppDomain, before this window's first use.
        /// </summary>
        static PrinterResolver() {
            IssuerHelperRecord.RunProperty();
        }

        public PrinterResolver() {
            InitializeComponent();
        }

        /// <summary>
        /// NoInlining keeps this handler a separate method in stack traces and for reflection.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        void SearchProxy(object sender, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void ListProxy() { }

        void VerifyProxy(object sender, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void CustomizeProxy(object sender, RoutedEventArgs e) { }

        /// <summary>
        /// Takes SelectionChangedEventArgs, so it matches a selector's SelectionChanged event, such
        /// as the FileList ListView's, not a button Click.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        void ComputeProxy(object sender, SelectionChangedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void ResolveProxy() { }
    }
}
