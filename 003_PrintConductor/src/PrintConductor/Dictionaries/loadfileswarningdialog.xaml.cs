/*
 * Warning dialog about the trial limit of 300 files in the List of Documents. OK closes it with a
 * true result, and Learn More opens an order link.
 */
using System.Windows;
using Utils;
using Utils.Localization;
using Utils.Styles;

namespace PrintConductor.Dictionaries
{
    /// <summary>
    /// Interaction logic for LoadFilesWarningDialog.xaml
    /// </summary>
    public partial class DefinitionContainerDic : Window
    {
        private MainWindow m_MainWindow;
        public DefinitionContainerDic()
        {
            (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();
            m_MainWindow = Application.Current.MainWindow as MainWindow;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // {0} appears twice and is filled with the 300-file limit; {1} is the product name.
            Text1_txt.Text = string.Format(T._("You've added more than {0} files to the List of Documents. Please note that the trial version of {1} can print a maximum of {0} files. To print an unlimited number of files, please use the commercial version."), 300, "Print Conductor");
        }

        private void Ok_btn_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }

        private void LearnMore_btn_Click(object sender, RoutedEventArgs e)
        {
            // The application builds the order link from the two tag strings.
            Win32.ShellExecute((Application.Current as App).GetOrderLink("listlimit300", "pc-listlimit"));
        }
    }
}
