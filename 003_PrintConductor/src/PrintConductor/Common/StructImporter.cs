/*
 * Shows a settings editor whose property grid Pg_pg is filled from one PropertyItemList and can be
 * reset from a second. Loading is deferred: LoginTag queues RateTag at ContextIdle priority, and
 * RateTag calls CalcTag to fill the grid from the first list. If that fill throws, Failed is set
 * and the window closes in a later dispatcher pass. The OK path records acceptance, which
 * RegisterTag reports, and StartTag then writes the grid into a new IniFile.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Utils;
using Utils.Localization;

namespace PrintConductor.Common
{
    /// <summary>
    /// Interaction logic for EditIniSetting.xaml
    /// </summary>
    public partial class StructImporter : Window
    {
        /// <summary>
        /// The first list is the source for CalcTag's load; the second is used only by the reset in
        /// PublishTag, after the user confirms.
        /// </summary>
        private Utils.Controls.PropertyItemList observerImporter = null;
        private Utils.Controls.PropertyItemList serverImporter = null;

        public bool RegisterTag()
        {
            return this.m_ServiceImporter;
        }

        private void SearchTag(bool deletekey)
        {
            this.m_ServiceImporter = deletekey;
        }

        /// <summary>
        /// Set only when CalcTag's fill throws, so a caller can tell a failed load from a plain
        /// close.
        /// </summary>
        public bool Failed
        {
            get
            {
                return this._MerchantImporter;
            }
            private set
            {
                this._MerchantImporter = value;
            }
        }

        public string CancelTag()
        {
            return this._WorkerImporter;
        }

        public void CheckTag(string value)
        {
            this._WorkerImporter = value;
        }
        bool m_ServiceImporter;
        bool _MerchantImporter;
        string _WorkerImporter;

        public StructImporter(Utils.Controls.PropertyItemList init, Utils.Controls.PropertyItemList ord)
        {
            observerImporter = init;
            serverImporter = ord;
            // The explicit font is applied only when this window is the application's main window.
            if (this == Application.Current.MainWindow)
            {
                FontSize = 12.0;
                FontFamily = new FontFamily("Segoe UI");
            }
            InitializeComponent();
        }

        public Utils.IniFile StartTag()
        {
            Utils.IniFile retVal = new Utils.IniFile();
            Pg_pg.ToIni(retVal);
            return retVal;
        }

        void LoginTag(object sender, RoutedEventArgs e)
        {
            // At ContextIdle, RateTag runs only after higher-priority dispatcher work, such as
            // layout and rendering, has been processed.
            Dispatcher.BeginInvoke(new Action(RateTag), System.Windows.Threading.DispatcherPriority.ContextIdle, null);
        }

        void CalcTag()
        {
            try
            {
                Pg_pg.FromList(observerImporter);
            }
            catch
            {
                Failed = true;
                // The close is queued rather than called here, so it runs after this method and
                // its finally block have finished.
                Dispatcher.BeginInvoke(new Action(ResolveTag), System.Windows.Threading.DispatcherPriority.ContextIdle, null);
            }
            finally
            {
                BusyIndicator_prg.Visibility = Visibility.Hidden;
            }
        }

        void InitTag(object sender, RoutedEventArgs e)
        {
            // DialogResult is valid only for a window shown as a dialog, so it is skipped when
            // this window is the main window.
            if (this != Application.Current.MainWindow)
                DialogResult = true;
            // Only this path sets the flag. NewTag closes without it, so RegisterTag stays false
            // on cancel.
            SearchTag(true);
            Close();
        }

        void NewTag(object sender, RoutedEventArgs e)
        {
            Close();
        }

        void PublishTag(object sender, RoutedEventArgs e)
        {
            // The grid is overwritten from the second list only if the user answers Yes.
            if (MessageBoxResult.Yes == MessageBox.Show(this, T._("All settings will be set to default.\nClick \"Yes\" to proceed.", ""), "Warning", MessageBoxButton.YesNo, MessageBoxImage.Warning))
            {
                Pg_pg.FromList(serverImporter);
            }
        }

        void GetTag(object sender, RoutedEventArgs e)
        {
            // Nothing is launched when no target has been set through CheckTag.
            if (!CancelTag().IsNullOrEmpty())
                Utils.Win32.ShellExecute(CancelTag());
        }

        private void RateTag()
        {
            CalcTag();
        }

        private void ResolveTag()
        {
            Close();
        }
    }
}
