/*
 * A find dialog that keeps a history of search texts in Template_cbx, plus two search options.
 * Clicking Find Next or pressing Enter in the combo runs GetReader, which adds a new non-empty
 * text to the top of the history and counts each search. The option properties are copied into the
 * checkboxes on Loaded and back from them on each click. The static _Prototype flag is true from
 * Loaded until the window closes and is shared by every instance.
 */
using System;
using System.Windows;
using System.Windows.Input;

namespace PrintConductor.Consumers
{
    public partial class RuleStubConsumer
    {
        private Rules.Reponse singleton;
        internal static bool _Prototype;
        private int m_Config;

        public bool CaseSensitive { get; set; }
        public bool UseWildcards { get; set; }

        public RuleStubConsumer()
        {
            InitializeComponent();
            Loaded += CalculateReader;
            Closed += LogoutReader;
            FindNext_btn.Click += EnableReader;
            Close_btn.Click += OrderReader;
            Template_cbx.KeyDown += ListReader;
            CaseSensitive_cbx.Click += CloneReader;
            UseWildcards_cbx.Click += CloneReader;
        }

        /// <summary>
        /// Empty text is ignored. A repeated text is not added again but is still counted:
        /// searching "abc" twice leaves one entry and m_Config at 2.
        /// </summary>
        public void GetReader()
        {
            var text = Template_cbx.Text;
            if (string.IsNullOrEmpty(text)) return;

            if (Template_cbx.Items.Contains(text) == false)
                Template_cbx.Items.Insert(0, text);

            m_Config++;
        }

        private void LogoutReader(object spec, EventArgs ivk)
        {
            _Prototype = false;
        }

        private void CalculateReader(object asset, RoutedEventArgs pol)
        {
            _Prototype = true;
            CaseSensitive_cbx.IsChecked = CaseSensitive;
            UseWildcards_cbx.IsChecked = UseWildcards;
            Template_cbx.Focus();
        }

        private void EnableReader(object reference, RoutedEventArgs ivk)
        {
            GetReader();
        }

        private void ListReader(object spec, KeyEventArgs ivk)
        {
            if (ivk.Key != Key.Enter) return;

            GetReader();
            // Marking Enter as handled stops it from reaching later handlers.
            ivk.Handled = true;
        }

        private void OrderReader(object instance, RoutedEventArgs attr)
        {
            Close();
        }

        private void CloneReader(object value, RoutedEventArgs ivk)
        {
            CaseSensitive = CaseSensitive_cbx.IsChecked == true;
            UseWildcards = UseWildcards_cbx.IsChecked == true;
        }
    }
}
