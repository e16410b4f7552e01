/*
 * Code-behind for a XAML-defined component holding a readonly ParamTagTemplate reference, a
 * readonly SingletonTag list and two public counters. RevertResolver reports the DialogResult
 * value and turns an unset result into false.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Utils.Messages;

namespace Utils.Templates
{
    public partial class ConfigTagTemplate
    {
        private readonly ParamTagTemplate m_PublisherThread;
        /// <summary>
        /// The list reference is fixed after construction, but its contents are not.
        /// </summary>
        private readonly List<SingletonTag> _ComposerThread;
        public int _DispatcherThread;
        public int _StateThread;
        private bool m_ReaderThread;

        public ConfigTagTemplate()
        {
            // Builds the elements declared in the markup, so it must come before any use of them.
            InitializeComponent();
        }

        private void SortResolver (object init,
                                   RoutedEventArgs reg)
        {
        }

        private void RegisterResolver()
        {
        }

        /// <summary>
        /// Always gives a definite answer: a null DialogResult is first set to false. Callers get
        /// false when no result was chosen, and otherwise the stored true or false.
        /// </summary>
        public bool? RevertResolver()
        {
            if (DialogResult == null)
            {
                DialogResult = false;
            }

            return DialogResult;
        }

        private void CollectAttribute (object                   setup,
                                       RoutedEventArgs            ord)
        {
        }

        private void CheckAttribute (object                   ident,
                                            RoutedEventArgs token)
        {
        }

        private void ViewAttribute (object value,
                                     RoutedEventArgs connection)
        {
        }

        private void ConnectAttribute (object                   task,
                                    RoutedEventArgs                  pol)
        {
        }

        private Task<RC> EnableAttribute (string      v
                                           , string      counter
                                           , string filter)
        {
            return null;
        }

        private void GetAttribute (object                        reference,
                               MouseButtonEventArgs              pred)
        {
        }

        private void CountAttribute()
        {
        }

        private void QueryAttribute (SingletonTag res)
        {
        }

        static ConfigTagTemplate()
        {
            // Runs once before the type is first used, ahead of any instance constructor.
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }
    }
}
