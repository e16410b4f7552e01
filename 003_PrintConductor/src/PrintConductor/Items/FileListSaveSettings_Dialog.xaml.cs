using System.IO;
using System.Windows;
using PrintConductor.Schemes;
using PrintConductor.Structs;
using Utils.Localization;
using Utils.Styles;

using T = Utils.Localization.T;
using IOPath = System.IO.Path;

namespace PrintConductor.Items
{
    public partial class FileListSaveSettings_Dialog : Window
    {
        /// <summary>
        /// Main window, cast once here; every setting this dialog reads or writes lives on it, so
        /// the dialog assumes the main window is an Advisor.
        /// </summary>
        Advisor Instance;

        public bool WriteRelativeFilePath
        {
            get { return _WriteRelativeFilePath; }
            set { _WriteRelativeFilePath = value; }
        }
        bool _WriteRelativeFilePath;

        public FileListSaveSettings_Dialog()
        {
            Instance = Application.Current.MainWindow as Advisor;

            (Application.Current as IssuerStatusSchema).ManageValue(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();

            // Seeded after InitializeComponent, so the two-way checkbox binding starts from the
            // stored setting.
            WriteRelativeFilePath = Instance.m_Iterator._InvocationStrategy.managerStrategy;
        }
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // The setting is written back only on OK; Cancel closes without copying, leaving the
            // stored value unchanged.
            Instance.m_Iterator._InvocationStrategy.managerStrategy = WriteRelativeFilePath;

            DialogResult = true;
            Close();
        }
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
