/*
 * Defines a WPF window that implements INotifyPropertyChanged and carries three static text
 * tables: two six-entry arrays of T._ results and a 21-entry array of four-string records. Static
 * field initializers run in textual order before the static constructor body. The twelve T._
 * lookups therefore come first, and building the records then triggers the nested type's own
 * static constructor. Only after that do PrepareWatcher, DeleteWatcher, PopWatcher and
 * DatabaseReaderAdapter.IncludeSystem run. The instance side is a markup-loading constructor, void
 * members with empty bodies, and two value members that yield null.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using PrintConductor.Adapter;
using PrintConductor.Common;
using PrintConductor.Rules;
using T = Utils.Localization.T;

namespace PrintConductor.Roles
{
    public partial class InfoAdvisorRole : Window, INotifyPropertyChanged
    {
        readonly SetterPredicateRule m_ConfigStub;

        /// <summary>
        /// Required by INotifyPropertyChanged; a subscriber is called only when something invokes
        /// this delegate.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The body is empty, so a call with or without a property name raises no PropertyChanged
        /// notification, and a binding waiting on one keeps its old value.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        protected virtual void OnPropertyChanged(string item = null)
        {
        }

        private int m_ProccesorStub;
        private int identifierStub;
        private int m_FieldStub;
        /// <summary>
        /// A single star share. In a WPF Grid, a 1* row or column next to a 2* one gets a third of
        /// the space left after fixed and Auto sizes, for example 300 of 900 pixels.
        /// </summary>
        private GridLength m_ObserverStub = new GridLength(1, GridUnitType.Star);

        /// <summary>
        /// Left at default(GridLength): value 0 with GridUnitType.Auto, because Auto is that enum's
        /// zero member. A row or column given this value sizes to its content.
        /// </summary>
        private GridLength merchantStub;

        /// <summary>
        /// Six T._ results for the checkboxes named by the region. Each call passes a key and an
        /// empty second string. Entries one and five take their key from constants on
        /// watcherContext and asdStatusCode, and the other four use literal identifiers. Being
        /// static, the array is filled once during type initialization, before the static
        /// constructor body, and its strings are not recomputed afterwards.
        /// </summary>
        private static string[] _MappingStub =
        [
            #region Additional Page CheckBoxes
            T._(watcherContext.infoTokenShow, ""),
            T._("b05bf283-f046-44f8-904d-43f59bde5ff8", ""),
            T._("e8ea3571-edd7-468a-9c8f-3c2a6e523b25", ""),
            T._("acbdc643-18cb-4b0f-9c64-d28a527d3d57", ""),
            T._(asdStatusCode.asdPossibilityAdvice, ""),
            T._("d80dbdd5-dc98-4457-93a7-3cc13e359272", ""),
            #endregion
        ];

        /// <summary>
        /// Has the same shape as the array above, for the sub-queue checkboxes: six T._ results,
        /// all keyed by literal identifiers and each with an empty second argument. Its initializer
        /// runs right after the one above, since static initializers follow source order.
        /// </summary>
        private static string[] exporterStub =
        [
            #region Sub-queues checkboxes
            T._("a2e6e7b1-f27b-45a1-9dd0-fd964ccc2583", ""),
            T._("dc2ff7a5-0ece-494f-ab1f-f239cbe8bdbb", ""),
            T._("674C91D6-9B1B-47E8-8A58-D132A616E80B", ""),
            T._("d1345db9-8a80-43a6-bf54-23c472b40983", ""),
            T._("1932db2e-d205-4753-893d-fda2bd858487", ""),
            T._("6eac3cf5-220b-40c0-a058-1dbeb77597b3", ""),
            #endregion
        ];

        private bool m_AttrStub = false;

        /// <summary>
        /// An expression-bodied getter, so every read, including one by a binding, returns null.
        /// </summary>
        public string FaceSource => null;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public InfoAdvisorRole()
        {
            // Loads the window's XAML markup. Instance field initializers, such as the star
            // GridLength above, have already run by the time this body starts.
            InitializeComponent();
        }

        /// <summary>
        /// This handler and the next four share the routed-event signature and have empty bodies.
        /// When markup attaches them the event still reaches them, but no state changes and the
        /// event args' Handled flag stays as it was.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SortValue(object spec, RoutedEventArgs b)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CheckValue(object last, RoutedEventArgs pol)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ManageValue(object res, RoutedEventArgs token)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SetupValue(object sender, RoutedEventArgs counter)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void AddValue(object v, RoutedEventArgs second)
        {
        }

        /// <summary>
        /// Accepts any int, negative or zero included, and does nothing with it.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RemoveValue(int firstLow)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SearchValue()
        {
        }

        /// <summary>
        /// Runs once, before first use of the class and after all three static arrays are built. By
        /// then ReponsePredicateWatcher's static constructor has already called PrepareWatcher and
        /// DeleteWatcher while the records were being created. This body therefore makes the second
        /// pair of those calls, then PopWatcher, then DatabaseReaderAdapter.IncludeSystem, in that
        /// order.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static InfoAdvisorRole()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
            RepositoryConfiguration.PopWatcher();
            DatabaseReaderAdapter.IncludeSystem();
        }

        /// <summary>
        /// Returns null on every call, so a caller that measures or formats the result must handle
        /// null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string QueryValue()
        {
            return null;
        }

        /// <summary>
        /// A plain record of four public strings. It declares no instance constructor, so the
        /// object initializers below use the implicit parameterless one and then assign each field
        /// by name.
        /// </summary>
        private class ReponsePredicateWatcher
        {
            #region Strings
            public string policyReader;

            public string _FilterReader;
            public string infoReader;
            public string m_ErrorReader;
            #endregion // Strings

            /// <summary>
            /// Runs once, the first time a ReponsePredicateWatcher is created, which happens while
            /// the outer class's static record array is being initialized.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            static ReponsePredicateWatcher()
            {
                RepositoryConfiguration.PrepareWatcher();
                RepositoryConfiguration.DeleteWatcher();
            }
        }

        /// <summary>
        /// Twenty-one records, built in source order during the outer type's initialization. The
        /// region names use two prefixes: two of them carry no number, and the rest are numbered 2
        /// through 20, giving 2 + 19 = 21. Index 0 is the first NewJob record and index 20 is the
        /// last PrintConductor record.
        /// </summary>
        private static ReponsePredicateWatcher[] m_PublisherStub =
        {
            #region NewJob_BKGD
            new ReponsePredicateWatcher()
            {
                // policyReader and _FilterReader are empty in all 21 records, and infoReader is
                // non-empty in all 21. m_ErrorReader holds text in only three records: the second,
                // the eleventh and the eighteenth. The first two infoReader texts contain a
                // {PrintConductor.Version} token; in a non-interpolated literal the braces are
                // ordinary characters, so the token is stored as written.
                policyReader = "",
                _FilterReader = "",
                infoReader = "PrintConductor Version: {PrintConductor.Version}",
                m_ErrorReader = ""
            },
            #endregion // NewJob_BKGD

            #region PrintConductor_BKGD
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "PrintConductor Version {PrintConductor.Version}",
                m_ErrorReader = "Copyright © 2025, Example Vendor Inc."
            },
            #endregion // PrintConductor_BKGD

            #region PrintConductor_BKGD2
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "Example Tools (https://tools.example/) is free PrintConductor add-on",
                m_ErrorReader = ""
            },
            #endregion // PrintConductor_BKGD2

            #region PrintConductor_BKGD3
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "Any comments/bugs/wishes: https://support.example/issues",
                m_ErrorReader = ""
            },
            #endregion // PrintConductor_BKGD3

            #region NewJob_BKGD4
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "Please contact your sales representative for complete spot color management",
                m_ErrorReader = ""
            },
            #endregion // NewJob_BKGD4

            #region PrintConductor_BKGD5
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "We're here where and when you need us, 7x24x365",
                m_ErrorReader = ""
            },
            #endregion // PrintConductor_BKGD5

            #region NewJob_BKGD6
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "Work from home anywhere: Cloud Server",
                m_ErrorReader = ""
            },
            #endregion // NewJob_BKGD6

            #region NewJob_BKGD7
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "Support and sales: web support on hosted site",
                m_ErrorReader = ""
            },
            #endregion // NewJob_BKGD7

            #region NewJob_BKGD8
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "Optional Printer Management Reports",
                m_ErrorReader = ""
            },
            #endregion // NewJob_BKGD8

            #region PrintConductor_BKGD9
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "Direct imaging and flat bed modules available",
                m_ErrorReader = ""
            },
            #endregion // PrintConductor_BKGD9

            #region PrintConductor_BKGD10
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "Advanced Print Functions",
                m_ErrorReader = "Secondary Color Defined Optimizing Content (SCOOP) Gray ∆E mapping (including CMY-only process), Grayscale (Anti-)Offsetting / Smearing Optimization, Intelligent EMAPS Outline"
            },
            #endregion // PrintConductor_BKGD10

            #region NewJob_BKGD11
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "MarkForge POD (PrintMGR replacement) options | Flexiproofing coming",
                m_ErrorReader = ""
            },
            #endregion // NewJob_BKGD11

            #region PrintConductor_BKGD12
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "FUTURESTREAM printer most downloaded free 3rd-party app",
                m_ErrorReader = ""
            },
            #endregion // PrintConductor_BKGD12

            #region NewJob_BKGD13
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "Strong Xmpie, PrintMGR integration | Pageflex integration is easy",
                m_ErrorReader = ""
            },
            #endregion // NewJob_BKGD13

            #region NewJob_BKGD14
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "Powerful, flexible, easy to use print profiler designed for mid-large scale CMYK, G7, CMYK+X multicolor (incl. luminous ink!) press printing / flexo, screen or industrial digital printers (not for desktops or wide format).",
                m_ErrorReader = ""
            },
            #endregion // NewJob_BKGD14

            #region PrintConductor_BKGD15
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "The stability of the technology you work with should give you peace of mind and lasting vision",
                m_ErrorReader = ""
            },
            #endregion // PrintConductor_BKGD15

            #region NewJob_BKGD16
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "Flexographic (flexo) printing for narrow web label, packaging or shrink-wrap film / cylinder-sleeve / building materials / food/beverage / medical packaging PET / cartons / gift wrap / novelty item and relief screen printing, including shared out-of-CMYK-gamut spot inks in foil printing and seriography | Brand and property owners / silk screen transfer printers",
                m_ErrorReader = ""
            },
            #endregion // NewJob_BKGD16

            #region PrintConductor_BKGD17
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "A trusted print certification that calls upon the latest global printing industry standards, print certification ensures that UV printing and other specialty printing projects will always look their very best.",
                m_ErrorReader = "Since 2001 ‐ PrintConductor users have delivered over 2.1 Billion Cartons."
            },
            #endregion // PrintConductor_BKGD17

            #region PrintConductor_BKGD18
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "The ICC-compliant PrintConductor device linking engine helps save time, money and green resources (ink, paper) – while improving color performance.  PrintConductor is highly-advanced spot color and effects management technology– an extremely well rounded, solid, cost-efficient “CMS for Smart Graphic Arts Professionals” solution.",
                m_ErrorReader = ""
            },
            #endregion // PrintConductor_BKGD18

            #region PrintConductor_BKGD19
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "PrintConductor and𝘁h𝗲 s𝗼ftware",
                m_ErrorReader = ""
            },
            #endregion // PrintConductor_BKGD19

            #region PrintConductor_BKGD20
            new ReponsePredicateWatcher()
            {
                policyReader = "",
                _FilterReader = "",
                infoReader = "ed with",
                m_ErrorReader = ""
            },
            #endregion // PrintConductor_BKGD20
        };
    }
}
