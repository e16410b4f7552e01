using System.Windows;
using Utils.Localization;
using Utils.Styles;

namespace PrintConductor
{
    /// <summary>
    /// Tells that a newer version is out (MainWindow.CheckForUpdates); "Get it now" opens the
    /// download link the caller built. The layout is that of the later version's update dialog
    /// (Classes/PropertyStrategy), which fetches the release notes itself.
    /// </summary>
    public partial class NewVersionDialog : Window
    {
        string link;

        public NewVersionDialog()
        {
            (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();
            Title = App.Name;
            Text_txt.Text = string.Format(T._("A new version of {0} is now available! You are currently using version {1}.{2}."), App.Name, 7, 0);
        }

        public bool? ShowDialog(string link)
        {
            this.link = link;
            return ShowDialog();
        }

        private void GetItNow_btn_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start(link);
            DialogResult = true;
            Close();
        }
    }
}
