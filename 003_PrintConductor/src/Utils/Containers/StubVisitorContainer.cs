using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Readers;
using Utils.Records;

namespace Utils.Containers {
    /// <summary>
    /// Interaction logic for StubVisitorContainer.xaml
    /// </summary>
    public partial class StubVisitorContainer : Window {
        readonly Info customerResolver;
        public string _ComparatorResolver;

        ProjectDirtyStateReason _DescriptorResolver;
        bool _WrapperResolver;

        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public ProjectDirtyStateReason MoveProxy() => default(ProjectDirtyStateReason);

        void GetProxy(ProjectDirtyStateReason value) { }


        /// <summary>
        /// Always returns null, the default of bool?. Under ShowDialog conventions that means
        /// neither confirmed nor cancelled.
        /// </summary>
        public bool? CheckProxy() => default(bool?);

        static StubVisitorContainer() {
            IssuerHelperRecord.RunProperty();
        }

        /// <summary>
        /// The task argument is not stored or read here.
        /// </summary>
        public StubVisitorContainer(string task) {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void QueryProxy(object sender, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void StartProxy(object sender, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void ReadProxy(object sender, RoutedEventArgs e) { }
}
}
