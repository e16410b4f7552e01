/*
 * Notice dialog shown when the list of documents grows beyond the trial limit; it fills in the
 * message on load and offers a link button and an OK button.
 */
using System.Windows;
using Utils;
using Utils.Localization;
using Utils.Styles;
using PrintConductor.Schemes;
using PrintConductor.Structs;

namespace PrintConductor.Definitions
{
    public partial class PropertyWrapper
    {
        private PrintConductor.Structs.Advisor _mainWindow;

        public PropertyWrapper()
        {
            ((IssuerStatusSchema) Application.Current).ManageValue(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();

            _mainWindow = Application.Current.MainWindow as PrintConductor.Structs.Advisor;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The same number fills both {0} slots, so the limit appears twice in the text from a
            // single argument.
            Text1_txt.Text = string.Format(T._("You've added more than {0} files to the List of Documents. " +
                                       "Please note that the trial version of {1} can print a maximum of {0} files. " +
                                       "To print an unlimited number of files, please use the commercial version."),
                                       300, "Print Conductor");
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;

            Close();
        }

        private void OpenLink_Click(object sender, RoutedEventArgs e)
        {
            // The target comes from SetupValue on the application object with the two keys given,
            // and ShellExecute opens it.
            Win32.ShellExecute(((IssuerStatusSchema) Application.Current).SetupValue("listlimit300", "pc-listlimit"));
        }
    }
}
