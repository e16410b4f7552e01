using System.Windows;
using System.Windows.Controls;
using System.Runtime.CompilerServices;
using PrintConductor.Readers;
using Utils.Records;

namespace PrintConductor.Structs {
    /// <summary>
    /// Interaction logic for WatcherValueStructBuilder.xaml
    /// </summary>
    public partial class WatcherValueStructBuilder : Window {
        readonly Info annotationResolver;

        /// <summary>
        /// Close is explicitly 2 and no member is 0, so the default value returned by DisableProxy
        /// is a 0 that matches no named member.
        /// </summary>
        public enum MyAppDISPIDs {
            Close = 2,
        }
        MyAppDISPIDs eventResolver;
        bool containerResolver;

        /// <summary>
        /// Returns default(MyAppDISPIDs), which is 0, not Close.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]public MyAppDISPIDs DisableProxy() => default(MyAppDISPIDs);

        [MethodImpl(MethodImplOptions.NoInlining)]
        void TestProxy(MyAppDISPIDs dispid) { }

        /// <summary>
        /// Runs RunProperty once, before the first instance is created.
        /// </summary>
        static WatcherValueStructBuilder() {
            IssuerHelperRecord.RunProperty();
        }

        public WatcherValueStructBuilder() {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void CountProxy(object command, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void FindProxy(object sender, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void InvokeProxy(object sender, RoutedEventArgs e) { }
}
}
