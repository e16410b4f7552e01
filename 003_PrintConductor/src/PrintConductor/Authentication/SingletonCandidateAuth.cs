/*
 * A WPF window implementing INotifyPropertyChanged whose static constructor fills two six-entry
 * string tables and a twenty-one-entry table of PublisherPolicyExporter records from integer keys.
 * Each key becomes a string through IssuerHelperRecord.VerifyProperty, and the string tables also
 * pass that result through T._ with an empty second argument. The tables are built only when
 * IssuerHelperRecord.SetupProperty(608) returns false, after RunProperty, ListProperty and
 * CreatorProxy.CompareEvent have run in that order. The instance constructor, event accessors,
 * FaceSource and the handlers have empty bodies or return null.
 */
using System.ComponentModel;
using System.Windows;
using Utils.Bridges;
using Utils.Localization;
using Utils.Records;

namespace PrintConductor.Authentication
{
    public partial class SingletonCandidateAuth : Window, INotifyPropertyChanged
    {
        private readonly MapSerializerBridge m_MapperVisitor;
        private PropertyChangedEventHandler _synchronizerVisitor;
        private int m_MessageVisitor;
        private int _ListenerVisitor;
        private int m_AccountVisitor;
        private GridLength _FieldVisitor;
        private GridLength m_StatusVisitor;
        /// <summary>
        /// Six strings built by the static constructor in key order; null until that constructor's
        /// false branch runs.
        /// </summary>
        private static string[] m_FactoryVisitor;
        private static string[] _ProccesorVisitor;
        /// <summary>
        /// Twenty-one records, each holding four strings looked up from four integer keys taken in
        /// argument order.
        /// </summary>
        private static PublisherPolicyExporter[] advisorVisitor;
        private bool recordVisitor;

        /// <summary>
        /// Runs once before the type is first used, so the tables are built at most once per
        /// application domain.
        /// </summary>
        static SingletonCandidateAuth()
        {
            // RunProperty comes first here, as it does in every static constructor in this
            // document.
            IssuerHelperRecord.RunProperty();
            if (!IssuerHelperRecord.SetupProperty(608))
            {
                // ListProperty and then CreatorProxy.CompareEvent run before any lookup, the same
                // sequence PrinterSerializer's static constructor uses before creating its
                // instance.
                IssuerHelperRecord.ListProperty();
                CreatorProxy.CompareEvent();
                // Lookups follow the listed order, so index 0 holds the string for key 78200 and
                // index 5 the string for key 79636.
                m_FactoryVisitor = new string[]
                {
                    Localize(78200), Localize(78422), Localize(78750),
                    Localize(79100), Localize(79444), Localize(79636)
                };
                _ProccesorVisitor = new string[]
                {
                    Localize(79844), Localize(80064), Localize(80240),
                    Localize(80496), Localize(80660), Localize(80848)
                };
                // NewExporter maps its keys by position: the first row stores the lookup of 80978
                // in m_StrategySerializer, 81028 in getterSerializer, 81084 in customerSerializer
                // and 81090 in comparatorSerializer.
                advisorVisitor = new PublisherPolicyExporter[]
                {
                    NewExporter(80978, 81028, 81084, 81090),
                    NewExporter(81126, 81172, 81230, 81236),
                    NewExporter(81272, 81344, 81460, 81744),
                    NewExporter(81780, 81840, 81912, 82286),
                    NewExporter(82322, 82378, 82456, 82822),
                    NewExporter(82858, 82926, 82974, 83344),
                    NewExporter(83380, 83456, 83580, 83830),
                    NewExporter(83866, 83932, 83986, 84264),
                    NewExporter(84300, 84358, 84424, 84736),
                    NewExporter(84772, 84828, 84902, 85158),
                    NewExporter(85194, 85256, 85332, 85452),
                    NewExporter(85488, 85552, 85624, 85738),
                    NewExporter(85774, 85834, 85918, 86066),
                    NewExporter(86102, 86168, 86260, 86460),
                    NewExporter(86496, 86556, 86592, 87452),
                    NewExporter(87488, 87544, 87590, 87974),
                    NewExporter(88010, 88062, 88162, 88472),
                    NewExporter(88508, 88550, 88670, 88886),
                    NewExporter(88922, 88978, 89024, 89230),
                    NewExporter(89266, 89310, 89344, 89582),
                    NewExporter(89618, 89676, 89776, 89950)
                };
            }
        }

        public SingletonCandidateAuth()
        {
        }

        /// <summary>
        /// The add and remove accessors discard the handler, so a subscriber added here is not
        /// stored or called.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
            }
            remove
            {
            }
        }

        /// <summary>
        /// Returns null to every caller.
        /// </summary>
        public string FaceSource
        {
            get
            {
                return null;
            }
        }

        protected virtual void OnPropertyChanged(string def = null)
        {
        }

        /// <summary>
        /// Looks up the key through VerifyProperty and hands the result to T._ with an empty string
        /// as the second argument; only the static constructor's string tables call it.
        /// </summary>
        private static string Localize(int key)
        {
            return T._(IssuerHelperRecord.VerifyProperty(key), "");
        }

        /// <summary>
        /// Builds one record by running VerifyProperty on each key; unlike Localize, it does not
        /// pass the results through T._.
        /// </summary>
        private static PublisherPolicyExporter NewExporter(int strategy, int getter, int customer, int comparator)
        {
            return new PublisherPolicyExporter
            {
                m_StrategySerializer = IssuerHelperRecord.VerifyProperty(strategy),
                getterSerializer = IssuerHelperRecord.VerifyProperty(getter),
                customerSerializer = IssuerHelperRecord.VerifyProperty(customer),
                comparatorSerializer = IssuerHelperRecord.VerifyProperty(comparator)
            };
        }

        /// <summary>
        /// This method and the next four have the RoutedEventHandler shape and do nothing when
        /// invoked.
        /// </summary>
        private void ValidateSchema(object i, RoutedEventArgs cfg)
        {
        }

        private void InsertSchema(object init, RoutedEventArgs result)
        {
        }

        private void FlushSchema(object last, RoutedEventArgs result)
        {
        }

        private void AssetSchema(object item, RoutedEventArgs caller)
        {
        }

        private void StopSchema(object init, RoutedEventArgs pred)
        {
        }

        private void CollectSchema(int identsize)
        {
        }

        private void RegisterSchema()
        {
        }

        private string UpdateSchema()
        {
            return null;
        }

        /// <summary>
        /// Holder of four public strings that NewExporter fills; its static constructor only calls
        /// RunProperty.
        /// </summary>
        private class PublisherPolicyExporter
        {
            public string m_StrategySerializer;
            public string getterSerializer;
            public string customerSerializer;
            public string comparatorSerializer;

            static PublisherPolicyExporter()
            {
                IssuerHelperRecord.RunProperty();
            }
        }
    }
}
