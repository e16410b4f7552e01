/*
 * Code-behind for a WPF window whose nested CreatorHelper items are kept in an
 * ObservableCollection, so any control bound to that collection refreshes when items are added or
 * removed. A CreatorHelper is built either from a plain string or from an AppItemInfo, and its
 * private flag records which constructor was used. The window also owns a MapSerializerBridge and
 * a boolean flag, and several routed-event handlers, one of them async, plus one RequestNavigate
 * handler. The static constructor calls RunProperty once before first use.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Resources;
using System.Windows.Media;
using Utils;
using System.Windows.Navigation;
using Utils.AppsInfo;
using System.Xaml.Permissions;
using System.Runtime.CompilerServices;
using Utils.Bridges;

namespace PrintConductor.Structs
{
    /// <summary>
    /// Interaction logic for ResolverResolver.xaml
    /// </summary>
    public partial class ResolverResolver : Window
    {
        /// <summary>
        /// Item type stored in the window's m_VisitorResolver collection.
        /// </summary>
        public class CreatorHelper
        {
            private bool m_WriterHelper;
            private string connectionHelper;
            private string templateHelper;
            private string m_RegistryHelper;

            static CreatorHelper()
            {
                Utils.Records.IssuerHelperRecord.RunProperty();
            }

            /// <summary>
            /// Marks the item with m_WriterHelper set to true and leaves the three string fields
            /// null.
            /// </summary>
            public CreatorHelper(string info)
            {
                m_WriterHelper = true;
            }

            /// <summary>
            /// Copies the short version string, dashboard URL and name from the AppItemInfo and
            /// sets the flag to false, so the flag shows which constructor built the item.
            /// </summary>
            public CreatorHelper(AppItemInfo def)
            {
                m_WriterHelper = false;
                connectionHelper = def.VersionShortString;
                templateHelper = def.DashboardUrl;
                m_RegistryHelper = def.Name;
            }

            public string Name { get { return null; } }
            public string Exts { get { return null; } }
            public SolidColorBrush ForeColor { get { return null; } }
            public ImageSource FileIconImagePath { get { return null; } }
        }

        static ResolverResolver()
        {
            Utils.Records.IssuerHelperRecord.RunProperty();
        }

        /// <summary>
        /// Async void matches the routed-event handler signature; callers cannot await it, and an
        /// exception it throws goes to the dispatcher rather than to the caller.
        /// </summary>
        private async void RunSerializer(object key, RoutedEventArgs map)
        {
        }

		private void PushSerializer(object sender, RoutedEventArgs selection)
        {
        }

		/// <summary>
		/// Takes RequestNavigateEventArgs, the argument type of the RequestNavigate event.
		/// </summary>
		private void SelectSerializer(object value, RequestNavigateEventArgs cfg)
        {
        }

		private void DefineSerializer(object sender, RoutedEventArgs col)
        {
        }

		private void CheckSerializer(object key, RoutedEventArgs selection)
        {
        }

        private void QuerySerializer(object last, RoutedEventArgs attr)
        {                        
        }

        private void StartSerializer(object key, RoutedEventArgs cust)
        {
        }

		private void ReadSerializer(object sender, RoutedEventArgs second)
        {
        }

        /// <summary>
        /// Readonly, so the collection reference is fixed once the constructor assigns it; items
        /// can still change.
        /// </summary>
        private readonly ObservableCollection<CreatorHelper> m_VisitorResolver;
        /// <summary>
        /// Field initializers run before the constructor body, so this bridge exists before the
        /// constructor's first statement.
        /// </summary>
        private readonly MapSerializerBridge _RuleResolver = new MapSerializerBridge();

        bool m_ImporterResolver = false;

        public ResolverResolver()
        {
            m_VisitorResolver = new ObservableCollection<CreatorHelper>();
        }
    }
}
