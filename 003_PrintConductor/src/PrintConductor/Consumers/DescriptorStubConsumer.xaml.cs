/*
 * Prompts for a password and returns it through Password when the try-again button closes the
 * dialog with true. That button is disabled on load and enabled only while the password box holds
 * text. PopReader and InitReader close with false and record Skip or Close, which
 * SkipPasswordProtectedFiles_cbx mirrors through PrepareReader.
 */
using System.Windows;
using System.Windows.Controls;
using static PrintConductor.Common.Log;

namespace PrintConductor.Consumers
{
    public partial class DescriptorStubConsumer
    {
        private Rules.Reponse _Resolver;
        private string thread;
        private LoggingEventType tokenizer;
        private string m_Rules;

        public enum LoggingEventType
        {
            Skip,
            Close,
        }
        private string InsertReader() => thread;
        public void SelectReader(string ident)
        {
            // The same value again is ignored, so nothing is logged or redrawn.
            if (thread == ident) return;
            Logger.Debug($"Setting file value: {ident}");
            thread = ident;
            Text_txt.Text = ident;
        }
        public LoggingEventType RunReader() => tokenizer;
        private void PrepareReader(LoggingEventType asset)
        {
            Logger.Debug($"Setting file value: {asset}");
            tokenizer = asset;

            // Skip ticks the checkbox; Close or any other value unticks it.
            switch (asset)
            {
                case LoggingEventType.Skip:
                    SkipPasswordProtectedFiles_cbx.IsChecked = true;
                    break;

                default:
                    SkipPasswordProtectedFiles_cbx.IsChecked = false;
                    break;
            }
        }

        public string Password
        {
            get => m_Rules;
            set => m_Rules = value;
        }

        public DescriptorStubConsumer()
        {
            InitializeComponent();
            Loaded += AssetReader;
            TryAgain_btn.Click += FlushReader;
            SrcPwd_edt.TextChanged += TestReader;
        }

        private void AssetReader(object info, RoutedEventArgs pol)
        {
            TryAgain_btn.IsEnabled = false;
            SrcPwd_edt.Focus();
        }
        /// <summary>
        /// Blocks until the dialog closes and returns its DialogResult: true after try again, false
        /// from the skip or close handlers.
        /// </summary>
        public bool? ComputeReader()
        {
            return ShowDialog();
        }
        private void FlushReader(object value, RoutedEventArgs counter)
        {
            Password = SrcPwd_edt.Text;
            DialogResult = true;
        }
        private void PopReader(object init, RoutedEventArgs cfg)
        {
            PrepareReader(LoggingEventType.Skip);
            DialogResult = false;
        }
        private void InitReader(object i, RoutedEventArgs attr)
        {
            PrepareReader(LoggingEventType.Close);
            DialogResult = false;
        }
        private void TestReader(object spec, TextChangedEventArgs cust)
        {
            // An empty box disables try again, so Password can't be set to an empty string through
            // that button.
            TryAgain_btn.IsEnabled = string.IsNullOrEmpty(SrcPwd_edt.Text) == false;
        }
    }
}
