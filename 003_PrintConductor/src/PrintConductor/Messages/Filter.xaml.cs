/*
 * Lets the user pick log files to export into a zip archive. AddBase schedules InitBase at
 * ContextIdle priority, and InitBase fills the list with the .xml files in the config file's
 * folder and, when ExportSettingsToo is set, the freshly saved mapping file. Selecting an entry
 * opens it in a hex viewer. The export handler zips every listed path into a timestamped archive
 * under the Personal special folder, then passes the archive to ExploreFile.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Utils;
using Utils.Controls;
using Utils.Localization;
using PrintConductor.Dictionaries;
using PrintConductor.Visitors;
using TaskProcessor.Communicator;
using Utils.Styles;

namespace PrintConductor.Messages
{
    /// <summary>
    /// Interaction logic for Filter.xaml
    /// </summary>
    public partial class Filter : Window
    {
        /// <summary>
        /// Entries bound to FileList. PrepareBase only appends, so each call adds to what is
        /// already there.
        /// </summary>
        private List<ExportListItem> m_System = new List<ExportListItem>();
        /// <summary>
        /// Defaults to true; when true, PrepareBase saves the mapping and adds its file to the
        /// list.
        /// </summary>
        public bool ExportSettingsToo { get => _Stub; set => _Stub = value; }
        bool _Stub = true;

        public Filter()
        {
            (Application.Current as RequestModelVisitor).CancelUtils(this, WindowChrome_Style.WindowKind.BasicExtra);
            InitializeComponent();
            m_Proxy = Application.Current.MainWindow as TaskMessage;
        }

        void AddBase(object sender, RoutedEventArgs e)
        {
            (Application.Current as RequestModelVisitor).CancelUtils(this, WindowChrome_Style.WindowKind.BasicExtra);
            // Filling the list is deferred to ContextIdle, which runs after already queued input
            // and render work, so the window is drawn before the files are read.
            this.Dispatcher.BeginInvoke(new Action(this.InitBase), System.Windows.Threading.DispatcherPriority.ContextIdle, null);
        }

        private void PrepareBase()
        {
            // Any failure while listing files is swallowed, so the list may stay empty and reach
            // the warning below.
            try
            {
                foreach (string testImpl in LongDirectory.GetFiles(LongPath.GetDirectoryName(m_Proxy.config.Path), "*.xml", SearchOption.TopDirectoryOnly))
                {
                    m_System.Add(new ExportListItem(){LogFilePath = testImpl});
                }
            }
            catch
            {
            }

            if (ExportSettingsToo)
            {
                // Saved first so the exported file holds the current mapping.
                m_Proxy.mapping.Save();
                m_System.Add(new ExportListItem(){LogFilePath = m_Proxy.mapping.FilePath});
            }

            if(m_System.IsNullOrEmpty())
            {
                RichMsgBox.Show(T._("No log files found"), T._("Warning"), icon: MessageBoxImage.Warning);
                Close();
            }

            FileList.DataContext = m_System;
        }

        void ChangeBase(object sender, RoutedEventArgs e)
        {
            string hexcolor = Environment.GetFolderPath(Environment.SpecialFolder.Personal).ConcatenatePaths("Print Conductor Export");

            if (hexcolor.CreateFolder_Logged(m_Proxy.config))
            {
                string command = hexcolor.ConcatenatePaths("Export (" + DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss", CultureInfo.InvariantCulture) + ").zip");

                // Create receives every listed path and the archive path; only RC.Ok opens the
                // result.
                if (m_System.Select(x => x.LogFilePath).ToList().Create(command, out string _) == RC.Ok)
                {
                    this.ExploreFile(this.GetWindowHandle(), command);
                }
                else
                    RichMsgBox.Show(T._("Add log files to archive failed"), T._("Alert"));
            }

            // Closes in every case, including when the folder could not be created.
            Close();
        }

        void VerifyBase(object sender, RoutedEventArgs e)
        {
            Close();
        }

        void UpdateBase(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                LogContent_txt.Visibility = Visibility.Hidden;
                // With nothing selected, SelectedItem is null and reading LogFilePath throws, so
                // the catch shows the exception text in place of the hex view.
                string tempFilepath = ((sender as ListView).SelectedItem as ExportListItem).LogFilePath;

                LogContent_hex.Visibility = Visibility.Visible;
                LogContent_hex.Open(tempFilepath);
            }
            catch(Exception error)
            {
                LogContent_hex.Visibility = Visibility.Hidden;
                LogContent_txt.Visibility = Visibility.Visible;
                LogContent_txt.Text = error.ToString();
            }
        }

        void InitBase()
        {
            PrepareBase();
        }
        TaskMessage m_Proxy;
    }
}
