/*
 * Modal summary dialog for a paused job: it counts the succeeded and failed print items it is
 * handed and can open a details window with both lists. The caller fills both lists before the
 * window loads; Window_Loaded filters the failures and writes the counts, and Details_Click passes
 * both lists on.
 */
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Collections.Generic;
using Utils;
using Utils.Localization;
using Utils.Styles;
using TaskProcessor.Communicator;
using PrintConductor.Structs;
using PrintConductor.Definitions;
using PrintConductor.Schemes;

namespace PrintConductor.Classes
{
    public partial class AlgoWrapper : Window
    {
        /// <summary>
        /// Failed items; entries whose rc is NoSelectedPrinter are dropped on load, so they count
        /// neither in the text nor in the details window.
        /// </summary>
        internal List<TaskProcessor.Communicator.StatisticPrnItem> tokenWrapper;
        internal List<TaskProcessor.Communicator.StatisticPrnItem> _SpecificationWrapper;
        private PrintConductor.Structs.Advisor _mainWindow;

        public AlgoWrapper()
        {
            ((IssuerStatusSchema) Application.Current).ManageValue(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();

            _mainWindow = Application.Current.MainWindow as PrintConductor.Structs.Advisor;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            if (!tokenWrapper.IsNullOrEmpty())
                tokenWrapper = tokenWrapper.Where(x => x.rc != RC.NoSelectedPrinter).ToList();

            // Example: 3 failures, one of them NoSelectedPrinter, give "2 documents failed"; with
            // no failures left only the success line is shown.
            if (tokenWrapper.Count > 0)
                Text1_txt.Text = string.Format(T._("Job is paused.\n{0} documents printed successfully.\n" +
                                             "{1} documents failed to print."), _SpecificationWrapper.Count, tokenWrapper.Count);
            else
                Text1_txt.Text = string.Format(T._("Job is paused.\n{0} documents printed successfully."), _SpecificationWrapper.Count);
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;

            Close();
        }

        private void Details_Click(object sender, RoutedEventArgs e)
        {
            ClassWrapperStructBuilder wrapper = new ClassWrapperStructBuilder {
                m_Manager = _SpecificationWrapper,
                m_Rules = tokenWrapper,
                Owner = this
            };
            wrapper.DestroyStatus();
        }
    }
}
