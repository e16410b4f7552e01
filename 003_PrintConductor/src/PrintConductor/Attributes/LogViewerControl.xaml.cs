/*
 * Code-behind for a XAML-defined component. The constructor loads the markup and keeps the running
 * application object as an AdapterTokenizerManager. OrderAttribute converts a string through
 * TranslateAttribute into a nullable bool, which it stores in DialogResult and returns.
 */
using System;
using System.Windows;
using System.Windows.Input;
using FlyControls.Commands;
using Utils.Controls;
using Utils.Resources;
using Utils.Styles;
using Utils.Win32;

namespace PrintConductor.Attributes
{
    public partial class IndexerThread
    {
        private PrintConductor.Managers.AdapterTokenizerManager bridgeThread;
        private static bool m_CreatorThread;
        private bool _MerchantThread;

        public IndexerThread (string asset,
                                    bool   setcust)
        {
            // This must run before anything touches named elements, since it builds them from the
            // markup.
            InitializeComponent();
            // This is a direct cast, so it throws InvalidCastException if the current application
            // is of another type.
            bridgeThread = (PrintConductor.Managers.AdapterTokenizerManager) Application.Current;
        }

        /// <summary>
        /// A null argument throws InvalidOperationException before any conversion; otherwise the
        /// converted value is assigned to DialogResult, and that same value is returned.
        /// </summary>
        public bool? OrderAttribute (string init)
                                             => DialogResult = (init ?? throw new InvalidOperationException())
                                              .TranslateAttribute<bool, FileTranslator>();

        public void ComputeAttribute (string res)
        {
        }

        private void RestartAttribute()
        {
        }

        private void FindAttribute (object                   def,
                                     RoutedEventArgs selection)
        {
        }

        private void SearchAttribute (object                   config,
                                       RoutedEventArgs       visitor)
        {
        }

        private void CreateAttribute (object                   v,
                                       RoutedEventArgs                 cust)
        {
        }

        private void InstantiateAttribute (object                    setup,
                                        KeyEventArgs result)
        {
        }

        private void TestAttribute (object                   ident,
                                     EventArgs                    selection)
        {
        }

        private void RateAttribute()
        {
        }

        static IndexerThread()
        {
            // Runs once, before the first instance is created or any static member is used.
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }
    }
}
