using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Readers;
using Utils.Containers;
using Utils.Definitions;


namespace Utils.Records {
    /// <summary>
    /// Interaction logic for StructHelperRecord.xaml
    /// </summary>
    public partial class StructHelperRecord : Window {
        readonly Info _ParserResolver;
        string algoResolver;
        string serverResolver;

        /// <summary>
        /// Skip is 0 and Close is 1, so Skip is also the default value of a field of this type.
        /// </summary>
        public enum SwimlaneAlignment {
            Skip,
            Close
        }
        SwimlaneAlignment m_FilterResolver;
        bool setterResolver;

        /// <summary>
        /// Reads always return null and assignments are dropped, so a password set here is never
        /// read back.
        /// </summary>
        public string Password { get { return null; } set {; } }


        
        string IncludeProxy() => default(string);

        public void ValidateProxy(string asset) { }


        /// <summary>
        /// Returns the default value, Skip.
        /// </summary>
        public SwimlaneAlignment FlushProxy() => default(SwimlaneAlignment);

        void AssetProxy(SwimlaneAlignment info) { }

        /// <summary>
        /// Runs RunProperty once, before the first password prompt is built.
        /// </summary>
        static StructHelperRecord() {
            IssuerHelperRecord.RunProperty();
        }

        public StructHelperRecord() {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void SetProxy(object sender, RoutedEventArgs e) { }


        /// <summary>
        /// Returns null, the default of bool?, rather than true or false.
        /// </summary>
        public bool? DestroyProxy() => default(bool?);

        [MethodImpl(MethodImplOptions.NoInlining)]
        void ReflectProxy(object sender, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void ExcludeProxy(object sender, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void CancelProxy(object sender, RoutedEventArgs e) { }

        /// <summary>
        /// The TextChangedEventArgs signature fits a TextBox's TextChanged event, not a button
        /// Click.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        void MapProxy(object sender, TextChangedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void ForgotProxy(object sender, RoutedEventArgs e) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void ResetProxy() { }
    }
}
