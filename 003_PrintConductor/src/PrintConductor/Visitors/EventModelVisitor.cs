/*
 * Edits a list of settings in a property grid window. The grid is filled from the current list
 * only once the window is idle, while a busy indicator shows; if filling throws, Failed is set and
 * the window closes itself. Reset reloads the grid from the second list after a Yes confirmation.
 * OK sets a success flag that callers read through CreateSingleton, and CompareSingleton copies
 * the grid's current values into a new IniFile for the caller.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace PrintConductor.Visitors
{
    public partial class EventModelVisitor : Window
    {
        /// <summary>
        /// Values shown when the window opens; _ClassModel holds the defaults that reset loads.
        /// </summary>
        PropertyItemList reponseModel;
        PropertyItemList _ClassModel;
        #region singleton
        [System.Runtime.CompilerServices.SpecialName]
        public bool CreateSingleton()
        {
            return databaseModel;
        }
        [System.Runtime.CompilerServices.SpecialName]
        void PublishSingleton(bool vstop)
        {
            databaseModel = vstop;
        }
        #endregion
        /// <summary>
        /// Set when loading reponseModel into the grid throws; the window then closes without
        /// setting the OK flag.
        /// </summary>
        public bool Failed { get { return clientModel; } private set { clientModel = value; } }

        #region singleton
        [System.Runtime.CompilerServices.SpecialName]
        public string WriteSingleton()
        {
            return mapperModel;
        }
        [System.Runtime.CompilerServices.SpecialName]
        public void AwakeSingleton(string v)
        {
            mapperModel = v;
        }
        #endregion

        bool databaseModel, clientModel;
        /// <summary>
        /// Target that InsertSingleton opens through the shell; an empty value means nothing is
        /// opened.
        /// </summary>
        string mapperModel;
        public EventModelVisitor(PropertyItemList instance, PropertyItemList cfg)
        {
            reponseModel = instance;
            _ClassModel = cfg;
            if (this == Application.Current.MainWindow)
            {
                FontSize = 12;
                FontFamily = new System.Windows.Media.FontFamily("Segoe UI");
            }
            InitializeComponent();

        }
        /// <summary>
        /// Reads the grid at call time, so after OK it returns the values the user accepted.
        /// </summary>
        public Utils.IniFile CompareSingleton()
        {
            IniFile cfg = new IniFile();
            Pg_pg.ToIni(cfg);
            return cfg;
        }

        private void CalcSingleton(object sender, RoutedEventArgs e)
        {
            // ContextIdle runs after rendering, so the window and its busy indicator appear before
            // the grid is filled.
            this.Dispatcher.BeginInvoke(new Action(CustomizeSingleton), DispatcherPriority.ContextIdle);
        }

        private void PushSingleton()
        {
            try
            {
                Pg_pg.FromList(reponseModel);
            }
            catch
            {
                Failed = true;
                // Close is queued rather than called here, so the finally block and the current
                // dispatcher work finish first.
                Dispatcher.BeginInvoke(new Action(ResolveSingleton), DispatcherPriority.ContextIdle);

            }
            finally
            {
                BusyIndicator_prg.Visibility = Visibility.Collapsed;
            }
        }
        void DisableSingleton(object sender, RoutedEventArgs e)
        {
            if (this != Application.Current.MainWindow)
            {
                DialogResult = true;
            }
            PublishSingleton(true);
            Close();
        }

        void AssetSingleton(object sender, RoutedEventArgs e)
        {
            Close();
        }
        private void QuerySingleton(object sender, RoutedEventArgs e)
        {
            if (MessageBoxResult.Yes == MessageBox.Show(this,T._("All settings will be set to default.\nClick \"Yes\" to proceed."), "Warning", MessageBoxButton.YesNo, MessageBoxImage.Warning))
            {
                // Only the grid is reloaded; reponseModel itself is left unchanged.
                Pg_pg.FromList(_ClassModel);
            }
        }

        private void InsertSingleton(object sender, RoutedEventArgs e)
        {
            if (!WriteSingleton().IsNullOrEmpty())
            {
                Win32.ShellExecute(WriteSingleton());
            }
        }
        void CustomizeSingleton()
        {
            PushSingleton();
        }

        void ResolveSingleton()
        {
            Close();
        }
    }
}
