using System;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PrintConductor.Readers;
using Utils.Records;
using Utils.Definitions;


namespace Utils.Items {
    /// <summary>
    /// Interaction logic for SchemaProxyItem.xaml
    /// </summary>
    public partial class SchemaProxyItem : Window {
        Info merchantResolver;
        /// <summary>
        /// Static, so one value is shared by all instances of this dialog.
        /// </summary>
        internal static bool interceptorResolver;
        int m_MockResolver;
        bool _StubResolver;

        /// <summary>
        /// Always true; the setter does not store the value.
        /// </summary>
        public bool CaseSensitive{[MethodImpl(MethodImplOptions.NoInlining)]get	{return true;}[MethodImpl(MethodImplOptions.NoInlining)]set	{;}}
        /// <summary>
        /// Always true; the setter does not store the value.
        /// </summary>
        public bool UseWildcards{[MethodImpl(MethodImplOptions.NoInlining)]get	{return true;}[MethodImpl(MethodImplOptions.NoInlining)]set	{;}}

        /// <summary>
        /// Runs RunProperty once, before the first find dialog is created.
        /// </summary>
        static SchemaProxyItem() {
            IssuerHelperRecord.RunProperty();
        }

        public SchemaProxyItem() {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void UpdateProxy() { }

        /// <summary>
        /// Takes plain EventArgs, so it can attach to non-routed events such as Closed.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        void DeleteProxy(object sender, EventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void NewProxy(object sender, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void CalcProxy(object sender, RoutedEventArgs e) { }

        /// <summary>
        /// KeyEventArgs signature, meant for a KeyDown or KeyUp handler.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        void LoginProxy(object sender, KeyEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void AwakeProxy(object sender, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void PatchProxy(object sender, RoutedEventArgs e) { }

    }
}
